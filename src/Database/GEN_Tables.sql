-- Tables shared by the screens: pick-list queries by purpose, addresses.
CREATE TABLE IF NOT EXISTS GEN_tListItem (
    Purpose TEXT PRIMARY KEY,
    ListSQL TEXT NOT NULL
);

CREATE TABLE IF NOT EXISTS GEN_tAddress (
    Purpose TEXT NOT NULL,
    ID TEXT NOT NULL,
    AddrXML TEXT,
    PRIMARY KEY (Purpose, ID)
);
