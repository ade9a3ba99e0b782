CREATE TABLE IF NOT EXISTS INT_tPanelValuers (
    SlNo TEXT PRIMARY KEY,
    BrID TEXT,
    PanelValuer TEXT,
    DateOfApp TEXT,
    Remarks TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
