-- ARC permission register; Approve is 'N' until approved ('Y') or rejected ('R').
CREATE TABLE IF NOT EXISTS CRT_tARCPerReg (
    SI_No TEXT PRIMARY KEY,
    LANo TEXT DEFAULT '',
    Branch_Id TEXT DEFAULT '',
    Nam_Of_Product TEXT DEFAULT '',
    AccNo TEXT DEFAULT '',
    Nam_Of_Borrower TEXT DEFAULT '',
    Amt_Sanctioned TEXT DEFAULT '',
    Amt_Outstanding TEXT DEFAULT '',
    As_On_Date TEXT DEFAULT '',
    Tot_OverDues TEXT DEFAULT '',
    Pri_Int_Penalty TEXT DEFAULT '',
    Others TEXT DEFAULT '',
    Per_Given_On TEXT DEFAULT '',
    Approve TEXT NOT NULL DEFAULT 'N'
);
