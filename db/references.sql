-- Schema ref (and dbo checks): herd-count categories, herd lots, rendering establishments with their
-- municipalities and documents. Procedure parameters are named p_<name of the code's @parameter>.
-- Open end dates are NULL.

-- Herd-count categories
DROP TABLE IF EXISTS ref.EFF_CATEGORIE;
CREATE TABLE ref.EFF_CATEGORIE (
  IDCategorie INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  NomCourt VARCHAR(50) NOT NULL,
  NomLong VARCHAR(200) NULL,
  LimiteAgeDebut INT NOT NULL,
  LimiteAgeFin INT NOT NULL,
  Sexe CHAR(1) NOT NULL,
  Race INT NOT NULL,
  EstVache INT NOT NULL,
  CdModeExtraction VARCHAR(10) NOT NULL
);

-- Herd lots: headcount of each category in a lot
DROP TABLE IF EXISTS ref.EFF_LOT;
CREATE TABLE ref.EFF_LOT (
  IdLot INT NOT NULL,
  IDCategorie INT NOT NULL,
  Effectif INT NOT NULL,
  PRIMARY KEY (IdLot, IDCategorie)
);

-- Rendering establishments, their municipalities and their documents
DROP TABLE IF EXISTS ref.EQUA_ETABLISSEMENT;
CREATE TABLE ref.EQUA_ETABLISSEMENT (
  IdEtabEquarissage VARCHAR(10) NOT NULL PRIMARY KEY,
  CpCheptel CHAR(2) NULL,
  Cheptel CHAR(8) NULL,
  DtDebutActivite DATETIME NOT NULL,
  DtFinActivite DATETIME NULL,
  NumServeurVocal VARCHAR(20) NULL,
  NumAssistance VARCHAR(20) NULL,
  SiteWeb VARCHAR(100) NULL,
  NomResponsable VARCHAR(100) NULL,
  TelResponsable VARCHAR(20) NULL,
  MailResponsable VARCHAR(50) NULL,
  Notes VARCHAR(1000) NULL,
  NomEtablissement VARCHAR(30) NOT NULL
);

DROP TABLE IF EXISTS ref.EQUA_COMMUNE;
CREATE TABLE ref.EQUA_COMMUNE (
  IdCommune INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  CodeInsee CHAR(5) NOT NULL,
  CdEtabEquarissage VARCHAR(10) NOT NULL,
  DtDebut DATETIME NOT NULL,
  DtFin DATETIME NULL,
  KEY (CodeInsee),
  KEY (CdEtabEquarissage)
);

DROP TABLE IF EXISTS ref.EQUA_DOCUMENT;
CREATE TABLE ref.EQUA_DOCUMENT (
  IdDocument INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  CdEtabEquarissage VARCHAR(10) NOT NULL,
  NomDocument VARCHAR(255) NOT NULL,
  CheminDocument VARCHAR(1000) NOT NULL,
  DtDebValidite DATETIME NOT NULL,
  DtFinValidite DATETIME NULL,
  Notes VARCHAR(1000) NULL,
  KEY (CdEtabEquarissage)
);

DELIMITER //

-- Categories
CREATE OR REPLACE PROCEDURE ref.sp_get_EFF_CATEGORIE_id(IN p_IDCategorie INT)
BEGIN
  SELECT * FROM ref.EFF_CATEGORIE c WHERE c.IDCategorie = p_IDCategorie;
END //

CREATE OR REPLACE PROCEDURE ref.sp_getcol_EFF_CATEGORIE()
BEGIN
  SELECT * FROM ref.EFF_CATEGORIE c ORDER BY c.IDCategorie;
END //

CREATE OR REPLACE PROCEDURE ref.Action_EFF_CATEGORIE(IN p_MODE CHAR(1), IN p_IDCategorie INT,
  IN p_NomCourt VARCHAR(50), IN p_NomLong VARCHAR(200), IN p_LimiteAgeDebut INT, IN p_LimiteAgeFin INT,
  IN p_Sexe CHAR(1), IN p_Race INT, IN p_EstVache INT, IN p_CdModeExtraction VARCHAR(10))
BEGIN
  IF p_MODE = 'I' THEN
    INSERT INTO ref.EFF_CATEGORIE (NomCourt, NomLong, LimiteAgeDebut, LimiteAgeFin, Sexe, Race, EstVache, CdModeExtraction)
    VALUES (p_NomCourt, p_NomLong, p_LimiteAgeDebut, p_LimiteAgeFin, p_Sexe, p_Race, p_EstVache, p_CdModeExtraction);
    SELECT LAST_INSERT_ID();
  ELSEIF p_MODE = 'U' THEN
    UPDATE ref.EFF_CATEGORIE c SET c.NomCourt = p_NomCourt, c.NomLong = p_NomLong, c.LimiteAgeDebut = p_LimiteAgeDebut,
      c.LimiteAgeFin = p_LimiteAgeFin, c.Sexe = p_Sexe, c.Race = p_Race, c.EstVache = p_EstVache,
      c.CdModeExtraction = p_CdModeExtraction
    WHERE c.IDCategorie = p_IDCategorie;
  ELSEIF p_MODE = 'D' THEN
    DELETE FROM ref.EFF_CATEGORIE WHERE IDCategorie = p_IDCategorie;
  END IF;
END //

-- Herd lots
CREATE OR REPLACE PROCEDURE ref.sp_getcol_EFF_LOT()
BEGIN
  SELECT * FROM ref.EFF_LOT l ORDER BY l.IdLot, l.IDCategorie;
END //

-- Establishments
CREATE OR REPLACE PROCEDURE ref.sp_get_EQUA_ETABLISSEMENT_Id(IN p_IdEtabEquarissage VARCHAR(10))
BEGIN
  SELECT * FROM ref.EQUA_ETABLISSEMENT e WHERE e.IdEtabEquarissage = p_IdEtabEquarissage;
END //

CREATE OR REPLACE PROCEDURE ref.sp_getcol_EQUA_ETABLISSEMENT_All()
BEGIN
  SELECT * FROM ref.EQUA_ETABLISSEMENT e ORDER BY e.IdEtabEquarissage;
END //

CREATE OR REPLACE PROCEDURE ref.Action_EQUA_ETABLISSEMENT(IN p_MODE CHAR(1), IN p_IdEtabEquarissage VARCHAR(10),
  IN p_CpCheptel CHAR(2), IN p_Cheptel CHAR(8), IN p_DtDebutActivite DATETIME, IN p_DtFinActivite DATETIME,
  IN p_NumServeurVocal VARCHAR(20), IN p_NumAssistance VARCHAR(20), IN p_SiteWeb VARCHAR(100),
  IN p_NomResponsable VARCHAR(100), IN p_TelResponsable VARCHAR(20), IN p_MailResponsable VARCHAR(50),
  IN p_Notes VARCHAR(1000), IN p_NomEtablissement VARCHAR(30))
BEGIN
  IF p_MODE = 'I' THEN
    INSERT INTO ref.EQUA_ETABLISSEMENT VALUES (p_IdEtabEquarissage, p_CpCheptel, p_Cheptel, p_DtDebutActivite,
      p_DtFinActivite, p_NumServeurVocal, p_NumAssistance, p_SiteWeb, p_NomResponsable, p_TelResponsable,
      p_MailResponsable, p_Notes, p_NomEtablissement);
  ELSEIF p_MODE = 'U' THEN
    UPDATE ref.EQUA_ETABLISSEMENT e SET e.CpCheptel = p_CpCheptel, e.Cheptel = p_Cheptel,
      e.DtDebutActivite = p_DtDebutActivite, e.DtFinActivite = p_DtFinActivite, e.NumServeurVocal = p_NumServeurVocal,
      e.NumAssistance = p_NumAssistance, e.SiteWeb = p_SiteWeb, e.NomResponsable = p_NomResponsable,
      e.TelResponsable = p_TelResponsable, e.MailResponsable = p_MailResponsable, e.Notes = p_Notes,
      e.NomEtablissement = p_NomEtablissement
    WHERE e.IdEtabEquarissage = p_IdEtabEquarissage;
  ELSEIF p_MODE = 'D' THEN
    DELETE FROM ref.EQUA_ETABLISSEMENT WHERE IdEtabEquarissage = p_IdEtabEquarissage;
  END IF;
END //

-- Used: it has documents or municipalities
CREATE OR REPLACE PROCEDURE ref.sp_getUsed_EQUA_ETABLISSEMENT(IN p_CdEtabEquarissage VARCHAR(10))
BEGIN
  SELECT (SELECT COUNT(*) FROM ref.EQUA_DOCUMENT d WHERE d.CdEtabEquarissage = p_CdEtabEquarissage)
       + (SELECT COUNT(*) FROM ref.EQUA_COMMUNE c WHERE c.CdEtabEquarissage = p_CdEtabEquarissage);
END //

-- Municipalities and documents of the establishment lying outside the given activity period
CREATE OR REPLACE PROCEDURE dbo.sp_getIncoherent_EQUA_ETABLISSEMENT(IN p_IdEtabEquarissage VARCHAR(10),
  IN p_DtDebutActivite DATETIME, IN p_DtFin DATETIME)
BEGIN
  SELECT (SELECT COUNT(*) FROM ref.EQUA_COMMUNE c WHERE c.CdEtabEquarissage = p_IdEtabEquarissage
            AND (c.DtDebut < p_DtDebutActivite OR (p_DtFin IS NOT NULL AND (c.DtFin IS NULL OR c.DtFin > p_DtFin))))
       + (SELECT COUNT(*) FROM ref.EQUA_DOCUMENT d WHERE d.CdEtabEquarissage = p_IdEtabEquarissage
            AND (d.DtDebValidite < p_DtDebutActivite OR (p_DtFin IS NOT NULL AND (d.DtFinValidite IS NULL OR d.DtFinValidite > p_DtFin))));
END //

-- Municipalities
CREATE OR REPLACE PROCEDURE ref.sp_get_EQUA_COMMUNE_Id(IN p_IdCommune INT)
BEGIN
  SELECT * FROM ref.EQUA_COMMUNE c WHERE c.IdCommune = p_IdCommune;
END //

CREATE OR REPLACE PROCEDURE ref.sp_get_EQUA_COMMUNE_CommuneDt(IN p_CodeInsee CHAR(5), IN p_DtRech DATETIME)
BEGIN
  SELECT * FROM ref.EQUA_COMMUNE c WHERE c.CodeInsee = p_CodeInsee
    AND c.DtDebut <= p_DtRech AND (c.DtFin IS NULL OR c.DtFin >= p_DtRech);
END //

CREATE OR REPLACE PROCEDURE ref.sp_getcol_EQUA_COMMUNE_All()
BEGIN
  SELECT * FROM ref.EQUA_COMMUNE c ORDER BY c.CodeInsee, c.DtDebut;
END //

CREATE OR REPLACE PROCEDURE ref.sp_getcol_EQUA_COMMUNE_CommuneAll(IN p_CodeInsee CHAR(5))
BEGIN
  SELECT * FROM ref.EQUA_COMMUNE c WHERE c.CodeInsee = p_CodeInsee ORDER BY c.DtDebut;
END //

CREATE OR REPLACE PROCEDURE ref.sp_getcol_EQUA_COMMUNE_EtabAll(IN p_CdEtabEquarissage VARCHAR(10))
BEGIN
  SELECT * FROM ref.EQUA_COMMUNE c WHERE c.CdEtabEquarissage = p_CdEtabEquarissage ORDER BY c.CodeInsee, c.DtDebut;
END //

CREATE OR REPLACE PROCEDURE ref.sp_getcol_EQUA_COMMUNE_EtabDt(IN p_CdEtabEquarissage VARCHAR(10), IN p_DtRech DATETIME)
BEGIN
  SELECT * FROM ref.EQUA_COMMUNE c WHERE c.CdEtabEquarissage = p_CdEtabEquarissage
    AND c.DtDebut <= p_DtRech AND (c.DtFin IS NULL OR c.DtFin >= p_DtRech)
  ORDER BY c.CodeInsee;
END //

CREATE OR REPLACE PROCEDURE ref.Action_EQUA_COMMUNE(IN p_MODE CHAR(1), IN p_IdCommune INT, IN p_CodeInsee CHAR(5),
  IN p_CdEtabEquarissage VARCHAR(10), IN p_DtDebut DATETIME, IN p_DtFin DATETIME)
BEGIN
  IF p_MODE = 'I' THEN
    INSERT INTO ref.EQUA_COMMUNE (CodeInsee, CdEtabEquarissage, DtDebut, DtFin)
    VALUES (p_CodeInsee, p_CdEtabEquarissage, p_DtDebut, p_DtFin);
    SELECT LAST_INSERT_ID();
  ELSEIF p_MODE = 'U' THEN
    UPDATE ref.EQUA_COMMUNE c SET c.CodeInsee = p_CodeInsee, c.CdEtabEquarissage = p_CdEtabEquarissage,
      c.DtDebut = p_DtDebut, c.DtFin = p_DtFin
    WHERE c.IdCommune = p_IdCommune;
  ELSEIF p_MODE = 'D' THEN
    DELETE FROM ref.EQUA_COMMUNE WHERE IdCommune = p_IdCommune;
  END IF;
END //

-- Other periods of the municipality overlapping the given one
CREATE OR REPLACE PROCEDURE dbo.sp_getchevauchement_EQUA_COMMUNE(IN p_IdCommune INT, IN p_DtDebut DATETIME,
  IN p_DtFin DATETIME, IN p_CodeInsee CHAR(5))
BEGIN
  SELECT COUNT(*) FROM ref.EQUA_COMMUNE c
  WHERE c.CodeInsee = p_CodeInsee AND c.IdCommune <> IFNULL(p_IdCommune, 0)
    AND (p_DtFin IS NULL OR c.DtDebut <= p_DtFin) AND (c.DtFin IS NULL OR c.DtFin >= p_DtDebut);
END //

-- The establishment is not active over the whole given period
CREATE OR REPLACE PROCEDURE dbo.sp_getIncoherent_EQUA_COMMUNE(IN p_CdEtabEquarissage VARCHAR(10),
  IN p_DtDebut DATETIME, IN p_DtFin DATETIME)
BEGIN
  SELECT COUNT(*) FROM ref.EQUA_ETABLISSEMENT e
  WHERE e.IdEtabEquarissage = p_CdEtabEquarissage
    AND (p_DtDebut < e.DtDebutActivite OR (e.DtFinActivite IS NOT NULL AND (p_DtFin IS NULL OR p_DtFin > e.DtFinActivite)));
END //

-- Documents
CREATE OR REPLACE PROCEDURE ref.sp_get_EQUA_DOCUMENT_Id(IN p_IdDocument INT)
BEGIN
  SELECT * FROM ref.EQUA_DOCUMENT d WHERE d.IdDocument = p_IdDocument;
END //

CREATE OR REPLACE PROCEDURE ref.sp_getcol_EQUA_DOCUMENT_All()
BEGIN
  SELECT * FROM ref.EQUA_DOCUMENT d ORDER BY d.CdEtabEquarissage, d.DtDebValidite;
END //

CREATE OR REPLACE PROCEDURE ref.sp_getcol_EQUA_DOCUMENT_Etab(IN p_CdEtabEquarissage VARCHAR(10))
BEGIN
  SELECT * FROM ref.EQUA_DOCUMENT d WHERE d.CdEtabEquarissage = p_CdEtabEquarissage ORDER BY d.DtDebValidite;
END //

CREATE OR REPLACE PROCEDURE ref.sp_getcol_EQUA_DOCUMENT_EtabDtActif(IN p_CdEtabEquarissage VARCHAR(10), IN p_DtActif DATETIME)
BEGIN
  SELECT * FROM ref.EQUA_DOCUMENT d WHERE d.CdEtabEquarissage = p_CdEtabEquarissage
    AND d.DtDebValidite <= p_DtActif AND (d.DtFinValidite IS NULL OR d.DtFinValidite >= p_DtActif)
  ORDER BY d.DtDebValidite;
END //

CREATE OR REPLACE PROCEDURE ref.Action_EQUA_DOCUMENT(IN p_MODE CHAR(1), IN p_IdDocument INT,
  IN p_CdEtabEquarissage VARCHAR(10), IN p_NomDocument VARCHAR(255), IN p_CheminDocument VARCHAR(1000),
  IN p_DtDebutValidite DATETIME, IN p_DtFinValidite DATETIME, IN p_Notes VARCHAR(1000))
BEGIN
  IF p_MODE = 'I' THEN
    INSERT INTO ref.EQUA_DOCUMENT (CdEtabEquarissage, NomDocument, CheminDocument, DtDebValidite, DtFinValidite, Notes)
    VALUES (p_CdEtabEquarissage, p_NomDocument, p_CheminDocument, p_DtDebutValidite, p_DtFinValidite, p_Notes);
    SELECT LAST_INSERT_ID();
  ELSEIF p_MODE = 'U' THEN
    UPDATE ref.EQUA_DOCUMENT d SET d.CdEtabEquarissage = p_CdEtabEquarissage, d.NomDocument = p_NomDocument,
      d.CheminDocument = p_CheminDocument, d.DtDebValidite = p_DtDebutValidite, d.DtFinValidite = p_DtFinValidite,
      d.Notes = p_Notes
    WHERE d.IdDocument = p_IdDocument;
  ELSEIF p_MODE = 'D' THEN
    DELETE FROM ref.EQUA_DOCUMENT WHERE IdDocument = p_IdDocument;
  END IF;
END //

-- The establishment is not active over the whole validity period of the document
CREATE OR REPLACE PROCEDURE dbo.sp_getIncoherent_EQUA_DOCUMENT(IN p_CdEtabEquarissage VARCHAR(10),
  IN p_DtDebutValidite DATETIME, IN p_DtFinValidite DATETIME)
BEGIN
  SELECT COUNT(*) FROM ref.EQUA_ETABLISSEMENT e
  WHERE e.IdEtabEquarissage = p_CdEtabEquarissage
    AND (p_DtDebutValidite < e.DtDebutActivite
         OR (e.DtFinActivite IS NOT NULL AND (p_DtFinValidite IS NULL OR p_DtFinValidite > e.DtFinActivite)));
END //

DELIMITER ;
