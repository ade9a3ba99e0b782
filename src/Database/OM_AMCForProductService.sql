CREATE TABLE IF NOT EXISTS CUS_tAMCPrdService (
    ProductCode TEXT PRIMARY KEY,
    ProductName TEXT,
    ProductDesc TEXT,
    ExpiryDate TEXT,
    PartyCode TEXT,
    PartyName TEXT,
    PartsReplaced TEXT,
    DateOfReplacement TEXT,
    OprBrID TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
