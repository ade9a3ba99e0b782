-- Solatium register (DAL_Solatium): Approve N waiting for approval, Y approved, R rejected.
CREATE TABLE IF NOT EXISTS INT_tSolatium (Slno TEXT PRIMARY KEY, DelName TEXT, ExpDate TEXT, NatDeath TEXT, SancAmount TEXT,
    Branch TEXT, PaymentDt TEXT, VouchrNo TEXT, WheReject TEXT, Remarks TEXT, Approve TEXT NOT NULL DEFAULT 'N');
