-- Top scores award register (DAL_Topscores): Approve N waiting for approval, Y approved, R rejected.
CREATE TABLE IF NOT EXISTS INT_tTopScores (Slno TEXT PRIMARY KEY, StudName TEXT, RepBy TEXT, MarksObtain TEXT, Percentge TEXT,
    Rank TEXT, YrPass TEXT, InstitName TEXT, Board TEXT, AwardGiven TEXT, AmountSaction TEXT, Branch TEXT, PaymentDt TEXT,
    VouchrNo TEXT, WheReject TEXT, Remarks TEXT, State TEXT, Approve TEXT NOT NULL DEFAULT 'N');
