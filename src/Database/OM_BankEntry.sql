-- Bank master of OM_BankEntry. Approve: N new, Y approved, R rejected.
CREATE TABLE IF NOT EXISTS INT_tBankMst (
    BankCode TEXT PRIMARY KEY,
    BankName TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
-- Pick list of the approved banks.
INSERT OR IGNORE INTO GEN_tListItem (Purpose, ListSQL) VALUES ('BankMst', 'SELECT BankCode, BankName FROM INT_tBankMst WHERE Approve = ''Y'' ORDER BY BankCode');
