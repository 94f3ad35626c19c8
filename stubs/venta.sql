-- A day's sale for the sample backups (make-backup.sh puts the sale date in place of @FECHA).
-- PdvCta holds the columns that SetPdv's grid and its UPDATE use; folio 0 marks an account
-- without an invoice.
CREATE TABLE PdvCta (
    PdvCta_Con int PRIMARY KEY,
    PdvCta_Fol int,
    PdvCta_FolTxt char(6),
    PdvCta_Cta int,
    PdvCta_Hor char(5),
    PdvCta_Hrc char(5),
    PdvCta_Sub decimal(18,2),
    PdvCta_Iva decimal(18,2),
    PdvCta_Pos int,
    PdvCta_Caj int
);
INSERT INTO PdvCta VALUES
    (1, 1203, '001203', 11, '09:05', '09:40', 100.00, 16.00, 1, 1),
    (2, 1201, '001201', 12, '09:10', '09:55', 250.50, 40.08, 1, 1),
    (3, 0, '000000', 13, '09:30', '', 80.00, 12.80, 2, 1),
    (4, 1202, '001202', 14, '10:02', '10:30', 42.00, 6.72, 2, 1),
    (5, 1205, '001205', 15, '11:15', '12:00', 310.25, 49.64, 1, 2),
    (6, 1204, '001204', 16, '11:20', '11:58', 18.00, 2.88, 3, 2),
    (7, 0, '000000', 17, '12:01', '', 55.00, 8.80, 3, 2),
    (8, 1206, '001206', 18, '12:45', '13:30', 99.99, 16.00, 1, 1),
    (9, 1208, '001208', 19, '13:10', '14:05', 120.00, 19.20, 2, 2),
    (10, 1207, '001207', 20, '13:40', '14:10', 64.50, 10.32, 2, 1),
    (11, 0, '000000', 21, '14:00', '', 12.00, 1.92, 1, 2),
    (12, 1209, '001209', 22, '14:30', '15:02', 200.00, 32.00, 3, 1);
CREATE TABLE PdvPrm (PdvPrm_FecVta datetime);
INSERT INTO PdvPrm VALUES ('@FECHA 00:00:00');
