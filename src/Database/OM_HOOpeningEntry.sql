-- Loan accounts posted through the loan ledger screens (opening entry, partial closure): the account's loan
-- terms, demand start and repayment plan, kept beside its row in INT_tAcctMst.
CREATE TABLE IF NOT EXISTS LON_tInstEnt (
    BrID TEXT NOT NULL,
    PrdID TEXT NOT NULL,
    AcctID TEXT NOT NULL,
    CusID TEXT,
    LnAmt REAL NOT NULL DEFAULT 0,
    EffectDt TEXT,
    FirstDisbDt TEXT,
    ExpiryDt TEXT,
    RepayMethod TEXT,
    TenureYears INTEGER NOT NULL DEFAULT 0,
    TenureMonths INTEGER NOT NULL DEFAULT 0,
    TenureDays INTEGER NOT NULL DEFAULT 0,
    ROI REAL NOT NULL DEFAULT 0,
    IntRepayFreq TEXT NOT NULL DEFAULT 'M',
    DmdFrq TEXT NOT NULL DEFAULT 'M',
    DmdStarted TEXT NOT NULL DEFAULT 'N',
    DmdStrtMnth TEXT,
    DmdStrtYr TEXT,
    IsRepayDt TEXT NOT NULL DEFAULT 'Y',
    ChargeID TEXT,
    SplInstr TEXT,
    PRIMARY KEY (BrID, PrdID, AcctID)
);

-- Demand start details of a ledger group's accounts, waiting for the group's approval (gone when it is approved or deleted).
CREATE TABLE IF NOT EXISTS LON_tDmdDetl (
    OprBrID TEXT NOT NULL,
    BusnDt TEXT NOT NULL,
    InsGrpID INTEGER NOT NULL,
    BrID TEXT NOT NULL,
    PrdID TEXT NOT NULL,
    AcctID TEXT NOT NULL,
    DmdStarted TEXT,
    DmdStrtMnth TEXT,
    DmdStrtYr TEXT,
    ExpiryDt TEXT,
    MnuID TEXT,
    PRIMARY KEY (OprBrID, BusnDt, InsGrpID, BrID, PrdID, AcctID)
);

-- Repayment schedule rows of a loan account: from EffectDt on, instalments of InstAmt (principal PrinAmt, interest IntAmt).
CREATE TABLE IF NOT EXISTS LON_tRepaySchd (
    SchdID INTEGER PRIMARY KEY AUTOINCREMENT,
    BrID TEXT NOT NULL,
    PrdID TEXT NOT NULL,
    AcctID TEXT NOT NULL,
    LnAmt REAL NOT NULL DEFAULT 0,
    TenureDays INTEGER NOT NULL DEFAULT 0,
    TenureMonths INTEGER NOT NULL DEFAULT 0,
    TenureYears INTEGER NOT NULL DEFAULT 0,
    BusnDt TEXT,
    EffectDt TEXT NOT NULL,
    PrinAmt REAL NOT NULL DEFAULT 0,
    IntAmt REAL NOT NULL DEFAULT 0,
    InstAmt REAL NOT NULL DEFAULT 0,
    Irid TEXT,
    Irsrc TEXT,
    CrtdBy TEXT,
    CrtdDt TEXT
);

-- Per loan product: the menu of its parent screen (loan master) and the operation that disburses its accounts.
CREATE TABLE IF NOT EXISTS LON_tPrdMnu (
    PrdID TEXT PRIMARY KEY,
    ParentMnuID TEXT NOT NULL,
    DisbOprID TEXT
);

-- Charges an operation frames for a settlement head (PrdChrgID of SAM_tPrdChrg).
CREATE TABLE IF NOT EXISTS LON_tOprChrg (
    OprID TEXT NOT NULL,
    SetlmntID TEXT NOT NULL,
    PrdChrgID TEXT NOT NULL,
    PRIMARY KEY (OprID, SetlmntID, PrdChrgID)
);

-- How an excess of an option type is posted back (purpose "Reversal"): the operation and the GL head it uses.
CREATE TABLE IF NOT EXISTS LON_tXsIntRev (
    PrdID TEXT NOT NULL,
    OptnTypeID TEXT NOT NULL,
    Purpose TEXT NOT NULL,
    OprID TEXT NOT NULL,
    SetlmntID TEXT,
    HeadName TEXT,
    GLHeadGrp TEXT,
    VchType TEXT,
    GLType TEXT,
    GLHead TEXT,
    AutoCr TEXT,
    IDHID TEXT,
    PRIMARY KEY (PrdID, OptnTypeID, Purpose)
);
