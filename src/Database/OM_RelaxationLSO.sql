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

-- Charges that apply to a product, the LCharge pick list (@P_PrdID, "Manual" when the screen has no product).
CREATE TABLE IF NOT EXISTS GEN_tPrdCharge (PrdID TEXT NOT NULL, ChargeID TEXT NOT NULL, ChargeDesc TEXT, PRIMARY KEY (PrdID, ChargeID));
INSERT OR IGNORE INTO GEN_tListItem (Purpose, ListSQL) VALUES ('LCharge', 'SELECT ChargeID, ChargeDesc FROM GEN_tPrdCharge WHERE PrdID = @P_PrdID');
