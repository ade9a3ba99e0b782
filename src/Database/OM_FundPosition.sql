-- Fund position of a financial year (OM_FundPosition), one row per SlNo: the fund allotted (FndAltd) split into
-- education aid, medical aid and others.
CREATE TABLE IF NOT EXISTS HO_tFundPosition (
    SlNo TEXT PRIMARY KEY,
    FnYr TEXT,
    FndAltd TEXT,
    EduAid TEXT,
    MdAid TEXT,
    Others TEXT,
    Remarks TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
