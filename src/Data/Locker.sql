-- The locker module's tables and the reference tables its screens read.
CREATE TABLE IF NOT EXISTS SYS_tBranch (
    BrID TEXT PRIMARY KEY,
    BrName TEXT NOT NULL
);
-- A menu, its product, and whether its entries need a checker (ChkApprv "Y").
CREATE TABLE IF NOT EXISTS SYS_tMenu (
    MnuID TEXT PRIMARY KEY,
    MnuDesc TEXT,
    PrdID TEXT,
    ChkApprv TEXT NOT NULL DEFAULT 'N'
);
CREATE TABLE IF NOT EXISTS LON_tPrdMst (
    PrdID TEXT PRIMARY KEY,
    Prddesc TEXT NOT NULL,
    LnPeriodMns INTEGER,
    AutoGenPurp TEXT
);
CREATE TABLE IF NOT EXISTS LON_tPrdCharges (
    PrdID TEXT NOT NULL,
    ChargeId TEXT NOT NULL,
    ChargeDesc TEXT,
    PRIMARY KEY (PrdID, ChargeId)
);
CREATE TABLE IF NOT EXISTS LCK_tTypeEnt (
    LckTypeID TEXT PRIMARY KEY,
    LckTypeDesc TEXT,
    BrID TEXT,
    SecAmtChk TEXT,
    SecPercentLBound TEXT,
    SecPercentUBound TEXT,
    Approve TEXT,
    SendToEdit TEXT,
    Reject TEXT,
    CrtdBy TEXT,
    CrtdDt TEXT,
    LstModBy TEXT,
    LstModDt TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT
);
CREATE TABLE IF NOT EXISTS LCK_tTypeEnt_H (
    HDU_PK_ID INTEGER PRIMARY KEY,
    LckTypeID TEXT,
    LckTypeDesc TEXT,
    BrID TEXT,
    SecAmtChk TEXT,
    SecPercentLBound TEXT,
    SecPercentUBound TEXT,
    Approve TEXT,
    SendToEdit TEXT,
    Reject TEXT,
    CrtdBy TEXT,
    CrtdDt TEXT,
    LstModBy TEXT,
    LstModDt TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT
);
CREATE TABLE IF NOT EXISTS LCK_tOperations (
    BrID TEXT NOT NULL,
    PrdID TEXT NOT NULL,
    AcctID TEXT NOT NULL,
    DAcctID TEXT,
    LckOprId TEXT NOT NULL,
    OprDate TEXT,
    VisitorName TEXT,
    InTime TEXT,
    OutTime TEXT,
    Remarks TEXT,
    Approve TEXT,
    SendToEdit TEXT,
    Reject TEXT,
    CrtdBy TEXT,
    CrtdDt TEXT,
    LstModBy TEXT,
    LstModDt TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT,
    PRIMARY KEY (BrID, PrdID, AcctID, LckOprId)
);
CREATE TABLE IF NOT EXISTS LCK_tOperations_H (
    HDU_PK_ID INTEGER PRIMARY KEY,
    BrID TEXT,
    PrdID TEXT,
    AcctID TEXT,
    DAcctID TEXT,
    LckOprId TEXT,
    OprDate TEXT,
    VisitorName TEXT,
    InTime TEXT,
    OutTime TEXT,
    Remarks TEXT,
    Approve TEXT,
    SendToEdit TEXT,
    Reject TEXT,
    CrtdBy TEXT,
    CrtdDt TEXT,
    LstModBy TEXT,
    LstModDt TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT
);
CREATE TABLE IF NOT EXISTS CUS_tCusMst (
    CusID TEXT PRIMARY KEY,
    CusName TEXT NOT NULL,
    DOB TEXT,
    BrID TEXT
);
CREATE TABLE IF NOT EXISTS LCK_tInstEnt (
    BrID TEXT NOT NULL,
    PrdID TEXT NOT NULL,
    AcctID TEXT NOT NULL,
    CusID TEXT,
    AcctName TEXT,
    CyID TEXT,
    OpeningDt TEXT,
    TennureMonths TEXT,
    ExpiryDt TEXT,
    AccStatus TEXT,
    AcctLevelAdd TEXT,
    Approve TEXT,
    SendToEdit TEXT,
    Reject TEXT,
    CrtdBy TEXT,
    CrtdDt TEXT,
    LstModBy TEXT,
    LstModDt TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT,
    PRIMARY KEY (BrID, PrdID, AcctID)
);
CREATE TABLE IF NOT EXISTS LCK_tInstEnt_H (
    HDU_PK_ID INTEGER PRIMARY KEY,
    BrID TEXT,
    PrdID TEXT,
    AcctID TEXT,
    CusID TEXT,
    AcctName TEXT,
    CyID TEXT,
    OpeningDt TEXT,
    TennureMonths TEXT,
    ExpiryDt TEXT,
    AccStatus TEXT,
    AcctLevelAdd TEXT,
    Approve TEXT,
    SendToEdit TEXT,
    Reject TEXT,
    CrtdBy TEXT,
    CrtdDt TEXT,
    LstModBy TEXT,
    LstModDt TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT
);
-- An account's charges, one row a charge.
CREATE TABLE IF NOT EXISTS LON_tAcctCharges (
    BrID TEXT NOT NULL,
    PrdID TEXT NOT NULL,
    AcctID TEXT NOT NULL,
    ChargeId TEXT NOT NULL,
    Approve TEXT,
    SendToEdit TEXT,
    Reject TEXT,
    CrtdBy TEXT,
    CrtdDt TEXT,
    LstModBy TEXT,
    LstModDt TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT,
    PRIMARY KEY (BrID, PrdID, AcctID, ChargeId)
);
