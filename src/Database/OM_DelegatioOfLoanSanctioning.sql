-- Delegation of loan sanctioning powers to branch heads. Approve: N new, Y approved, R rejected.
CREATE TABLE IF NOT EXISTS INT_tDelegationOfLoanSanctioning (
    SlNo TEXT PRIMARY KEY,
    BrID TEXT,
    BranchManagerName TEXT,
    BranchHeadCadre TEXT,
    DateOfJoing TEXT,
    SanctionPowersDelegated TEXT,
    SanctionReference TEXT,
    WithEffectFrom TEXT,
    Remarks TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);

-- Head of each branch, shown when the branch is chosen.
CREATE TABLE IF NOT EXISTS INT_tBrHead (
    BrID TEXT PRIMARY KEY,
    EmpLName TEXT,
    Desgn TEXT,
    DOJ TEXT
);
