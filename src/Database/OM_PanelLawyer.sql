CREATE TABLE IF NOT EXISTS INT_tPanelLawyer (
    SLNo TEXT PRIMARY KEY,
    BrID TEXT,
    PanelLawyersEngaged TEXT,
    DateOdAppPanel TEXT,
    Remarks TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
