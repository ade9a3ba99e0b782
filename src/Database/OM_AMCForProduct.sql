CREATE TABLE IF NOT EXISTS CUS_tAMCForProduct (
    ProductCode TEXT PRIMARY KEY,
    PartyCode TEXT,
    PartyName TEXT,
    AMCStartDate TEXT,
    AMCEndDate TEXT,
    AMCPeriod TEXT,
    Comprehensive TEXT,
    PartsInAMC TEXT,
    Amount TEXT,
    Remarks TEXT,
    OprBrID TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
