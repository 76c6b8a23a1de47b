-- Reference rows the example needs: a branch, a menu without a checker and one with a checker.
INSERT INTO SYS_tBranch VALUES ('001', 'Main Branch');
INSERT INTO SYS_tMenu VALUES ('LCKTYP', 'Locker types', '', 'N'), ('LCKTYPC', 'Locker types (checked)', '', 'Y');
