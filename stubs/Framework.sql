-- Tables of the stand-in for the maker's framework: the approval queue, drafts and sequences.
CREATE TABLE IF NOT EXISTS FRW_tUnAuth (
    HDU_PK_ID INTEGER PRIMARY KEY,
    MnuID TEXT NOT NULL,
    ScrMVal TEXT NOT NULL,
    BrID TEXT,
    DispFld TEXT,
    MkrID TEXT,
    MkrDt TEXT,
    ScrXML TEXT NOT NULL
);
CREATE TABLE IF NOT EXISTS FRW_tDraft (
    HDU_PK_ID INTEGER PRIMARY KEY,
    MnuID TEXT NOT NULL,
    ScrMVal TEXT,
    BrID TEXT,
    DispFld TEXT,
    MkrID TEXT,
    MkrDt TEXT,
    ScrXML TEXT NOT NULL
);
CREATE TABLE IF NOT EXISTS FRW_tSeq (
    Purpose TEXT NOT NULL,
    BrID TEXT NOT NULL,
    LastValue INTEGER NOT NULL,
    PRIMARY KEY (Purpose, BrID)
);
