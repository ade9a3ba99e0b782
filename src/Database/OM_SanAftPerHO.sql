-- Sanctions after permission from head office. Approve: N new, Y approved, R rejected.
CREATE TABLE IF NOT EXISTS CRT_tSanctionafterPermissionFromHO (
    SI_No TEXT PRIMARY KEY,
    Date_Of_Receipt TEXT,
    Branch TEXT,
    Name_Of_The_Party TEXT,
    Name_Of_Product TEXT,
    Loan_Amount_Requested TEXT,
    Amount_Sanctioned TEXT,
    Date_Of_Sanction TEXT,
    Remarks TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
