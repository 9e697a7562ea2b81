-- Edition history, its follow-ups and the edition templates: the tables, view and
-- procedures that Lordaren.Elevage.Editions reads and writes.
--   ede.EDI_HISTO (IdEditHisto AUTO_INCREMENT, NumeroTiers, TypeTiers, CdEdition = template,
--       TypeEdition = ModeEdition, ExtLinkID + ExtLinkType = linked object, CdAnnee CHAR(2), CdOrganisme).
--   ede.EDI_HISTO_SUIVI (CdEditHisto, Rang 0 = edition, 1... = reminders, DtHeEdition, SuiviReponse
--       = a reply is awaited, CdReponse, DtReponse NULL = no reply yet).
--   ede.EDI_MODELE: the templates (years AnneeDebut..AnneeFin, NULL = still offered; offered in the
--       modes Masse, Ponctuelle, Relance, Reponse; TypePublipostage = the mailing class it loads).
-- Procedure parameters are named p_<name of the code's @parameter> (the data worker adds the prefix).

DROP VIEW IF EXISTS ede.V_EDI_HISTO;
DROP TABLE IF EXISTS ede.EDI_HISTO_SUIVI;
DROP TABLE IF EXISTS ede.EDI_HISTO;
CREATE TABLE ede.EDI_HISTO (
  IdEditHisto INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  NumeroTiers VARCHAR(20) NULL,
  TypeTiers INT NOT NULL DEFAULT 0,
  CdEdition INT NOT NULL,
  TypeEdition INT NOT NULL,
  ExtLinkID INT NOT NULL DEFAULT 0,
  ExtLinkType INT NOT NULL DEFAULT 0,
  CdAnnee CHAR(2) NULL,
  CdOrganisme CHAR(5) NULL
);

CREATE TABLE ede.EDI_HISTO_SUIVI (
  CdEditHisto INT NOT NULL,
  Rang TINYINT UNSIGNED NOT NULL,
  DtHeEdition DATETIME NULL,
  SuiviReponse TINYINT(1) NOT NULL DEFAULT 0,
  CdReponse CHAR(2) NULL,
  DtReponse DATETIME NULL,
  PRIMARY KEY (CdEditHisto, Rang)
);

-- One row per history; the procedures that give one row per follow-up join EDI_HISTO_SUIVI themselves.
CREATE VIEW ede.V_EDI_HISTO AS
  SELECT h.* FROM ede.EDI_HISTO h;

DROP TABLE IF EXISTS ede.EDI_MODELE;
CREATE TABLE ede.EDI_MODELE (
  IdEdition INT NOT NULL PRIMARY KEY,
  Titre VARCHAR(100) NOT NULL,
  ShowInList TINYINT(1) NOT NULL DEFAULT 1,
  TypeDocument INT NOT NULL,
  CdOrganisme CHAR(5) NOT NULL,
  AnneeDebut INT NOT NULL,
  AnneeFin INT NULL,
  Masse TINYINT(1) NOT NULL DEFAULT 0,
  Ponctuelle TINYINT(1) NOT NULL DEFAULT 0,
  Relance TINYINT(1) NOT NULL DEFAULT 0,
  Reponse TINYINT(1) NOT NULL DEFAULT 0,
  TypePublipostage VARCHAR(200) NOT NULL
);

INSERT IGNORE INTO dbo.ORGANISME (CdOrganisme, LibOrganisme, EstGds) VALUES ('GDS68', 'GDS du Haut-Rhin', 1);
INSERT INTO ede.EDI_MODELE VALUES
  (1, 'Vérification du stock de boucles N98', 1, 1, 'GDS68', 2003, NULL, 1, 1, 1, 1,
   'Lordaren.Elevage.Editions.Publipostages.PublipostageCheptel, Lordaren'),
  (2, 'Détail des boucles électroniques bovines', 0, 2, 'GDS68', 2010, NULL, 0, 1, 0, 0,
   'Lordaren.Elevage.Editions.Publipostages.PublipostageBilanBoucBovinElec, Lordaren');

DELIMITER //

CREATE OR REPLACE PROCEDURE ede.Action_EDI_HISTO(IN p_MODE CHAR(1), IN p_IdEditHisto INT, IN p_NumeroTiers VARCHAR(20),
  IN p_TypeTiers INT, IN p_CdEdition INT, IN p_TypeEdition INT, IN p_ExtLinkID INT, IN p_ExtLinkType INT,
  IN p_CdAnnee CHAR(2), IN p_CdOrganisme CHAR(5))
BEGIN
  IF p_MODE = 'I' THEN
    INSERT INTO ede.EDI_HISTO (NumeroTiers, TypeTiers, CdEdition, TypeEdition, ExtLinkID, ExtLinkType, CdAnnee, CdOrganisme)
      VALUES (p_NumeroTiers, p_TypeTiers, p_CdEdition, p_TypeEdition, p_ExtLinkID, p_ExtLinkType, p_CdAnnee, p_CdOrganisme);
    SELECT LAST_INSERT_ID();
  ELSEIF p_MODE = 'U' THEN
    UPDATE ede.EDI_HISTO SET NumeroTiers = p_NumeroTiers, TypeTiers = p_TypeTiers, CdEdition = p_CdEdition,
      TypeEdition = p_TypeEdition, ExtLinkID = p_ExtLinkID, ExtLinkType = p_ExtLinkType, CdAnnee = p_CdAnnee,
      CdOrganisme = p_CdOrganisme
      WHERE IdEditHisto = p_IdEditHisto;
  ELSE
    DELETE FROM ede.EDI_HISTO_SUIVI WHERE CdEditHisto = p_IdEditHisto;
    DELETE FROM ede.EDI_HISTO WHERE IdEditHisto = p_IdEditHisto;
  END IF;
END //

CREATE OR REPLACE PROCEDURE ede.sp_get_EDI_HISTO_Id(IN p_IdEditHisto INT)
BEGIN
  SELECT * FROM ede.EDI_HISTO WHERE IdEditHisto = p_IdEditHisto;
END //

CREATE OR REPLACE PROCEDURE ede.sp_get_EDI_HISTO_ExtLink(IN p_ExtLinkID INT, IN p_ExtLinkType INT)
BEGIN
  SELECT * FROM ede.EDI_HISTO WHERE ExtLinkID = p_ExtLinkID AND ExtLinkType = p_ExtLinkType ORDER BY IdEditHisto DESC LIMIT 1;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_EDI_HISTO_ExtLink(IN p_ExtLinkID INT, IN p_ExtLinkType INT)
BEGIN
  SELECT * FROM ede.EDI_HISTO WHERE ExtLinkID = p_ExtLinkID AND ExtLinkType = p_ExtLinkType ORDER BY IdEditHisto;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_EDI_HISTO_Tiers(IN p_TypeTiers INT, IN p_NumeroTiers VARCHAR(20))
BEGIN
  SELECT * FROM ede.EDI_HISTO WHERE TypeTiers = p_TypeTiers AND NumeroTiers = p_NumeroTiers ORDER BY IdEditHisto;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_EDI_HISTO_TiersOrganisme(IN p_TypeTiers INT, IN p_NumeroTiers VARCHAR(20), IN p_CdOrganisme CHAR(5))
BEGIN
  SELECT * FROM ede.EDI_HISTO
  WHERE TypeTiers = p_TypeTiers AND NumeroTiers = p_NumeroTiers AND CdOrganisme = p_CdOrganisme ORDER BY IdEditHisto;
END //

CREATE OR REPLACE PROCEDURE ede.Action_EDI_HISTO_SUIVI(IN p_MODE CHAR(1), IN p_CdEditHisto INT, IN p_Rang TINYINT UNSIGNED,
  IN p_DtHeEdition DATETIME, IN p_SuiviReponse TINYINT(1), IN p_DtReponse DATETIME, IN p_CdReponse CHAR(2))
BEGIN
  IF p_MODE = 'I' THEN
    INSERT INTO ede.EDI_HISTO_SUIVI (CdEditHisto, Rang, DtHeEdition, SuiviReponse, CdReponse, DtReponse)
      VALUES (p_CdEditHisto, p_Rang, p_DtHeEdition, p_SuiviReponse, p_CdReponse, p_DtReponse);
  ELSEIF p_MODE = 'U' THEN
    UPDATE ede.EDI_HISTO_SUIVI SET DtHeEdition = p_DtHeEdition, SuiviReponse = p_SuiviReponse, CdReponse = p_CdReponse,
      DtReponse = p_DtReponse
      WHERE CdEditHisto = p_CdEditHisto AND Rang = p_Rang;
  ELSE
    DELETE FROM ede.EDI_HISTO_SUIVI WHERE CdEditHisto = p_CdEditHisto AND Rang = p_Rang;
  END IF;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getmax_EDI_HISTO_SUIVI(IN p_CdEditHisto INT)
BEGIN
  SELECT Rang FROM ede.EDI_HISTO_SUIVI WHERE CdEditHisto = p_CdEditHisto ORDER BY Rang DESC LIMIT 1;
END //

CREATE OR REPLACE PROCEDURE ede.sp_get_EDI_HISTO_SUIVI(IN p_CdEditHisto INT, IN p_Rang TINYINT UNSIGNED)
BEGIN
  SELECT * FROM ede.EDI_HISTO_SUIVI WHERE CdEditHisto = p_CdEditHisto AND Rang = p_Rang;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_EDI_HISTO_SUIVI(IN p_CdEditHisto INT)
BEGIN
  SELECT * FROM ede.EDI_HISTO_SUIVI WHERE CdEditHisto = p_CdEditHisto ORDER BY Rang;
END //

CREATE OR REPLACE PROCEDURE ede.sp_get_V_EDI_HISTO(IN p_IdEditHisto INT, IN p_Rang TINYINT UNSIGNED)
BEGIN
  SELECT h.*, s.Rang, s.DtHeEdition, s.SuiviReponse, s.CdReponse, s.DtReponse
  FROM ede.V_EDI_HISTO h JOIN ede.EDI_HISTO_SUIVI s ON s.CdEditHisto = h.IdEditHisto
  WHERE h.IdEditHisto = p_IdEditHisto AND s.Rang = p_Rang;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_V_EDI_HISTO_ExtLink(IN p_ExtLinkID INT, IN p_ExtLinkType INT)
BEGIN
  SELECT h.*, s.Rang, s.DtHeEdition, s.SuiviReponse, s.CdReponse, s.DtReponse
  FROM ede.V_EDI_HISTO h JOIN ede.EDI_HISTO_SUIVI s ON s.CdEditHisto = h.IdEditHisto
  WHERE h.ExtLinkID = p_ExtLinkID AND h.ExtLinkType = p_ExtLinkType ORDER BY h.IdEditHisto, s.Rang;
END //

-- Follow-ups of the year that await a reply and were edited up to DtLimite (idEdit 0 = any template).
CREATE OR REPLACE PROCEDURE ede.sp_cherche_edit_non_reponse(IN p_DtLimite DATETIME, IN p_idEdit INT, IN p_CdAnnee CHAR(2))
BEGIN
  SELECT h.IdEditHisto, s.Rang FROM ede.V_EDI_HISTO h JOIN ede.EDI_HISTO_SUIVI s ON s.CdEditHisto = h.IdEditHisto
  WHERE s.SuiviReponse = 1 AND s.DtReponse IS NULL AND s.DtHeEdition <= p_DtLimite
    AND (p_idEdit = 0 OR h.CdEdition = p_idEdit) AND h.CdAnnee = p_CdAnnee
  ORDER BY s.DtHeEdition, h.IdEditHisto;
END //

CREATE OR REPLACE PROCEDURE ede.sp_get_EDI_MODELE(IN p_IdEdition INT)
BEGIN
  SELECT * FROM ede.EDI_MODELE WHERE IdEdition = p_IdEdition;
END //

-- Templates of the organisme that cover the year and are offered in one of the modes asked.
CREATE OR REPLACE PROCEDURE ede.sp_getcol_EDI_MODELE(IN p_Annee INT, IN p_CdOrganisme CHAR(5), IN p_Masse TINYINT(1),
  IN p_Ponctuelle TINYINT(1), IN p_Relance TINYINT(1), IN p_Reponse TINYINT(1))
BEGIN
  SELECT * FROM ede.EDI_MODELE m
  WHERE m.CdOrganisme = p_CdOrganisme AND p_Annee >= m.AnneeDebut AND (m.AnneeFin IS NULL OR p_Annee <= m.AnneeFin)
    AND ((p_Masse AND m.Masse) OR (p_Ponctuelle AND m.Ponctuelle) OR (p_Relance AND m.Relance) OR (p_Reponse AND m.Reponse))
  ORDER BY m.Titre;
END //

-- Herds of a mass edition: department (0 = all, 6768 = Alsace), bovine categories asked, at most
-- p_MaxElements (0 = no limit).
CREATE OR REPLACE PROCEDURE ede.sp_cherche_edit_masse(IN p_Departement INT, IN p_MaxElements INT, IN p_Hcp TINYINT(1),
  IN p_Cpl TINYINT(1), IN p_Cpv TINYINT(1), IN p_Cplv TINYINT(1))
BEGIN
  DECLARE v_Max BIGINT DEFAULT IF(p_MaxElements > 0, p_MaxElements, 4294967295);
  SELECT c.CpCheptel, c.NumCheptel FROM ede.CHEPTEL c
  WHERE (p_Departement = 0 OR LEFT(c.NumCheptel, 2) = LPAD(p_Departement, 2, '0')
         OR (p_Departement = 6768 AND LEFT(c.NumCheptel, 2) IN ('67', '68')))
    AND ((p_Hcp AND c.CategorieCheptelBovin = 'HCP') OR (p_Cpl AND c.CategorieCheptelBovin = 'CPL')
         OR (p_Cpv AND c.CategorieCheptelBovin = 'CPV') OR (p_Cplv AND c.CategorieCheptelBovin = 'CPLV'))
  ORDER BY c.NumCheptel
  LIMIT v_Max;
END //

DELIMITER ;
