-- jchl.db: the store between the transfer and the replies. FXExport.FXBalance replaces what the data
-- tables hold after each transfer; DataRead reads them and updates Parameter before a balance transfer.
-- Make it with:  sqlite3 jchl.db < jchl.sql

-- One row per error met while exporting; any row makes the request fail with these texts.
CREATE TABLE InvokeLog (
  fMessage TEXT
);

-- Chart of accounts.
CREATE TABLE account (
  FAcctID       TEXT,
  FAcctName     TEXT,
  FAcctLevel    INTEGER,
  FAcctType     TEXT,
  FBalDC        TEXT,
  FIsQtyCal     TEXT,
  FQtyCalUnit   TEXT,
  FIsAdjustRate TEXT,
  FCurUnit      TEXT
);

-- Auxiliary items of each account.
CREATE TABLE FZHS (
  FAcctID  TEXT,
  FZHSID   TEXT,
  FZHSName TEXT
);

-- Account-code rule, e.g. 4-2-2.
CREATE TABLE baseinfo (
  FAcctIDRule TEXT
);

-- One row per year, period and account.
CREATE TABLE bal (
  fYear             INTEGER,
  fPeriod           INTEGER,
  fCode             TEXT,
  fName             TEXT,
  fLevel            INTEGER,
  fBegBal           REAL,
  fYearBeg          REAL,
  fDebit            REAL,
  fCredit           REAL,
  fYearDebit        REAL,
  fYearCredit       REAL,
  fYearBal          REAL,
  fBal              REAL,
  fEndBal           REAL,
  fYearBegDebitBal  REAL,
  fYearBegCreditBal REAL,
  fEndDebitBal      REAL,
  fEndCreditBal     REAL
);

-- One row per voucher line.
CREATE TABLE voucher (
  FVchDate     TEXT,
  FYear        INTEGER,
  FperdNumber  INTEGER,
  FVchtypeName TEXT,
  FVchNO       TEXT,
  FAttachMents INTEGER,
  FBillerName  TEXT,
  FVchRowId    TEXT,
  FVchInfo     TEXT,
  FAcctID      TEXT,
  FAcctName    TEXT,
  FRate        REAL,
  FUnitID      TEXT,
  FPrice       REAL,
  FDQty        REAL,
  FDAmount_s   REAL,
  FDAmount_n   REAL,
  FCQty        REAL,
  FCAmount_s   REAL,
  FCAmount_n   REAL,
  Flogic       INTEGER,
  FZHSNO1 TEXT, FZHSName1 TEXT,
  FZHSNO2 TEXT, FZHSName2 TEXT,
  FZHSNO3 TEXT, FZHSName3 TEXT,
  FZHSNO4 TEXT, FZHSName4 TEXT,
  FZHSNO5 TEXT, FZHSName5 TEXT,
  FZHSNO6 TEXT, FZHSName6 TEXT
);

-- Filters of the next balance export; DataRead only updates these four rows.
CREATE TABLE Parameter (
  fKey   TEXT,
  fValue TEXT
);
INSERT INTO Parameter (fKey, fValue) VALUES ('Year', '');
INSERT INTO Parameter (fKey, fValue) VALUES ('BegPeriod', '1');
INSERT INTO Parameter (fKey, fValue) VALUES ('EndPeriod', '12');
INSERT INTO Parameter (fKey, fValue) VALUES ('CFLKM', '');
