CREATE TABLE IF NOT EXISTS INT_tTDSVendorMst (
    BrID TEXT NOT NULL,
    VendorID TEXT NOT NULL,
    VendorName TEXT,
    OprBrID TEXT,
    Approve TEXT NOT NULL DEFAULT 'N',
    PRIMARY KEY (BrID, VendorID)
);
INSERT OR IGNORE INTO GEN_tListItem(Purpose, ListSQL) VALUES ('TDSVendor', 'SELECT VendorID, VendorName FROM INT_tTDSVendorMst ORDER BY VendorID');
