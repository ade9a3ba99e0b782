-- Internal accounts and their status (OM_ChngAcctStatus), keyed by BrID, PrdID and AcctID.
CREATE TABLE IF NOT EXISTS INT_tAcctMst (
    BrID TEXT NOT NULL,
    PrdID TEXT NOT NULL,
    AcctID TEXT NOT NULL,
    AcctName TEXT,
    AcctStatus TEXT,
    AcctOpenDt TEXT,
    AcctCloseDt TEXT,
    Freezed TEXT,
    FreezedDt TEXT,
    CrtdBy TEXT,
    CrtdDt TEXT,
    LstModBy TEXT,
    LstModDt TEXT,
    LstApprvdBy TEXT,
    LstApprvdDt TEXT,
    Approve TEXT,
    Reject TEXT,
    SendToEdit TEXT,
    PRIMARY KEY (BrID, PrdID, AcctID)
);

-- Earlier states of an account, kept each time its status is changed; HstID is the key the history view asks by.
CREATE TABLE IF NOT EXISTS INT_tAcctMstHst (
    HstID INTEGER PRIMARY KEY AUTOINCREMENT,
    BrID TEXT, PrdID TEXT, AcctID TEXT, AcctName TEXT, AcctStatus TEXT, AcctOpenDt TEXT, AcctCloseDt TEXT,
    Freezed TEXT, FreezedDt TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT,
    LstApprvdDt TEXT, Approve TEXT, Reject TEXT, SendToEdit TEXT
);

-- Branch names and product descriptions shown beside the account key.
CREATE TABLE IF NOT EXISTS GEN_tBranch (
    BrID TEXT PRIMARY KEY,
    BrName TEXT
);
CREATE TABLE IF NOT EXISTS GEN_tProduct (
    PrdID TEXT PRIMARY KEY,
    PrdDesc TEXT
);

-- Pick list of account statuses.
INSERT OR IGNORE INTO GEN_tListItem (Purpose, ListSQL) VALUES ('ACS', 'SELECT ''Open'' AS AcctStatus UNION ALL SELECT ''Closed''');
