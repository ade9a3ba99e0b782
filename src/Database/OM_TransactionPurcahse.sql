CREATE TABLE IF NOT EXISTS INT_tPurchaseHdr (
    InvoiceNo TEXT PRIMARY KEY,
    InvoiceDate TEXT,
    RCBNO TEXT,
    Suppliercd TEXT,
    Delivery TEXT,
    PurchaseDT TEXT,
    InvoiceAMT TEXT,
    PaymentDET TEXT,
    DiscountAmt TEXT,
    OprBrID TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
CREATE TABLE IF NOT EXISTS INT_tTransactionPurcahse (
    InvoiceNo TEXT,
    RCBNO TEXT,
    Suppliercd TEXT,
    Quantity TEXT
);
