-- Tables of the framework stand-in (stubs/): sequences, the approval queue and drafts.
CREATE TABLE FRW_tSeqGen (
    Purpose TEXT NOT NULL,
    BrID TEXT NOT NULL,
    CurVal INTEGER NOT NULL DEFAULT 0,
    IncrBy INTEGER NOT NULL DEFAULT 1,
    MaxVal INTEGER NOT NULL DEFAULT 0,
    Prefix TEXT NOT NULL DEFAULT '',
    Suffix TEXT NOT NULL DEFAULT '',
    PRIMARY KEY (Purpose, BrID)
);

-- A menu listed here with ApprvReqd > 0 needs a checker; ApprvReqd approvals complete a change.
CREATE TABLE FRW_tMnuApprv (
    MnuID TEXT PRIMARY KEY,
    ApprvReqd INTEGER NOT NULL DEFAULT 1
);

CREATE TABLE FRW_tUnAuth (
    HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    MnuID TEXT NOT NULL,
    ScrMVal TEXT NOT NULL,
    BrID TEXT,
    Description TEXT,
    ScrXML TEXT,
    CrtdBy TEXT,
    CrtdDt TEXT,
    LstModBy TEXT,
    LstModDt TEXT,
    ApprvCnt INTEGER NOT NULL DEFAULT 0,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT
);

CREATE TABLE FRW_tDraft (
    HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    MnuID TEXT,
    ScrMVal TEXT,
    BrID TEXT,
    Description TEXT,
    DraftXML TEXT,
    CrtdBy TEXT,
    CrtdDt TEXT,
    LstModBy TEXT,
    LstModDt TEXT
);
