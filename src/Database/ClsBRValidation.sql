-- Business rules checked by ClsBRValidation.FnBrValidation before a screen posts.
CREATE TABLE IF NOT EXISTS GEN_tBRRule (
    MnuID TEXT,
    Oprtn TEXT,
    RuleID TEXT,
    RuleSQL TEXT,
    MsgID TEXT,
    TblName TEXT,
    FldName TEXT,
    Override TEXT,
    PRIMARY KEY (MnuID, RuleID)
);
