-- Foreclosure register. Approve: N new, Y approved, R rejected.
CREATE TABLE IF NOT EXISTS CRT_tForeclosure (
    SI_No TEXT PRIMARY KEY,
    LANo TEXT,
    Branch_ID TEXT,
    Nam_Of_Product TEXT,
    AccNo TEXT,
    Nam_Of_Borrower TEXT,
    Amt_Sanctioned TEXT,
    Amt_OutStanding TEXT,
    As_On_Date TEXT,
    Tot_OverDues TEXT,
    Pri_Int_Penalty TEXT,
    Others TEXT,
    Per_Given_On TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
