CREATE TABLE IF NOT EXISTS INT_tStatMstCreation (
    Code TEXT PRIMARY KEY,
    ItemName TEXT,
    OptionType TEXT,
    BrID TEXT,
    OprBrID TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
INSERT OR IGNORE INTO GEN_tListItem(Purpose, ListSQL) VALUES ('StationeryCode', 'SELECT Code, ItemName FROM INT_tStatMstCreation ORDER BY Code');
