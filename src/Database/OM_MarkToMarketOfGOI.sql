-- Mark-to-market valuations of GOI securities (OM_MarkToMarketOfGOI).
CREATE TABLE IF NOT EXISTS INV_tMarkToMarketGOI (
    Name TEXT PRIMARY KEY,
    CurMrktPrice TEXT,
    Noofunit TEXT,
    CurMrktVal TEXT,
    BookVal TEXT,
    MrkttoMrktLoss TEXT,
    TransDt TEXT,
    JVNo TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
-- Share products and their charges, read by the screen's product field event.
CREATE TABLE IF NOT EXISTS CUS_tShrPrdMst (
    PrdID TEXT PRIMARY KEY,
    PrdShrtDesc TEXT,
    HasRepatriate TEXT
);
CREATE TABLE IF NOT EXISTS CUS_tPrdChrgs (
    PrdID TEXT,
    ChargeID TEXT,
    PRIMARY KEY (PrdID, ChargeID)
);
-- Sellers, read for descriptions.
CREATE TABLE IF NOT EXISTS FAM_tSellerMst (
    SellerCode TEXT PRIMARY KEY,
    SellerName TEXT
);
