-- Reference rows the example needs: a branch, a menu without a checker and one with a checker.
INSERT INTO SYS_tBranch VALUES ('001', 'Main Branch');
INSERT INTO SYS_tMenu VALUES ('LCKTYP', 'Locker types', '', 'N'), ('LCKTYPC', 'Locker types (checked)', '', 'Y');
-- The locker product and the menus of the screens that work on its accounts.
INSERT INTO LON_tPrdMst VALUES ('LCK01', 'Small Locker', 12, 'LCKACC');
INSERT INTO SYS_tMenu VALUES ('LCKOPRC', 'Locker operations (checked)', 'LCK01', 'Y');
-- The product's charges, a customer with a home address, and the account opening menu with a checker.
INSERT INTO LON_tPrdCharges VALUES ('LCK01', 'C1', 'Rent'), ('LCK01', 'C2', 'Key deposit');
INSERT INTO CUS_tCusMst VALUES ('C001', 'A Holder', '01-01-1980', '001');
INSERT INTO SAM_tAddDetl (PURPOSE, ID, SUBID, ADDTYPE, ADDRESS1, CITY, APPROVE) VALUES ('CUS', 'C001', '1', 'HOME', '1 High Street', 'Town', 'Y');
INSERT INTO SYS_tMenu VALUES ('LCKACCC', 'Locker accounts (checked)', 'LCK01', 'Y');
-- An approved account that expires 14-01-2027 (its number taken in the account sequence), and the renewal menu with a checker.
INSERT INTO LCK_tInstEnt (BrID, PrdID, AcctID, CusID, AcctName, OpeningDt, TennureMonths, ExpiryDt, AccStatus, AcctLevelAdd, Approve, SendToEdit, Reject)
    VALUES ('001', 'LCK01', '9', 'C001', 'A Holder', '15-01-2026', '12', '14-01-2027', 'Open', 'N', 'Y', 'N', 'N');
INSERT INTO FRW_tSeq VALUES ('LCKACC', 9);
INSERT INTO SYS_tMenu VALUES ('LCKRNWC', 'Locker renewal or closure (checked)', 'LCK01', 'Y');
