-- Relaxations granted in a loan sanction order (OM_RelaxationLSO), one row per SlNo.
CREATE TABLE IF NOT EXISTS HO_tRelaxationLSO (
    SlNo TEXT PRIMARY KEY,
    BrID TEXT,
    SanctionReference TEXT,
    Name TEXT,
    AmountSanction TEXT,
    PrdType TEXT,
    Natureofrelaxation TEXT,
    DetailofRelaxation TEXT,
    Dateofrelaxation TEXT,
    Remarks TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
