-- File reviews of loans up to 15 lakhs (OM_FileReviewupto15lakhs); account details come from
-- INT_tLoanAcctDesc (OM_FileReviewAbove15lakhs.sql).
CREATE TABLE IF NOT EXISTS INT_tFileReviewupto15lakhs (
    SLNo TEXT PRIMARY KEY,
    DateOfReview TEXT,
    LoanNoRefereceNo TEXT,
    BrID TEXT,
    PrdID TEXT,
    AcctID TEXT,
    NameOfTheParty TEXT,
    NameOfGuarantor TEXT,
    LSONo TEXT,
    LoanSanctioned TEXT,
    DateOFAvailment TEXT,
    AsOnDate TEXT,
    BalOs TEXT,
    TotalDue TEXT,
    SecurityDetails TEXT,
    Repaymentperformance TEXT,
    SubmissonBCSEUC TEXT,
    DateofSubmission TEXT,
    ComplianceOfLSOconditions TEXT,
    DateOfPostSanctionVisitbyBranch TEXT,
    GeneralRemarks TEXT,
    NewReviewDateOn TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
