-- BDP sanction register; Approve is 'N' until approved ('Y') or rejected ('R').
CREATE TABLE IF NOT EXISTS CRT_tBDPSanction (
    SI_No TEXT PRIMARY KEY,
    Branch_Name TEXT DEFAULT '',
    Date_Of_Receipt TEXT DEFAULT '',
    No_Of_Ac_Sanctioned TEXT DEFAULT '',
    Amount TEXT DEFAULT '',
    Monthname TEXT DEFAULT '',
    Yearname TEXT DEFAULT '',
    Verified_On TEXT DEFAULT '',
    Remarks TEXT DEFAULT '',
    Approve TEXT NOT NULL DEFAULT 'N'
);
