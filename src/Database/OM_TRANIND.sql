-- Indents and their items; Approve is 'N' until approved ('Y') or rejected ('R').
CREATE TABLE IF NOT EXISTS CUS_tTranIndentMas (
    Indent_No TEXT PRIMARY KEY,
    Indent_Date TEXT DEFAULT '',
    Branch_Id TEXT DEFAULT '',
    Approve TEXT NOT NULL DEFAULT 'N'
);

CREATE TABLE IF NOT EXISTS CUS_tTranIndentDet (
    Indent_No TEXT NOT NULL,
    Item_Code TEXT DEFAULT '',
    Item_Name TEXT DEFAULT '',
    Quantity TEXT DEFAULT '',
    Remarks TEXT DEFAULT ''
);
