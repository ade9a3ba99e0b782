-- Tables shared by the screens: pick-list queries by purpose, addresses, branches, products, product charges, internal accounts.
CREATE TABLE IF NOT EXISTS GEN_tListItem (
    Purpose TEXT PRIMARY KEY,
    ListSQL TEXT NOT NULL
);

CREATE TABLE IF NOT EXISTS GEN_tAddress (
    Purpose TEXT NOT NULL,
    ID TEXT NOT NULL,
    AddrXML TEXT,
    PRIMARY KEY (Purpose, ID)
);

-- Branch names and product descriptions shown beside the account keys.
CREATE TABLE IF NOT EXISTS GEN_tBranch (
    BrID TEXT PRIMARY KEY,
    BrName TEXT
);
CREATE TABLE IF NOT EXISTS GEN_tProduct (
    PrdID TEXT PRIMARY KEY,
    PrdDesc TEXT
);

-- Charges that apply to a product.
CREATE TABLE IF NOT EXISTS GEN_tPrdCharge (PrdID TEXT NOT NULL, ChargeID TEXT NOT NULL, ChargeDesc TEXT, PRIMARY KEY (PrdID, ChargeID));

-- Internal accounts and their status, keyed by BrID, PrdID and AcctID.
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
    CusBrId TEXT,
    CusID TEXT,
    IntrodNo TEXT,
    AcctCy TEXT,
    AcctCyID TEXT,
    GLHeadId TEXT,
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

-- Pick lists of account statuses, branches, products and a product's charges (LCharge: @P_PrdID, "Manual" when the screen has no product).
INSERT OR IGNORE INTO GEN_tListItem (Purpose, ListSQL) VALUES ('ACS', 'SELECT ''Open'' AS AcctStatus UNION ALL SELECT ''Closed''');
INSERT OR IGNORE INTO GEN_tListItem (Purpose, ListSQL) VALUES ('Branch', 'SELECT BrID, BrName FROM GEN_tBranch ORDER BY BrID');
INSERT OR IGNORE INTO GEN_tListItem (Purpose, ListSQL) VALUES ('Product', 'SELECT PrdID, PrdDesc FROM GEN_tProduct ORDER BY PrdID');
INSERT OR IGNORE INTO GEN_tListItem (Purpose, ListSQL) VALUES ('LCharge', 'SELECT ChargeID, ChargeDesc FROM GEN_tPrdCharge WHERE PrdID = @P_PrdID');
