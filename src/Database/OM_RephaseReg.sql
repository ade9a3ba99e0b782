-- Rephasement register. Approve: N new, Y approved, R rejected.
CREATE TABLE IF NOT EXISTS CRT_tRephaseReg (
    SI_No TEXT PRIMARY KEY,
    LANo TEXT,
    Branch_Id TEXT,
    Product_Name TEXT,
    Loan_Acc_No TEXT,
    Name_Of_The_Borrower TEXT,
    As_On_Date TEXT,
    Org_Sanction_Amt TEXT,
    Prin_Bal_OutStanding TEXT,
    Org_Repay_Period TEXT,
    Amt_Rephased TEXT,
    Dat_Of_Rephasement TEXT,
    Rephase_Period TEXT,
    Rat_Of_Int_Rephase TEXT,
    Int_Penalty_Chages_Paid TEXT,
    Reason_Rephase TEXT,
    Manager_Provide_Loan TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
