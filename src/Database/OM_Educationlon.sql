-- Education loan register (DAL_Educationlon): Approve N waiting for approval, Y approved, R rejected.
CREATE TABLE IF NOT EXISTS INT_tEducationLoan (Slno TEXT PRIMARY KEY, DtReceipt TEXT, studname TEXT, Course TEXT, OthCourse TEXT,
    Institname TEXT, AcadYear TEXT, ReqAmount TEXT, SanctionAmt TEXT, SancDt TEXT, Branch TEXT, WheRejected TEXT, Remarks TEXT,
    Approve TEXT NOT NULL DEFAULT 'N');
