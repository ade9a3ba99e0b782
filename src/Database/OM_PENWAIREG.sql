-- Penalty waiver register; Approve is 'N' until approved ('Y') or rejected ('R').
CREATE TABLE IF NOT EXISTS CRT_tPenWaiReg (
    SI_No TEXT PRIMARY KEY,
    Date_Of_Receipt TEXT DEFAULT '',
    LANo TEXT DEFAULT '',
    Branch_Id TEXT DEFAULT '',
    Product_Name TEXT DEFAULT '',
    AccNo TEXT DEFAULT '',
    Name_Of_The_Party TEXT DEFAULT '',
    Name_Of_Gurantor TEXT DEFAULT '',
    Loan_Amount TEXT DEFAULT '',
    Total_Dues TEXT DEFAULT '',
    Int_Penalty_Charge TEXT DEFAULT '',
    Penalty_Waived TEXT DEFAULT '',
    Dat_Of_Sanction TEXT DEFAULT '',
    Tot_Amt_Collected TEXT DEFAULT '',
    Dat_Of_Collection TEXT DEFAULT '',
    Remarks TEXT DEFAULT '',
    Approve TEXT NOT NULL DEFAULT 'N'
);
