-- Interest concession register. Approve: N new, Y approved, R rejected.
CREATE TABLE IF NOT EXISTS CRT_tInterest_Concession (
    SI_No TEXT PRIMARY KEY,
    Date_Of_Receipt TEXT,
    LA_NO TEXT,
    Branch TEXT,
    Account_No TEXT,
    Name_Of_The_Party TEXT,
    Name_Of_The_Gurantor TEXT,
    Loan_Amount TEXT,
    Amount_Waived TEXT,
    Interest_Consession_Yield TEXT,
    Date_Of_Sanction TEXT,
    Total_Amount_Collected TEXT,
    Remarks TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);

-- Branches (GEN_tBranch) to choose from; a register record must name one of them.
INSERT OR IGNORE INTO GEN_tListItem(Purpose, ListSQL) VALUES ('Branch', 'SELECT BrID, BrName FROM GEN_tBranch ORDER BY BrID');
