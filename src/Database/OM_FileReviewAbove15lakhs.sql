-- File reviews of loans above 15 lakhs (OM_FileReviewAbove15lakhs) and their financial figures.
CREATE TABLE IF NOT EXISTS INT_tFileReviewAbove15lakhs (
    SLNo TEXT PRIMARY KEY,
    DateOfReview TEXT,
    LoanReferenceNo TEXT,
    BrID TEXT,
    PrdID TEXT,
    AcctID TEXT,
    NameOfTheParty TEXT,
    NameOfGuarantor TEXT,
    LineOfActivity TEXT,
    LSONo TEXT,
    LoanSanctioned TEXT,
    DateOfAvailment TEXT,
    AsOnDate TEXT,
    BalOs TEXT,
    ToTalDue TEXT,
    GroupLiability TEXT,
    RepaymentPerformance TEXT,
    SubmissonBCSEUC TEXT,
    DateOfSubmission TEXT,
    ComplianceofLSOCondition TEXT,
    DateOfPostSanction TEXT,
    NameofMortgagor TEXT,
    DescriptionOfProperty TEXT,
    Value TEXT,
    TypeOfMortgage TEXT,
    CreditRating TEXT,
    PresentStatusOfTheProject TEXT,
    GeneralRemarks TEXT,
    NextReviewDateOn TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
CREATE TABLE IF NOT EXISTS INT_tFileReviewAbove15lakhsFin (
    SLNo TEXT PRIMARY KEY,
    FinYear TEXT,
    SalesTurnover TEXT,
    Purchases TEXT,
    Grossprofit TEXT,
    Netprofit TEXT
);
-- Loan account details the file reviews fill in from BrID, PrdID and AcctID.
CREATE TABLE IF NOT EXISTS INT_tLoanAcctDesc (
    BrID TEXT,
    PrdID TEXT,
    AcctID TEXT,
    MemLName TEXT,
    Guarreln TEXT,
    LSONO TEXT,
    SanctionAmt TEXT,
    OpeningDt TEXT,
    TotOS TEXT,
    TotDue TEXT,
    PRIMARY KEY (BrID, PrdID, AcctID)
);
