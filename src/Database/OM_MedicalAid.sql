-- Medical aid register (DAL_MedicalAid): Approve N waiting for approval, Y approved, R rejected.
CREATE TABLE IF NOT EXISTS INT_tMedicalAid (Slno TEXT PRIMARY KEY, ReceiptDt TEXT, AppName TEXT, DisName TEXT, SanctionDt TEXT,
    SancAmount TEXT, DisburAmount TEXT, Branch TEXT, PaymentDt TEXT, VochrNo TEXT, WheRejected TEXT, Remarks TEXT, Approve TEXT NOT NULL DEFAULT 'N');
