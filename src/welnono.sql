-- Tables of the application's screens (the framework stand-in's own tables are in stubs/framework.sql).

-- List items offered by the screens' lists, per purpose.
CREATE TABLE GEN_tListItem (
    Purpose TEXT NOT NULL,
    ItemValue TEXT NOT NULL,
    ItemText TEXT
);

-- Addresses per entity type (e.g. AUTH for the user who approved a record) and id.
CREATE TABLE GEN_tAddress (
    EntityType TEXT NOT NULL,
    EntityID TEXT NOT NULL,
    AddrType TEXT NOT NULL DEFAULT '',
    AddrLine1 TEXT,
    AddrLine2 TEXT,
    City TEXT,
    Country TEXT
);

-- Interest-rate buckets, and a copy of a row before each update or removal.
CREATE TABLE ALM_tIRBktEnt (
    IRBktID INTEGER PRIMARY KEY,
    Purpose TEXT NOT NULL,
    LowerLmtPerc REAL NOT NULL,
    UpperLmtPerc REAL NOT NULL,
    Description TEXT,
    Approve TEXT,
    Reject TEXT,
    SendToEdit TEXT,
    CrtdBy TEXT,
    CrtdDt TEXT,
    LstModBy TEXT,
    LstModDt TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT
);

CREATE TABLE ALM_tIRBktEntHist (
    HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    IRBktID INTEGER,
    Purpose TEXT,
    LowerLmtPerc REAL,
    UpperLmtPerc REAL,
    Description TEXT,
    Approve TEXT,
    Reject TEXT,
    SendToEdit TEXT,
    CrtdBy TEXT,
    CrtdDt TEXT,
    LstModBy TEXT,
    LstModDt TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT
);

-- Time buckets (lower and upper limits in years, months and days), and a copy of a row before
-- each update or removal.
CREATE TABLE ALM_tTimeBktEnt (
    TimeBktID INTEGER PRIMARY KEY,
    Purpose TEXT NOT NULL,
    LowerLmtYrs INTEGER NOT NULL,
    LowerLmtMns INTEGER NOT NULL,
    LowerLmtDays INTEGER NOT NULL,
    UpperLmtYrs INTEGER NOT NULL,
    UpperLmtMns INTEGER NOT NULL,
    UpperLmtDays INTEGER NOT NULL,
    Description TEXT,
    Approve TEXT,
    Reject TEXT,
    SendToEdit TEXT,
    CrtdBy TEXT,
    CrtdDt TEXT,
    LstModBy TEXT,
    LstModDt TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT
);

CREATE TABLE ALM_tTimeBktEntHist (
    HDU_PK_ID INTEGER PRIMARY KEY AUTOINCREMENT,
    TimeBktID INTEGER,
    Purpose TEXT,
    LowerLmtYrs INTEGER,
    LowerLmtMns INTEGER,
    LowerLmtDays INTEGER,
    UpperLmtYrs INTEGER,
    UpperLmtMns INTEGER,
    UpperLmtDays INTEGER,
    Description TEXT,
    Approve TEXT,
    Reject TEXT,
    SendToEdit TEXT,
    CrtdBy TEXT,
    CrtdDt TEXT,
    LstModBy TEXT,
    LstModDt TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT
);

-- Categories of GL heads per category purpose, and the GL heads linked to each.
CREATE TABLE FAS_tGLCatgMst (
    CatgPurpId TEXT NOT NULL,
    CatgId TEXT NOT NULL,
    CatgName TEXT,
    Approve TEXT,
    Reject TEXT,
    SendToEdit TEXT,
    CrtdBy TEXT,
    CrtdDt TEXT,
    LstModBy TEXT,
    LstModDt TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT,
    PRIMARY KEY (CatgPurpId, CatgId)
);

CREATE TABLE FAS_tGLCatgHeadLnk (
    CatgPurpId TEXT NOT NULL,
    CatgId TEXT NOT NULL,
    GLHeadID TEXT NOT NULL,
    GrdRecStatus TEXT,
    Approve TEXT,
    Reject TEXT,
    SendToEdit TEXT,
    CrtdBy TEXT,
    CrtdDt TEXT,
    LstModBy TEXT,
    LstModDt TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT,
    PRIMARY KEY (CatgPurpId, CatgId, GLHeadID)
);

-- ALM data: an amount per time and IR bucket for a category, branch, product and as-on date.
CREATE TABLE ALM_tTimeBktData (
    CatgPurpId TEXT NOT NULL,
    CataID TEXT NOT NULL,
    BrID TEXT NOT NULL,
    PrdID TEXT NOT NULL,
    AsOnDate TEXT NOT NULL,
    TimeBktID INTEGER NOT NULL,
    IRBktID INTEGER NOT NULL,
    Amount REAL,
    GrdRecStatus TEXT,
    Approve TEXT,
    Reject TEXT,
    SendToEdit TEXT,
    LstModBy TEXT,
    LstModDt TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT,
    PRIMARY KEY (CatgPurpId, CataID, BrID, PrdID, AsOnDate, TimeBktID, IRBktID)
);

-- The branch and product masters belong to other modules of the application; they ship empty.
CREATE TABLE GEN_tBrMst (
    BrID TEXT PRIMARY KEY,
    BrName TEXT
);

CREATE TABLE GEN_tPrdMst (
    PrdID TEXT PRIMARY KEY,
    PrdDesc TEXT
);

-- Results of the ALM calculation per branch and as-on date: the sum of the approved amounts per
-- category purpose and time bucket, IR bucket, or both.
CREATE TABLE ALM_tTimeBktRslt (
    BrID TEXT NOT NULL,
    AsOnDate TEXT NOT NULL,
    CatgPurpId TEXT NOT NULL,
    TimeBktID INTEGER NOT NULL,
    Amount REAL
);

CREATE TABLE ALM_tIRBktRslt (
    BrID TEXT NOT NULL,
    AsOnDate TEXT NOT NULL,
    CatgPurpId TEXT NOT NULL,
    IRBktID INTEGER NOT NULL,
    Amount REAL
);

CREATE TABLE ALM_tIRTimeBktRslt (
    BrID TEXT NOT NULL,
    AsOnDate TEXT NOT NULL,
    CatgPurpId TEXT NOT NULL,
    TimeBktID INTEGER NOT NULL,
    IRBktID INTEGER NOT NULL,
    Amount REAL
);
