-- Earlier states of an account, kept each time its status is changed; HstID is the key the history view asks by.
CREATE TABLE IF NOT EXISTS INT_tAcctMstHst (
    HstID INTEGER PRIMARY KEY AUTOINCREMENT,
    BrID TEXT, PrdID TEXT, AcctID TEXT, AcctName TEXT, AcctStatus TEXT, AcctOpenDt TEXT, AcctCloseDt TEXT,
    Freezed TEXT, FreezedDt TEXT, CrtdBy TEXT, CrtdDt TEXT, LstModBy TEXT, LstModDt TEXT, LstApprvdBy TEXT,
    LstApprvdDt TEXT, Approve TEXT, Reject TEXT, SendToEdit TEXT
);
