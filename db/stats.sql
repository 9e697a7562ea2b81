-- Statistics: herd headcounts by category, UBE calculations, Octagri anomalies (schema
-- stats), and the Arsoe data they read (schema ede): bovine movements, the herds' Octagri
-- enterprises; ear tags are those of ede.BOUC_BOVIN (db/print.sql). Other areas insert test rows into:
--   ede.MVT_BOVIN (CpCheptel, NumCheptel, CpBovin, NumBovin, DtEntree DATE, CauseEntree CHAR(1),
--       DtSortie DATE NULL = present, TypeProduction INT, EstVache INT, DtChargement DATE = load of
--       the Arsoe file); sex and birth date come from ede.BOVIN.
-- Procedure parameters are named p_<name of the code's @parameter> (the data worker adds the prefix).

DROP TABLE IF EXISTS ede.MVT_BOVIN;
CREATE TABLE ede.MVT_BOVIN (
  CpCheptel CHAR(2) NOT NULL,
  NumCheptel CHAR(8) NOT NULL,
  CpBovin CHAR(2) NOT NULL,
  NumBovin VARCHAR(12) NOT NULL,
  DtEntree DATE NOT NULL,
  CauseEntree CHAR(1) NOT NULL,
  DtSortie DATE NULL,
  TypeProduction INT NOT NULL,
  EstVache INT NOT NULL DEFAULT 0,
  DtChargement DATE NOT NULL,
  PRIMARY KEY (CpCheptel, NumCheptel, CpBovin, NumBovin, DtEntree)
);

DROP TABLE IF EXISTS ede.CHEPTEL_ENT_OCTAGRI;
CREATE TABLE ede.CHEPTEL_ENT_OCTAGRI (
  CpCheptel CHAR(2) NOT NULL,
  NumCheptel CHAR(8) NOT NULL,
  CodeOctagri CHAR(10) NOT NULL,
  ExternalTableId CHAR(16) NOT NULL,
  PRIMARY KEY (CpCheptel, NumCheptel)
);

DROP TABLE IF EXISTS stats.EFF_PAR_CATEGORIE;
CREATE TABLE stats.EFF_PAR_CATEGORIE (
  IDEffectif INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  NumCheptel CHAR(8) NOT NULL,
  DtEffectif DATE NOT NULL,
  DtMajFichierSource DATE NULL,
  DtExtraction DATETIME NOT NULL,
  CdModeExtraction VARCHAR(10) NOT NULL
);

DROP TABLE IF EXISTS stats.EFF_PAR_CATEGORIE_DETAIL;
CREATE TABLE stats.EFF_PAR_CATEGORIE_DETAIL (
  IDEffectifDetail INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  CdEffectif INT NOT NULL,
  CpBovin CHAR(2) NOT NULL,
  NumBovin VARCHAR(12) NOT NULL,
  CauseEntree CHAR(1) NOT NULL,
  CdCategorie INT NOT NULL
);

DROP TABLE IF EXISTS stats.CALCUL_UBE;
CREATE TABLE stats.CALCUL_UBE (
  CpCheptel CHAR(2) NOT NULL,
  NumCheptel CHAR(8) NOT NULL,
  CdAnnee CHAR(2) NOT NULL,
  CotisationBovine DECIMAL(12,2) NOT NULL DEFAULT 0,
  CotisationOvine DECIMAL(12,2) NOT NULL DEFAULT 0,
  CotisationCaprine DECIMAL(12,2) NOT NULL DEFAULT 0,
  NbJoursVache INT NOT NULL DEFAULT 0,
  NbJoursMale INT NOT NULL DEFAULT 0,
  NbJoursGenisse INT NOT NULL DEFAULT 0,
  UbeVache DECIMAL(12,3) NOT NULL DEFAULT 0,
  UbeAutresBovins DECIMAL(12,3) NOT NULL DEFAULT 0,
  NbOvinsLait INT NOT NULL DEFAULT 0,
  NbOvinsViande INT NOT NULL DEFAULT 0,
  NbOvinsEngrais INT NOT NULL DEFAULT 0,
  UbeOvinsRepro DECIMAL(12,3) NOT NULL DEFAULT 0,
  UbeOvinsEngrais DECIMAL(12,3) NOT NULL DEFAULT 0,
  NbCaprinsLait INT NOT NULL DEFAULT 0,
  NbCaprinsViande INT NOT NULL DEFAULT 0,
  NbCaprinsEngrais INT NOT NULL DEFAULT 0,
  UbeCaprinsRepro DECIMAL(12,3) NOT NULL DEFAULT 0,
  UbeCaprinsEngrais DECIMAL(12,3) NOT NULL DEFAULT 0,
  PRIMARY KEY (CpCheptel, NumCheptel, CdAnnee)
);

DROP TABLE IF EXISTS stats.ANO_CHEP_OCTAGRI;
CREATE TABLE stats.ANO_CHEP_OCTAGRI (
  Cheptel CHAR(8) NOT NULL,
  CodeEntOctagri CHAR(10) NOT NULL,
  IdEntOctagri CHAR(16) NULL,
  Synchro TINYINT UNSIGNED NOT NULL,
  CodeAnomalie INT NOT NULL,
  LibelleAnomalie VARCHAR(250) NOT NULL,
  DtAnomalie DATETIME NOT NULL,
  Statut CHAR(1) NOT NULL,
  PRIMARY KEY (Cheptel, CodeEntOctagri, Synchro)
);

-- An anomaly with the herd's species (active production periods), category, farmer and commune.
CREATE OR REPLACE VIEW stats.V_ANO_CHEP_OCTAGRI AS
SELECT a.Cheptel, a.CodeEntOctagri, a.IdEntOctagri, a.Synchro, a.CodeAnomalie, a.LibelleAnomalie,
       a.DtAnomalie, a.Statut,
       EXISTS (SELECT 1 FROM ede.CHEPTEL_PERIODE_PRODUCTION p WHERE p.CpCheptel = 'FR' AND p.NumCheptel = a.Cheptel AND p.Espece = 'B'
               AND p.DtDebutProduction <= CURDATE() AND (p.DtFinProduction IS NULL OR p.DtFinProduction >= CURDATE())) AS EstBovins,
       EXISTS (SELECT 1 FROM ede.CHEPTEL_PERIODE_PRODUCTION p WHERE p.CpCheptel = 'FR' AND p.NumCheptel = a.Cheptel AND p.Espece = 'O'
               AND p.DtDebutProduction <= CURDATE() AND (p.DtFinProduction IS NULL OR p.DtFinProduction >= CURDATE())) AS EstOvins,
       EXISTS (SELECT 1 FROM ede.CHEPTEL_PERIODE_PRODUCTION p WHERE p.CpCheptel = 'FR' AND p.NumCheptel = a.Cheptel AND p.Espece = 'C'
               AND p.DtDebutProduction <= CURDATE() AND (p.DtFinProduction IS NULL OR p.DtFinProduction >= CURDATE())) AS EstCaprins,
       EXISTS (SELECT 1 FROM ede.CHEPTEL_PERIODE_PRODUCTION p WHERE p.CpCheptel = 'FR' AND p.NumCheptel = a.Cheptel AND p.Espece = 'P'
               AND p.DtDebutProduction <= CURDATE() AND (p.DtFinProduction IS NULL OR p.DtFinProduction >= CURDATE())) AS EstPorcins,
       EXISTS (SELECT 1 FROM ede.CHEPTEL_PERIODE_PRODUCTION p WHERE p.CpCheptel = 'FR' AND p.NumCheptel = a.Cheptel AND p.Espece = 'V'
               AND p.DtDebutProduction <= CURDATE() AND (p.DtFinProduction IS NULL OR p.DtFinProduction >= CURDATE())) AS EstVolailles,
       c.CategorieCheptelBovin AS Categorie, c.Denomination AS NomEleveur, c.Commune
FROM stats.ANO_CHEP_OCTAGRI a
LEFT JOIN ede.CHEPTEL c ON c.CpCheptel = 'FR' AND c.NumCheptel = a.Cheptel;

DELIMITER //

-- Bovine movements: the animals present in a herd at a date (entered on or before it, not left).
CREATE OR REPLACE PROCEDURE ede.sp_getcol_MVT_BOVIN_Cheptel(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8), IN p_DtEffectif DATE)
BEGIN
  SELECT m.CpBovin, m.NumBovin, m.CauseEntree FROM ede.MVT_BOVIN m
  WHERE m.CpCheptel = p_CpCheptel AND m.NumCheptel = p_NumCheptel
    AND m.DtEntree <= p_DtEffectif AND (m.DtSortie IS NULL OR m.DtSortie > p_DtEffectif)
  ORDER BY m.CpBovin, m.NumBovin;
END //

-- The same, of one production type, sex and kind of animal, aged (in months at the date) from
-- p_AgeDebut included to p_AgeFin excluded.
CREATE OR REPLACE PROCEDURE ede.sp_getcol_MVT_BOVIN_CheptelGroupeAge(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8), IN p_DtEffectif DATE,
  IN p_TypeProduction INT, IN p_Sexe CHAR(1), IN p_TypeAnimal INT, IN p_AgeDebut INT, IN p_AgeFin INT)
BEGIN
  SELECT m.CpBovin, m.NumBovin, m.CauseEntree FROM ede.MVT_BOVIN m
  JOIN ede.BOVIN b ON b.CpBovin = m.CpBovin AND b.NumBovin = m.NumBovin
  WHERE m.CpCheptel = p_CpCheptel AND m.NumCheptel = p_NumCheptel
    AND m.DtEntree <= p_DtEffectif AND (m.DtSortie IS NULL OR m.DtSortie > p_DtEffectif)
    AND m.TypeProduction = p_TypeProduction AND b.Sexe = p_Sexe AND m.EstVache = p_TypeAnimal
    AND TIMESTAMPDIFF(MONTH, b.DtNaissance, p_DtEffectif) >= p_AgeDebut
    AND TIMESTAMPDIFF(MONTH, b.DtNaissance, p_DtEffectif) < p_AgeFin
  ORDER BY m.CpBovin, m.NumBovin;
END //

CREATE OR REPLACE PROCEDURE ede.sp_get_MVT_BOVIN_DateChargement()
BEGIN
  SELECT MAX(m.DtChargement) AS DtChargement FROM ede.MVT_BOVIN m;
END //

-- Electronic ear tags attributed from p_DtDebut to p_DtFin, per herd, type and technology.
CREATE OR REPLACE PROCEDURE ede.sp_getcol_BILAN_BOUCLE_BOVIN_Elec(IN p_DtDebut DATE, IN p_DtFin DATE)
BEGIN
  SELECT b.CpCheptel, b.NumCheptel, b.TypeBoucle, b.TypeElectronique, COUNT(*) AS NombreBoucles
  FROM ede.BOUC_BOVIN b
  WHERE b.TypeElectronique <> '' AND b.DtAttribution BETWEEN p_DtDebut AND p_DtFin
  GROUP BY b.CpCheptel, b.NumCheptel, b.TypeBoucle, b.TypeElectronique
  ORDER BY b.CpCheptel, b.NumCheptel;
END //

CREATE OR REPLACE PROCEDURE ede.sp_get_CHEPTEL_ENT_OCTAGRI(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8))
BEGIN
  SELECT e.CodeOctagri, e.ExternalTableId FROM ede.CHEPTEL_ENT_OCTAGRI e
  WHERE e.CpCheptel = p_CpCheptel AND e.NumCheptel = p_NumCheptel;
END //

-- Headcounts by category.
CREATE OR REPLACE PROCEDURE stats.sp_get_EFF_PAR_CATEGORIE_Id(IN p_IdEffectif INT)
BEGIN
  SELECT * FROM stats.EFF_PAR_CATEGORIE e WHERE e.IDEffectif = p_IdEffectif;
END //

CREATE OR REPLACE PROCEDURE stats.sp_get_EFF_PAR_CATEGORIE_CheptelDateMode(IN p_NumCheptel CHAR(8), IN p_DtEffectif DATE, IN p_CdModeExtraction VARCHAR(10))
BEGIN
  SELECT * FROM stats.EFF_PAR_CATEGORIE e
  WHERE e.NumCheptel = p_NumCheptel AND e.DtEffectif = p_DtEffectif AND e.CdModeExtraction = p_CdModeExtraction;
END //

CREATE OR REPLACE PROCEDURE stats.sp_getcol_EFF_PAR_CATEGORIE(IN p_NumCheptel CHAR(8))
BEGIN
  SELECT * FROM stats.EFF_PAR_CATEGORIE e WHERE e.NumCheptel = p_NumCheptel ORDER BY e.DtEffectif DESC, e.CdModeExtraction;
END //

CREATE OR REPLACE PROCEDURE stats.Action_EFF_PAR_CATEGORIE(IN p_MODE CHAR(1), IN p_IDEffectif INT, IN p_NumCheptel CHAR(8), IN p_DtEffectif DATE,
  IN p_DtMajFichierSource DATE, IN p_DtExtraction DATETIME, IN p_CdModeExtraction VARCHAR(10))
BEGIN
  IF p_MODE = 'I' THEN
    INSERT INTO stats.EFF_PAR_CATEGORIE (NumCheptel, DtEffectif, DtMajFichierSource, DtExtraction, CdModeExtraction)
    VALUES (p_NumCheptel, p_DtEffectif, p_DtMajFichierSource, p_DtExtraction, p_CdModeExtraction);
    SELECT LAST_INSERT_ID();
  ELSEIF p_MODE = 'U' THEN
    UPDATE stats.EFF_PAR_CATEGORIE SET NumCheptel = p_NumCheptel, DtEffectif = p_DtEffectif, DtMajFichierSource = p_DtMajFichierSource,
      DtExtraction = p_DtExtraction, CdModeExtraction = p_CdModeExtraction
    WHERE IDEffectif = p_IDEffectif;
  ELSEIF p_MODE = 'D' THEN
    DELETE FROM stats.EFF_PAR_CATEGORIE WHERE IDEffectif = p_IDEffectif;
  END IF;
END //

CREATE OR REPLACE PROCEDURE stats.sp_get_EFF_PAR_CATEGORIE_DETAIL(IN p_IDEffectifDetail INT)
BEGIN
  SELECT * FROM stats.EFF_PAR_CATEGORIE_DETAIL d WHERE d.IDEffectifDetail = p_IDEffectifDetail;
END //

CREATE OR REPLACE PROCEDURE stats.sp_getcol_EFF_PAR_CATEGORIE_DETAIL(IN p_CdEffectif INT)
BEGIN
  SELECT * FROM stats.EFF_PAR_CATEGORIE_DETAIL d WHERE d.CdEffectif = p_CdEffectif ORDER BY d.IDEffectifDetail;
END //

CREATE OR REPLACE PROCEDURE stats.Action_EFF_PAR_CATEGORIE_DETAIL(IN p_MODE CHAR(1), IN p_IDEffectifDetail INT, IN p_CdEffectif INT,
  IN p_CpBovin CHAR(2), IN p_NumBovin VARCHAR(12), IN p_CauseEntree CHAR(1), IN p_CdCategorie INT)
BEGIN
  IF p_MODE = 'I' THEN
    INSERT INTO stats.EFF_PAR_CATEGORIE_DETAIL (CdEffectif, CpBovin, NumBovin, CauseEntree, CdCategorie)
    VALUES (p_CdEffectif, p_CpBovin, p_NumBovin, p_CauseEntree, p_CdCategorie);
    SELECT LAST_INSERT_ID();
  ELSEIF p_MODE = 'U' THEN
    UPDATE stats.EFF_PAR_CATEGORIE_DETAIL SET CdEffectif = p_CdEffectif, CpBovin = p_CpBovin, NumBovin = p_NumBovin,
      CauseEntree = p_CauseEntree, CdCategorie = p_CdCategorie
    WHERE IDEffectifDetail = p_IDEffectifDetail;
  ELSEIF p_MODE = 'D' THEN
    DELETE FROM stats.EFF_PAR_CATEGORIE_DETAIL WHERE IDEffectifDetail = p_IDEffectifDetail;
  END IF;
END //

-- UBE calculations; the department is the first two characters of the herd number.
CREATE OR REPLACE PROCEDURE stats.sp_get_CALCUL_UBE(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8), IN p_CdAnnee CHAR(2))
BEGIN
  SELECT * FROM stats.CALCUL_UBE u WHERE u.CpCheptel = p_CpCheptel AND u.NumCheptel = p_NumCheptel AND u.CdAnnee = p_CdAnnee;
END //

CREATE OR REPLACE PROCEDURE stats.sp_getcol_CALCUL_UBE_Cheptel(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8))
BEGIN
  SELECT * FROM stats.CALCUL_UBE u WHERE u.CpCheptel = p_CpCheptel AND u.NumCheptel = p_NumCheptel ORDER BY u.CdAnnee;
END //

-- p_Departement: a department number, or '%' for all.
CREATE OR REPLACE PROCEDURE stats.sp_getcol_CALCUL_UBE(IN p_CdAnnee CHAR(2), IN p_Departement VARCHAR(4))
BEGIN
  SELECT * FROM stats.CALCUL_UBE u
  WHERE u.CdAnnee = p_CdAnnee AND LEFT(u.NumCheptel, 2) LIKE IF(p_Departement = '%', '%', LPAD(p_Departement, 2, '0'))
  ORDER BY u.NumCheptel;
END //

CREATE OR REPLACE PROCEDURE stats.sp_Delete_CALCUL_UBE(IN p_CdAnnee CHAR(2), IN p_Departement CHAR(2))
BEGIN
  DELETE FROM stats.CALCUL_UBE WHERE CdAnnee = p_CdAnnee AND LEFT(NumCheptel, 2) = LPAD(p_Departement, 2, '0');
END //

-- Imported UBE calculations: mode I, U or D on the herd and year.
CREATE OR REPLACE PROCEDURE stats.Action_CALCUL_UBE(IN p_MODE CHAR(1), IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8), IN p_CdAnnee CHAR(2),
  IN p_CotisationBovine DECIMAL(12,2), IN p_CotisationOvine DECIMAL(12,2), IN p_CotisationCaprine DECIMAL(12,2), IN p_NbJoursVache INT, IN p_NbJoursMale INT, IN p_NbJoursGenisse INT, IN p_UbeVache DECIMAL(12,3), IN p_UbeAutresBovins DECIMAL(12,3), IN p_NbOvinsLait INT, IN p_NbOvinsViande INT, IN p_NbOvinsEngrais INT, IN p_UbeOvinsRepro DECIMAL(12,3), IN p_UbeOvinsEngrais DECIMAL(12,3), IN p_NbCaprinsLait INT, IN p_NbCaprinsViande INT, IN p_NbCaprinsEngrais INT, IN p_UbeCaprinsRepro DECIMAL(12,3), IN p_UbeCaprinsEngrais DECIMAL(12,3))
BEGIN
  IF p_MODE = 'I' THEN
    INSERT INTO stats.CALCUL_UBE (CpCheptel, NumCheptel, CdAnnee, CotisationBovine, CotisationOvine, CotisationCaprine, NbJoursVache, NbJoursMale, NbJoursGenisse, UbeVache, UbeAutresBovins, NbOvinsLait, NbOvinsViande, NbOvinsEngrais, UbeOvinsRepro, UbeOvinsEngrais, NbCaprinsLait, NbCaprinsViande, NbCaprinsEngrais, UbeCaprinsRepro, UbeCaprinsEngrais)
    VALUES (p_CpCheptel, p_NumCheptel, p_CdAnnee, p_CotisationBovine, p_CotisationOvine, p_CotisationCaprine, p_NbJoursVache, p_NbJoursMale, p_NbJoursGenisse, p_UbeVache, p_UbeAutresBovins, p_NbOvinsLait, p_NbOvinsViande, p_NbOvinsEngrais, p_UbeOvinsRepro, p_UbeOvinsEngrais, p_NbCaprinsLait, p_NbCaprinsViande, p_NbCaprinsEngrais, p_UbeCaprinsRepro, p_UbeCaprinsEngrais);
  ELSEIF p_MODE = 'U' THEN
    UPDATE stats.CALCUL_UBE SET CotisationBovine = p_CotisationBovine, CotisationOvine = p_CotisationOvine, CotisationCaprine = p_CotisationCaprine, NbJoursVache = p_NbJoursVache, NbJoursMale = p_NbJoursMale, NbJoursGenisse = p_NbJoursGenisse, UbeVache = p_UbeVache, UbeAutresBovins = p_UbeAutresBovins, NbOvinsLait = p_NbOvinsLait, NbOvinsViande = p_NbOvinsViande, NbOvinsEngrais = p_NbOvinsEngrais, UbeOvinsRepro = p_UbeOvinsRepro, UbeOvinsEngrais = p_UbeOvinsEngrais, NbCaprinsLait = p_NbCaprinsLait, NbCaprinsViande = p_NbCaprinsViande, NbCaprinsEngrais = p_NbCaprinsEngrais, UbeCaprinsRepro = p_UbeCaprinsRepro, UbeCaprinsEngrais = p_UbeCaprinsEngrais
    WHERE CpCheptel = p_CpCheptel AND NumCheptel = p_NumCheptel AND CdAnnee = p_CdAnnee;
  ELSEIF p_MODE = 'D' THEN
    DELETE FROM stats.CALCUL_UBE WHERE CpCheptel = p_CpCheptel AND NumCheptel = p_NumCheptel AND CdAnnee = p_CdAnnee;
  END IF;
END //

-- Octagri anomalies of the herds.
CREATE OR REPLACE PROCEDURE stats.sp_get_V_ANO_CHEP_OCTAGRI(IN p_Cheptel CHAR(8), IN p_CodeEntOctagri CHAR(10), IN p_Synchro TINYINT UNSIGNED)
BEGIN
  SELECT * FROM stats.V_ANO_CHEP_OCTAGRI v
  WHERE v.Cheptel = p_Cheptel AND v.CodeEntOctagri = p_CodeEntOctagri AND v.Synchro = p_Synchro;
END //

CREATE OR REPLACE PROCEDURE stats.Action_ANO_CHEP_OCTAGRI(IN p_MODE CHAR(1), IN p_Cheptel CHAR(8), IN p_CodeEntOctagri CHAR(10), IN p_IdEntOctagri CHAR(16),
  IN p_Synchro TINYINT UNSIGNED, IN p_CodeAnomalie INT, IN p_LibelleAnomalie VARCHAR(250), IN p_DtAnomalie DATETIME, IN p_Statut CHAR(1))
BEGIN
  IF p_MODE = 'I' THEN
    INSERT INTO stats.ANO_CHEP_OCTAGRI (Cheptel, CodeEntOctagri, IdEntOctagri, Synchro, CodeAnomalie, LibelleAnomalie, DtAnomalie, Statut)
    VALUES (p_Cheptel, p_CodeEntOctagri, p_IdEntOctagri, p_Synchro, p_CodeAnomalie, p_LibelleAnomalie, p_DtAnomalie, p_Statut);
  ELSEIF p_MODE = 'U' THEN
    UPDATE stats.ANO_CHEP_OCTAGRI SET IdEntOctagri = p_IdEntOctagri, CodeAnomalie = p_CodeAnomalie, LibelleAnomalie = p_LibelleAnomalie,
      DtAnomalie = p_DtAnomalie, Statut = p_Statut
    WHERE Cheptel = p_Cheptel AND CodeEntOctagri = p_CodeEntOctagri AND Synchro = p_Synchro;
  ELSEIF p_MODE = 'D' THEN
    DELETE FROM stats.ANO_CHEP_OCTAGRI WHERE Cheptel = p_Cheptel AND CodeEntOctagri = p_CodeEntOctagri AND Synchro = p_Synchro;
  END IF;
END //

DELIMITER ;

-- Statuses of the Octagri anomalies (dictionary STANCH).
INSERT IGNORE INTO ref.EDE_DIVERS (CdRef, ValRef, LibRef) VALUES
  ('STANCH', '-', 'Aucun'), ('STANCH', 'T', 'Traité'), ('STANCH', 'C', 'A contacter'), ('STANCH', 'D', 'Dossier envoyé'),
  ('STANCH', 'E', 'A expertiser'), ('STANCH', 'I', 'Voir en interne'), ('STANCH', 'X', 'Ignoré');
