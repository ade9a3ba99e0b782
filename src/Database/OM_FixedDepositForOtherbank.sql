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
-- Pick list of the deposits.
INSERT OR IGNORE INTO GEN_tListItem (Purpose, ListSQL) VALUES ('FixedDepOtrBanks', 'SELECT AcctNo, NameOfBank FROM INT_tFixedDepOtrBanks ORDER BY AcctNo');
