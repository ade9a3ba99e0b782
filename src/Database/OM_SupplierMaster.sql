CREATE TABLE IF NOT EXISTS INT_tSupplierMst (
    SupplierCode TEXT PRIMARY KEY,
    SupplierName TEXT,
    Address TEXT,
    PhoneNo TEXT,
    OprBrID TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
