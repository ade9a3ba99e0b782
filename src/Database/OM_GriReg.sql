-- Grievance register. Approve: N new, Y approved, R rejected.
CREATE TABLE IF NOT EXISTS CRT_tGrireg (
    SI_No TEXT PRIMARY KEY,
    Name_of_sen_of_comp TEXT,
    Dat_of_Receipt TEXT,
    Branch_Id TEXT,
    Nam_of_the_rela_par TEXT,
    Bri_cont_of_comp TEXT,
    Dat_of_disp TEXT,
    Act_taken TEXT,
    Dat_of_clo_rep TEXT,
    Remarks TEXT,
    Approve TEXT NOT NULL DEFAULT 'N'
);
