-- Bank master of OM_BankEntry. Approve: N new, Y approved, R rejected.
CREATE TABLE IF NOT EXISTS INT_tBankMst (
    BankCode TEXT PRIMARY KEY,
    BankName TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
