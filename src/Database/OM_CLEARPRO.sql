-- Clearance register of proposals; Approve is 'N' until approved ('Y') or rejected ('R').
CREATE TABLE IF NOT EXISTS CRT_tCleaRegProposal (
    SI_No TEXT PRIMARY KEY,
    BrId TEXT DEFAULT '',
    Name_Of_Party TEXT DEFAULT '',
    Type_Of_Loan TEXT DEFAULT '',
    Amount TEXT DEFAULT '',
    Amount_Recommended TEXT DEFAULT '',
    Date TEXT DEFAULT '',
    InPrincipleGivenBy TEXT DEFAULT '',
    Approve TEXT NOT NULL DEFAULT 'N'
);
