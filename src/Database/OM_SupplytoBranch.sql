CREATE TABLE IF NOT EXISTS INT_tSupplyHdr (
    TxnID TEXT PRIMARY KEY,
    TxtDt TEXT,
    BrdIDno TEXT,
    BranchIndent TEXT,
    SupplyDt TEXT,
    OprBrID TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
CREATE TABLE IF NOT EXISTS INT_tSupplytoBranch (
    TxnID TEXT,
    RCB TEXT,
    suppliedqty TEXT
);
