-- Tables of the instruction ledger posting shared by the transaction screens (branches and internal accounts are
-- in GEN_Tables.sql): product types, operations (with the option type, a number, their amounts are appropriated
-- to: OptnTypeID, 0 for none) and their GL heads, the ledger with its amounts and its history, report parameters.
CREATE TABLE IF NOT EXISTS SAM_tPrdt (
    PrdID TEXT PRIMARY KEY,
    PrdName TEXT,
    PrdType TEXT NOT NULL DEFAULT 'INT',
    AcctType TEXT NOT NULL DEFAULT 'INT'
);

CREATE TABLE IF NOT EXISTS SAM_tOprtn (
    OprID TEXT PRIMARY KEY,
    OprtnName TEXT,
    PrdID TEXT,
    ShowApprop TEXT NOT NULL DEFAULT 'N',
    OprtnType TEXT,
    OptnTypeID INTEGER NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS SAM_tMnuOprtn (
    MnuID TEXT NOT NULL,
    BrID TEXT NOT NULL,
    OprID TEXT NOT NULL,
    PRIMARY KEY (MnuID, BrID, OprID)
);

CREATE TABLE IF NOT EXISTS SAM_tOprsOptions (
    OprID TEXT NOT NULL,
    OptType TEXT NOT NULL DEFAULT 'F',
    SlNo INTEGER NOT NULL DEFAULT 1,
    GLHeadID TEXT,
    GLHeadName TEXT NOT NULL,
    PRIMARY KEY (OprID, OptType, GLHeadName)
);

CREATE TABLE IF NOT EXISTS SAM_tPrdChrg (
    PrdID TEXT NOT NULL,
    PrdChrgID TEXT NOT NULL,
    ChrgRate REAL NOT NULL DEFAULT 0,
    OptnTypeID TEXT,
    PRIMARY KEY (PrdID, PrdChrgID)
);

CREATE TABLE IF NOT EXISTS GEN_tCurrency (
    CyID TEXT PRIMARY KEY,
    CyName TEXT
);

CREATE TABLE IF NOT EXISTS INT_tInstLdgr (
    LdgrType TEXT, MnuID TEXT, OprBrID TEXT NOT NULL, BusnDt TEXT NOT NULL, InsGrpID INTEGER NOT NULL, InsGrpSlNo INTEGER NOT NULL,
    OprID TEXT, BrID TEXT, PrdID TEXT, AcctID TEXT, CyID TEXT, TxnID TEXT, FASTxnID TEXT, TxnJVNo TEXT, TmpVch TEXT,
    SetlmntName TEXT, SetGLHeadID TEXT, TxnBrID TEXT, TxnPrdID TEXT, TxnAcctNo TEXT, InstrNo TEXT, InstrDt TEXT,
    DrawnBnk TEXT, DrawnBr TEXT, InFavourof TEXT, GLHeadIdCD TEXT, GLHead TEXT, GLHeadGrp TEXT, ValueDt TEXT, AvailDt TEXT,
    Narration TEXT, PK_ID TEXT, IDHID TEXT, AutoCr TEXT, VchType TEXT, AOprtnID TEXT, DTXTAOprtnID TEXT, DLTXTTrnProduct TEXT,
    DLTXTTrnACNo TEXT, DLTXTTrnBranchName TEXT, IsIDH TEXT, GrdRecStatus TEXT, TokenNo TEXT, BRSID TEXT, Purpose TEXT,
    SunRevBrId TEXT, SunRevBusnsDt TEXT, SunRevTxnId TEXT, SunReversed TEXT,
    Status TEXT NOT NULL DEFAULT 'U', SendToEdit TEXT NOT NULL DEFAULT 'Y', CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT,
    PRIMARY KEY (OprBrID, BusnDt, InsGrpID, InsGrpSlNo)
);

CREATE TABLE IF NOT EXISTS INT_tInstLdgrDtl (
    OprBrID TEXT NOT NULL, BusnDt TEXT NOT NULL, InsGrpID INTEGER NOT NULL, InsGrpSlNo INTEGER NOT NULL,
    GLHeadName TEXT NOT NULL, TxnAmt REAL NOT NULL DEFAULT 0
);

CREATE TABLE IF NOT EXISTS INT_tInstLdgr_H AS SELECT * FROM INT_tInstLdgr WHERE 0;
CREATE TABLE IF NOT EXISTS INT_tInstLdgrDtl_H AS SELECT * FROM INT_tInstLdgrDtl WHERE 0;

CREATE TABLE IF NOT EXISTS GEN_tRptParam (
    RptCode TEXT NOT NULL,
    ParamOrder INTEGER NOT NULL,
    ParameterName TEXT NOT NULL,
    ParamTblName TEXT,
    ParameterField TEXT,
    ParamSection TEXT,
    ParamValue TEXT,
    PRIMARY KEY (RptCode, ParamOrder)
);
INSERT OR IGNORE INTO GEN_tRptParam (RptCode, ParamOrder, ParameterName, ParamTblName, ParameterField, ParamSection) VALUES
    ('VCH_Int', 1, 'InsGrpID', 'INT_tInstLdgrHdr', 'InsGrpID', 'D'), ('VCH_Int', 2, 'ITEMDET', NULL, NULL, 'X'),
    ('VCH', 1, 'InsGrpID', 'LON_tInstLdgrHdr', 'InsGrpID', 'D'), ('VCH', 2, 'ITEMDET', NULL, NULL, 'X'),
    ('CHP', 1, 'ITEMDET', NULL, NULL, 'X'), ('DISP', 1, 'ITEMDET', NULL, NULL, 'X');

INSERT OR IGNORE INTO GEN_tListItem (Purpose, ListSQL) VALUES ('BSOPR', 'SELECT o.OprID, o.OprtnName FROM SAM_tMnuOprtn m JOIN SAM_tOprtn o ON o.OprID = m.OprID WHERE m.MnuID = @p_MnuID AND m.BrID = @p_BrID AND (@p_OprID = '''' OR o.OprID = @p_OprID) ORDER BY o.OprID');
INSERT OR IGNORE INTO GEN_tListItem (Purpose, ListSQL) VALUES ('CY', 'SELECT CyID, CyName FROM GEN_tCurrency ORDER BY CyID');

-- Screens of the investment group and the units bought and sold on investment accounts.
CREATE TABLE IF NOT EXISTS SAM_tScrGroup (
    ScrID TEXT PRIMARY KEY,
    GroupID TEXT NOT NULL
);

CREATE TABLE IF NOT EXISTS INV_tShareEntry (
    EntryID INTEGER PRIMARY KEY AUTOINCREMENT,
    EntryType TEXT NOT NULL,
    BrID TEXT, PrdID TEXT, AcctID TEXT NOT NULL, OprID TEXT, InsGrpID INTEGER, BusnDt TEXT,
    Units REAL NOT NULL DEFAULT 0, UnitVal REAL NOT NULL DEFAULT 0, Amount REAL NOT NULL DEFAULT 0,
    Buyid TEXT, BuyDate TEXT, Quantity TEXT, DividendAmount TEXT, NAVPrice TEXT, Brokerageamt TEXT, NetRate TEXT, STT TEXT, TotalValue TEXT,
    BrokerCode TEXT, IncomeCode TEXT, FundType TEXT, LockInType TEXT, InvestmentType TEXT, VoucherDate TEXT, VoucherNo TEXT, BankAccount TEXT,
    Status TEXT NOT NULL DEFAULT 'U', CrtdBy TEXT
);

-- Debentures and bonds held on an investment account: units held, face value, units sold (approved) and their unit value, interest.
CREATE TABLE IF NOT EXISTS INV_tBondHolding (
    AcctID TEXT PRIMARY KEY,
    NoOfUnits REAL NOT NULL DEFAULT 0,
    FaceValue REAL NOT NULL DEFAULT 0,
    UnitsSold REAL NOT NULL DEFAULT 0,
    UnitVal REAL NOT NULL DEFAULT 0,
    IntRate REAL NOT NULL DEFAULT 0,
    LastIntDt TEXT
);

-- The units a pending ledger group (group key of INT_tInstLdgr) sells from an account's bond holding.
CREATE TABLE IF NOT EXISTS INV_tBondSale (
    OprBrID TEXT NOT NULL, BusnDt TEXT NOT NULL, InsGrpID INTEGER NOT NULL,
    AcctID TEXT NOT NULL, Units REAL NOT NULL DEFAULT 0, UnitVal REAL NOT NULL DEFAULT 0,
    PRIMARY KEY (OprBrID, BusnDt, InsGrpID)
);
