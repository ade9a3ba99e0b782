-- Branch and product masters the credit registers check and list.
CREATE TABLE IF NOT EXISTS GEN_tBranch (
    BrID TEXT PRIMARY KEY,
    BrName TEXT NOT NULL DEFAULT ''
);

CREATE TABLE IF NOT EXISTS GEN_tProduct (
    PrdID TEXT PRIMARY KEY,
    PrdName TEXT NOT NULL DEFAULT ''
);

INSERT OR IGNORE INTO GEN_tListItem (Purpose, ListSQL) VALUES ('Branch', 'SELECT BrID, BrName FROM GEN_tBranch ORDER BY BrID');
INSERT OR IGNORE INTO GEN_tListItem (Purpose, ListSQL) VALUES ('Product', 'SELECT PrdID, PrdName FROM GEN_tProduct ORDER BY PrdID');
