-- School uniforms aid register (DAL_Uniforms): Approve N waiting for approval, Y approved, R rejected.
CREATE TABLE IF NOT EXISTS INT_tUniforms (Slno TEXT PRIMARY KEY, SchoolName TEXT, RepBy TEXT, TotNoStud TEXT, Branch TEXT,
    UnifmAmount TEXT, NoteAmount TEXT, OthCharg TEXT, WheReject TEXT, Remarks TEXT, Approve TEXT NOT NULL DEFAULT 'N');
