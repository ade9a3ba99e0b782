CREATE TABLE IF NOT EXISTS INT_tStockOfPrinting (
    Code TEXT,
    BrID TEXT,
    PurchaseRate TEXT,
    NoOfItem TEXT,
    StockDate TEXT,
    OptionType TEXT,
    OprBrID TEXT,
    Approve TEXT NOT NULL DEFAULT 'N',
    PRIMARY KEY (Code, BrID)
);
