-- The live POS database BdPdv of the SQL Server stand-in: the stand-in makes it from this file
-- when its data folder has none. No account is charged yet, so its folio counter can be moved.
CREATE TABLE PdvCta (
    PdvCta_Con int PRIMARY KEY,
    PdvCta_Fol int,
    PdvCta_FolTxt char(6),
    PdvCta_Sub decimal(18,2),
    PdvCta_Iva decimal(18,2)
);
CREATE TABLE PdvFol (
    PdvFol_Pos int,
    PdvFol_FolSat int
);
INSERT INTO PdvFol VALUES (1, 0);
