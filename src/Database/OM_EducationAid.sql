-- Education aid register (DAL_EducationAid): Approve N waiting for approval, Y approved, R rejected.
CREATE TABLE IF NOT EXISTS INT_tEducationAid (Slno TEXT PRIMARY KEY, DtReceipt TEXT, studname TEXT, Course TEXT, OthCourse TEXT,
    Institname TEXT, Disbursement TEXT, Branch TEXT, PayDate TEXT, VouchrNo TEXT, WheRejected TEXT, Remarks TEXT,
    GrdAmount_GrdXml TEXT, Approve TEXT NOT NULL DEFAULT 'N');

-- Pick list of the registers' Branch field.
INSERT OR IGNORE INTO GEN_tListItem (Purpose, ListSQL) VALUES ('Branch', 'SELECT BrID, BrName FROM GEN_tBranch ORDER BY BrID');
