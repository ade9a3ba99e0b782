CREATE TABLE IF NOT EXISTS INT_tStationeryMst (
    Product TEXT PRIMARY KEY,
    RCB TEXT,
    ItemName TEXT,
    ItemDesc TEXT,
    MinimumStock TEXT,
    MaximumStock TEXT,
    ReorderStock TEXT,
    OprBrID TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
