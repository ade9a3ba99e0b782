-- Fixed deposits placed with other banks (OM_FixedDepositForOtherbank).
CREATE TABLE IF NOT EXISTS INT_tFixedDepOtrBanks (
    AcctNo TEXT PRIMARY KEY,
    NameOfBank TEXT,
    BranchName TEXT,
    DepRecNo TEXT,
    RTGSNo TEXT,
    DepositAmt TEXT,
    DtOfDeposit TEXT,
    DtOfMaturity TEXT,
    PeriodInDays TEXT,
    PeriodInMonths TEXT,
    PeriodInYears TEXT,
    Roi TEXT,
    TransDt TEXT,
    JVNo TEXT,
    LienProvision TEXT,
    CrtdBy TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
