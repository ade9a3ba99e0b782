CREATE TABLE IF NOT EXISTS INT_tStatMstCreation (
    Code TEXT PRIMARY KEY,
    ItemName TEXT,
    OptionType TEXT,
    BrID TEXT,
    OprBrID TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
