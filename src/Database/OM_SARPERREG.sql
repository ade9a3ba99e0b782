-- SARFAESI permission register; Approve is 'N' until approved ('Y') or rejected ('R').
CREATE TABLE IF NOT EXISTS CRT_tSARFPERREG (
    SI_No TEXT PRIMARY KEY,
    BDPSanRef TEXT DEFAULT '',
    Branch_ID TEXT DEFAULT '',
    Nam_Of_Product TEXT DEFAULT '',
    AccNo TEXT DEFAULT '',
    Nam_Of_Borrower TEXT DEFAULT '',
    Loan_Amt_Sanctioned TEXT DEFAULT '',
    As_On_Date TEXT DEFAULT '',
    Pre_Dues TEXT DEFAULT '',
    Int_Pen_Total TEXT DEFAULT '',
    Dat_Of_Ho_Per TEXT DEFAULT '',
    Dat_Of_Handle_LAD TEXT DEFAULT '',
    Dat_Of_ForClosure TEXT DEFAULT '',
    OriginalFile TEXT DEFAULT '',
    Remarks TEXT DEFAULT '',
    Approve TEXT NOT NULL DEFAULT 'N'
);
