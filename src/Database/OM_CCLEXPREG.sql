-- Cash credit limit expiry register; Approve is 'N' until approved ('Y') or rejected ('R').
CREATE TABLE IF NOT EXISTS CRT_tCClimitExpReg (
    SI_No TEXT PRIMARY KEY,
    MonthName TEXT DEFAULT '',
    LANo TEXT DEFAULT '',
    Name_Of_Branch TEXT DEFAULT '',
    Product_Name TEXT DEFAULT '',
    AccNo TEXT DEFAULT '',
    Name_Of_The_Borrower TEXT DEFAULT '',
    Limit_Sanctioned TEXT DEFAULT '',
    Valid_Limit TEXT DEFAULT '',
    Due_Dat_Limit TEXT DEFAULT '',
    Remarks TEXT DEFAULT '',
    Approve TEXT NOT NULL DEFAULT 'N'
);
