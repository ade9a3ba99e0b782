-- Education aid register (DAL_EducationAid): Approve N waiting for approval, Y approved, R rejected.
CREATE TABLE IF NOT EXISTS INT_tEducationAid (Slno TEXT PRIMARY KEY, DtReceipt TEXT, studname TEXT, Course TEXT, OthCourse TEXT,
    Institname TEXT, Disbursement TEXT, Branch TEXT, PayDate TEXT, VouchrNo TEXT, WheRejected TEXT, Remarks TEXT,
    GrdAmount_GrdXml TEXT, Approve TEXT NOT NULL DEFAULT 'N');

-- Shared by the staff welfare registers: branch and product masters (branch checks, names) and the
-- accounts whose status the registers' account status members read and write.
CREATE TABLE IF NOT EXISTS GEN_tBranch (BrID TEXT PRIMARY KEY, BrName TEXT);
CREATE TABLE IF NOT EXISTS GEN_tProduct (PrdID TEXT PRIMARY KEY, PrdDesc TEXT);
CREATE TABLE IF NOT EXISTS INT_tAcctMst (BrID TEXT, PrdID TEXT, AcctID TEXT, AcctStatus TEXT, Freezed TEXT, AcctOpenDt TEXT,
    AcctCloseDt TEXT, FreezedDt TEXT, PRIMARY KEY (BrID, PrdID, AcctID));

-- Pick lists of the registers: branches (the Branch field) and account statuses (ACS).
INSERT OR IGNORE INTO GEN_tListItem (Purpose, ListSQL) VALUES ('Branch', 'SELECT BrID, BrName FROM GEN_tBranch ORDER BY BrID');
INSERT OR IGNORE INTO GEN_tListItem (Purpose, ListSQL) VALUES ('ACS', 'SELECT ''Open'' AS AcctStatus UNION ALL SELECT ''Closed''');
