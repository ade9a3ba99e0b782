-- Staff loan applications. Approve: N new, Y approved, R rejected.
CREATE TABLE IF NOT EXISTS CRT_tStaff_Loan_App_Master (
    SI_No TEXT PRIMARY KEY,
    Loan_Application_No TEXT,
    Date_Of_Receipt TEXT,
    Employee_No TEXT,
    Employee_Name TEXT,
    Designation TEXT,
    BranchWhereWorking TEXT,
    Branch TEXT,
    Type_Of_Loan TEXT,
    Purpose TEXT,
    Loan_Amount_Requested TEXT,
    Amount_Recommended TEXT,
    Amount_Sanctioned TEXT,
    Date_Of_Sanction TEXT,
    Remarks TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
