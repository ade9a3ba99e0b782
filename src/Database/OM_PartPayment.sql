-- Part payments, keyed on the ledger number; Approve is 'N' until approved ('Y') or rejected ('R').
CREATE TABLE IF NOT EXISTS INT_tPartPayment (
    LedgerNo TEXT PRIMARY KEY,
    LODNo TEXT DEFAULT '',
    InterestAmount TEXT DEFAULT '',
    PrincipalAmount TEXT DEFAULT '',
    TransactionDate TEXT DEFAULT '',
    JVNO TEXT DEFAULT '',
    ValueDate TEXT DEFAULT '',
    Approve TEXT NOT NULL DEFAULT 'N'
);
