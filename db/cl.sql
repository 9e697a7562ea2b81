-- Contrôle laitier (ControlePerfLait): monthly activity totals, zones, sector-zone links,
-- activity rates and reference daily working time. Re-runnable.

-- Monthly activity totals of the controllers (one row per controller, month and activity type).
DROP TABLE IF EXISTS stats.CL_BILAN_ACTIVITE;
CREATE TABLE stats.CL_BILAN_ACTIVITE (
  Controleur VARCHAR(5) NOT NULL,
  TypeActivite VARCHAR(10) NOT NULL,
  Annee SMALLINT NOT NULL,
  Mois TINYINT NOT NULL,
  TotalMinutes INT NOT NULL,
  NbActivites SMALLINT NOT NULL,
  DMAJ DATETIME NOT NULL,
  PRIMARY KEY (Controleur, Annee, Mois, TypeActivite)
);

-- @AnneeMois is "yyyyMM" (Mois.ToString).
CREATE OR REPLACE PROCEDURE stats.sp_get_CL_BILAN_ACTIVITE(IN p_Controleur VARCHAR(5), IN p_AnneeMois VARCHAR(6), IN p_TypeActivite VARCHAR(10))
  SELECT b.* FROM stats.CL_BILAN_ACTIVITE b
  WHERE b.Controleur = p_Controleur AND b.Annee * 100 + b.Mois = p_AnneeMois AND b.TypeActivite = p_TypeActivite;

CREATE OR REPLACE PROCEDURE stats.sp_getcol_CL_BILAN_ACTIVITE_Annee(IN p_Annee INT)
  SELECT b.* FROM stats.CL_BILAN_ACTIVITE b WHERE b.Annee = p_Annee
  ORDER BY b.Controleur, b.Mois, b.TypeActivite;

CREATE OR REPLACE PROCEDURE stats.sp_getcol_CL_BILAN_ACTIVITE_AnneeMois(IN p_AnneeMois VARCHAR(6))
  SELECT b.* FROM stats.CL_BILAN_ACTIVITE b WHERE b.Annee * 100 + b.Mois = p_AnneeMois
  ORDER BY b.Controleur, b.TypeActivite;

CREATE OR REPLACE PROCEDURE stats.sp_getcol_CL_BILAN_ACTIVITE_Controleur(IN p_Controleur VARCHAR(5))
  SELECT b.* FROM stats.CL_BILAN_ACTIVITE b WHERE b.Controleur = p_Controleur
  ORDER BY b.Annee, b.Mois, b.TypeActivite;

CREATE OR REPLACE PROCEDURE stats.sp_getcol_CL_BILAN_ACTIVITE_ControleurAnnee(IN p_Controleur VARCHAR(5), IN p_Annee INT)
  SELECT b.* FROM stats.CL_BILAN_ACTIVITE b WHERE b.Controleur = p_Controleur AND b.Annee = p_Annee
  ORDER BY b.Mois, b.TypeActivite;

CREATE OR REPLACE PROCEDURE stats.sp_getcol_CL_BILAN_ACTIVITE_ControleurAnneeMois(IN p_Controleur VARCHAR(5), IN p_AnneeMois VARCHAR(6))
  SELECT b.* FROM stats.CL_BILAN_ACTIVITE b WHERE b.Controleur = p_Controleur AND b.Annee * 100 + b.Mois = p_AnneeMois
  ORDER BY b.TypeActivite;

-- Milk-recording zones.
DROP TABLE IF EXISTS ede.CL_ZONES;
CREATE TABLE ede.CL_ZONES (
  IdZoneCL INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Libelle VARCHAR(50) NULL
);

CREATE OR REPLACE PROCEDURE ede.sp_get_CL_ZONES(IN p_IdZoneCL INT)
  SELECT z.IdZoneCL, z.Libelle FROM ede.CL_ZONES z WHERE z.IdZoneCL = p_IdZoneCL;

CREATE OR REPLACE PROCEDURE ede.sp_getcol_CL_ZONES_All()
  SELECT z.IdZoneCL, z.Libelle FROM ede.CL_ZONES z ORDER BY z.Libelle;

CREATE OR REPLACE PROCEDURE ede.sp_getused_CL_ZONES(IN p_IdZoneCL INT)
  SELECT COUNT(*) FROM ede.CL_AGTS_ZONES a WHERE a.CdZone = p_IdZoneCL;

DELIMITER //
CREATE OR REPLACE PROCEDURE ede.Action_CL_ZONES(IN p_MODE CHAR(1), IN p_IdZoneCL INT, IN p_Libelle VARCHAR(50))
BEGIN
  IF p_MODE = 'I' THEN
    INSERT INTO ede.CL_ZONES (Libelle) VALUES (p_Libelle);
    SELECT LAST_INSERT_ID();
  ELSEIF p_MODE = 'U' THEN
    UPDATE ede.CL_ZONES SET Libelle = p_Libelle WHERE IdZoneCL = p_IdZoneCL;
  ELSEIF p_MODE = 'D' THEN
    DELETE FROM ede.CL_ZONES WHERE IdZoneCL = p_IdZoneCL;
  END IF;
END//
DELIMITER ;

-- Sector (milk-recording agent) to zone links: one zone per sector.
DROP TABLE IF EXISTS ede.CL_AGTS_ZONES;
CREATE TABLE ede.CL_AGTS_ZONES (
  Secteur VARCHAR(3) NOT NULL PRIMARY KEY,
  CdZone INT NOT NULL
);

CREATE OR REPLACE PROCEDURE ede.sp_getcol_CL_AGTS_ZONES_All()
  SELECT a.Secteur, a.CdZone FROM ede.CL_AGTS_ZONES a ORDER BY a.Secteur;

CREATE OR REPLACE PROCEDURE ede.sp_getcol_CL_AGTS_ZONES_Zone(IN p_CdZone INT)
  SELECT a.Secteur, a.CdZone FROM ede.CL_AGTS_ZONES a WHERE a.CdZone = p_CdZone ORDER BY a.Secteur;

CREATE OR REPLACE PROCEDURE ede.sp_get_CL_AGTS_ZONES_Secteur(IN p_Secteur VARCHAR(3))
  SELECT a.Secteur, a.CdZone FROM ede.CL_AGTS_ZONES a WHERE a.Secteur = p_Secteur;

-- Activity rate of a sector's agent in an office, over a validity period (open end = NULL).
DROP TABLE IF EXISTS ede.CL_TAUX_ACTIVITE_AGENT;
CREATE TABLE ede.CL_TAUX_ACTIVITE_AGENT (
  CdBureau VARCHAR(10) NOT NULL,
  Secteur VARCHAR(3) NOT NULL,
  DtDebut DATE NOT NULL,
  DtFin DATE NULL,
  TauxActivite DECIMAL(5,4) NOT NULL,
  PRIMARY KEY (CdBureau, Secteur, DtDebut)
);

CREATE OR REPLACE PROCEDURE ede.sp_get_CL_TAUX_ACTIVITE_AGENT_DtRech(IN p_CdBureau VARCHAR(10), IN p_Secteur VARCHAR(3), IN p_DtRech DATE)
  SELECT t.CdBureau, t.Secteur, t.TauxActivite FROM ede.CL_TAUX_ACTIVITE_AGENT t
  WHERE t.CdBureau = p_CdBureau AND t.Secteur = p_Secteur
    AND t.DtDebut <= p_DtRech AND (t.DtFin IS NULL OR t.DtFin >= p_DtRech)
  ORDER BY t.DtDebut DESC LIMIT 1;

-- Reference daily working time (minutes) and its validity period (open end = NULL).
DROP TABLE IF EXISTS ref.CL_TPS_TRAVAIL_JOUR;
CREATE TABLE ref.CL_TPS_TRAVAIL_JOUR (
  IdTpsTravailJour INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  DtDebutValidite DATE NOT NULL,
  DtFinValidite DATE NULL,
  TpsTravailJour INT NOT NULL,
  Commentaire VARCHAR(255) NULL
);

CREATE OR REPLACE PROCEDURE ref.sp_get_CL_TPS_TRAVAIL_JOUR_Id(IN p_IdTpsTravailJour INT)
  SELECT t.* FROM ref.CL_TPS_TRAVAIL_JOUR t WHERE t.IdTpsTravailJour = p_IdTpsTravailJour;

CREATE OR REPLACE PROCEDURE ref.sp_get_CL_TPS_TRAVAIL_JOUR_DtRech(IN p_DtRech DATETIME)
  SELECT t.* FROM ref.CL_TPS_TRAVAIL_JOUR t
  WHERE t.DtDebutValidite <= DATE(p_DtRech) AND (t.DtFinValidite IS NULL OR t.DtFinValidite >= DATE(p_DtRech))
  ORDER BY t.DtDebutValidite DESC LIMIT 1;

CREATE OR REPLACE PROCEDURE ref.sp_getcol_CL_TPS_TRAVAIL_JOUR_All()
  SELECT t.* FROM ref.CL_TPS_TRAVAIL_JOUR t ORDER BY t.DtDebutValidite;

-- Number of other periods that overlap the given one (an open end reaches forever).
CREATE OR REPLACE PROCEDURE dbo.sp_getchevauchement_CL_TPS_TRAVAIL_JOUR(IN p_IdTpsTravailJour INT, IN p_DtDebutValidite DATETIME, IN p_DtFinValidite DATETIME)
  SELECT COUNT(*) FROM ref.CL_TPS_TRAVAIL_JOUR t
  WHERE t.IdTpsTravailJour <> COALESCE(p_IdTpsTravailJour, 0)
    AND t.DtDebutValidite <= COALESCE(DATE(p_DtFinValidite), '9999-12-31')
    AND COALESCE(t.DtFinValidite, '9999-12-31') >= DATE(p_DtDebutValidite);

DELIMITER //
CREATE OR REPLACE PROCEDURE ref.Action_CL_TPS_TRAVAIL_JOUR(IN p_MODE CHAR(1), IN p_IdTpsTravailJour INT, IN p_DtDebutValidite DATETIME,
                                                           IN p_DtFinValidite DATETIME, IN p_TpsTravailJour INT, IN p_Commentaire VARCHAR(255))
BEGIN
  IF p_MODE = 'I' THEN
    INSERT INTO ref.CL_TPS_TRAVAIL_JOUR (DtDebutValidite, DtFinValidite, TpsTravailJour, Commentaire)
    VALUES (DATE(p_DtDebutValidite), DATE(p_DtFinValidite), p_TpsTravailJour, p_Commentaire);
    SELECT LAST_INSERT_ID();
  ELSEIF p_MODE = 'U' THEN
    UPDATE ref.CL_TPS_TRAVAIL_JOUR SET DtDebutValidite = DATE(p_DtDebutValidite), DtFinValidite = DATE(p_DtFinValidite),
      TpsTravailJour = p_TpsTravailJour, Commentaire = p_Commentaire
    WHERE IdTpsTravailJour = p_IdTpsTravailJour;
  ELSEIF p_MODE = 'D' THEN
    DELETE FROM ref.CL_TPS_TRAVAIL_JOUR WHERE IdTpsTravailJour = p_IdTpsTravailJour;
  END IF;
END//
DELIMITER ;
