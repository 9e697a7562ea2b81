-- Herds, animals, milk-recording sectors and the miscellaneous references: the tables that
-- Lordaren.Elevage.Objets.Arsoe and .References read. Other areas insert test rows into them:
--   ede.CHEPTEL (CpCheptel CHAR(2), NumCheptel CHAR(8), Denomination, DenominationCourte,
--       Destinataire1, Destinataire2, ComplementAdresse, AdresseVoie, DistributionSpeciale,
--       CodePostal, Commune, Pays, CategorieCheptelBovin, NbBovinsPresents INT); key CpCheptel+NumCheptel.
--   ede.CHEPTEL_PERIODE_PRODUCTION (CpCheptel, NumCheptel, Espece CHAR(1) B/O/C/P/V,
--       DtDebutProduction DATE, DtFinProduction DATE NULL = open).
--   ede.BOVIN (CpBovin CHAR(2), NumBovin VARCHAR(12), Sexe CHAR(1) '0'/'1' male/'2' female,
--       DtNaissance DATE NULL, CdRacePere, CdRaceMere, CdRace VARCHAR(2) NULL).
--   ede.SECTEUR_CL (NumSecteur CHAR(3), NumControleur VARCHAR(5), NomControleur, PrenomControleur).
--   ref.EDE_DIVERS (CdRef VARCHAR(6) category code, ValRef VARCHAR(10), LibRef VARCHAR(100)).
--   ref.EFF_MODE_EXTRACTION (CdModeExtraction VARCHAR(10), LibModeExtraction VARCHAR(100)).
-- Procedure parameters are named p_<name of the code's @parameter> (the data worker adds the prefix).

DROP TABLE IF EXISTS ede.CHEPTEL;
CREATE TABLE ede.CHEPTEL (
  CpCheptel CHAR(2) NOT NULL,
  NumCheptel CHAR(8) NOT NULL,
  Denomination VARCHAR(100) NOT NULL DEFAULT '',
  DenominationCourte VARCHAR(50) NOT NULL DEFAULT '',
  Destinataire1 VARCHAR(50) NULL,
  Destinataire2 VARCHAR(50) NULL,
  ComplementAdresse VARCHAR(50) NULL,
  AdresseVoie VARCHAR(50) NULL,
  DistributionSpeciale VARCHAR(50) NULL,
  CodePostal VARCHAR(10) NULL,
  Commune VARCHAR(50) NULL,
  Pays VARCHAR(50) NULL,
  CategorieCheptelBovin VARCHAR(10) NULL,
  NbBovinsPresents INT NOT NULL DEFAULT 0,
  PRIMARY KEY (CpCheptel, NumCheptel)
);

DROP TABLE IF EXISTS ede.CHEPTEL_PERIODE_PRODUCTION;
CREATE TABLE ede.CHEPTEL_PERIODE_PRODUCTION (
  CpCheptel CHAR(2) NOT NULL,
  NumCheptel CHAR(8) NOT NULL,
  Espece CHAR(1) NOT NULL,
  DtDebutProduction DATE NOT NULL,
  DtFinProduction DATE NULL,
  PRIMARY KEY (CpCheptel, NumCheptel, Espece, DtDebutProduction)
);

DROP TABLE IF EXISTS ede.BOVIN;
CREATE TABLE ede.BOVIN (
  CpBovin CHAR(2) NOT NULL,
  NumBovin VARCHAR(12) NOT NULL,
  Sexe CHAR(1) NOT NULL DEFAULT '0',
  DtNaissance DATE NULL,
  CdRacePere VARCHAR(2) NULL,
  CdRaceMere VARCHAR(2) NULL,
  CdRace VARCHAR(2) NULL,
  PRIMARY KEY (CpBovin, NumBovin)
);

DROP TABLE IF EXISTS ede.SECTEUR_CL;
CREATE TABLE ede.SECTEUR_CL (
  NumSecteur CHAR(3) NOT NULL PRIMARY KEY,
  NumControleur VARCHAR(5) NOT NULL,
  NomControleur VARCHAR(50) NOT NULL DEFAULT '',
  PrenomControleur VARCHAR(50) NOT NULL DEFAULT ''
);

DROP TABLE IF EXISTS ref.EDE_DIVERS;
CREATE TABLE ref.EDE_DIVERS (
  CdRef VARCHAR(6) NOT NULL,
  ValRef VARCHAR(10) NOT NULL,
  LibRef VARCHAR(100) NOT NULL DEFAULT '',
  PRIMARY KEY (CdRef, ValRef)
);

DROP TABLE IF EXISTS ref.EFF_MODE_EXTRACTION;
CREATE TABLE ref.EFF_MODE_EXTRACTION (
  CdModeExtraction VARCHAR(10) NOT NULL PRIMARY KEY,
  LibModeExtraction VARCHAR(100) NOT NULL DEFAULT ''
);

DELIMITER //

CREATE OR REPLACE PROCEDURE ede.sp_get_CHEPTEL(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8))
BEGIN
  SELECT * FROM ede.CHEPTEL c WHERE c.CpCheptel = p_CpCheptel AND c.NumCheptel = p_NumCheptel;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_CHEPTEL_PERIODE_PRODUCTION_Cheptel(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8))
BEGIN
  SELECT * FROM ede.CHEPTEL_PERIODE_PRODUCTION p
  WHERE p.CpCheptel = p_CpCheptel AND p.NumCheptel = p_NumCheptel
  ORDER BY p.DtDebutProduction;
END //

CREATE OR REPLACE PROCEDURE ede.sp_get_BOVIN(IN p_CpBovin CHAR(2), IN p_NumBovin VARCHAR(12))
BEGIN
  SELECT * FROM ede.BOVIN b WHERE b.CpBovin = p_CpBovin AND b.NumBovin = p_NumBovin;
END //

CREATE OR REPLACE PROCEDURE ede.sp_get_SECTEUR_CL(IN p_NumSecteur CHAR(3))
BEGIN
  SELECT * FROM ede.SECTEUR_CL s WHERE s.NumSecteur = p_NumSecteur;
END //

CREATE OR REPLACE PROCEDURE ref.sp_getcol_EDE_DIVERS_CdRef(IN p_CdRef VARCHAR(6))
BEGIN
  SELECT * FROM ref.EDE_DIVERS d WHERE d.CdRef = p_CdRef ORDER BY d.ValRef;
END //

CREATE OR REPLACE PROCEDURE ref.sp_get_EFF_MODE_EXTRACTION(IN p_CdModeExtraction VARCHAR(10))
BEGIN
  SELECT * FROM ref.EFF_MODE_EXTRACTION m WHERE m.CdModeExtraction = p_CdModeExtraction;
END //

DELIMITER ;
