-- Reference rows the example needs: a branch, a menu without a checker and one with a checker.
INSERT INTO SYS_tBranch VALUES ('001', 'Main Branch');
INSERT INTO SYS_tMenu VALUES ('LCKTYP', 'Locker types', '', 'N'), ('LCKTYPC', 'Locker types (checked)', '', 'Y');
-- The locker product and the menus of the screens that work on its accounts.
INSERT INTO LON_tPrdMst VALUES ('LCK01', 'Small Locker', 12, 'LCKACC');
INSERT INTO SYS_tMenu VALUES ('LCKOPRC', 'Locker operations (checked)', 'LCK01', 'Y');
