-- Printed lists, documents and exports: cattle and sheep/goat tags, invoices,
-- ATM transfer batches, holders.

DROP TABLE IF EXISTS ede.BOUC_BOVIN;
CREATE TABLE ede.BOUC_BOVIN (
  CpCheptel CHAR(2) NOT NULL,
  NumCheptel CHAR(8) NOT NULL,
  CpBovin CHAR(2) NOT NULL,
  NumBovin VARCHAR(12) NOT NULL,
  TypeBoucle CHAR(1) NOT NULL,            -- '4' classic (N98, N10), '8' R2
  TypeElectronique VARCHAR(3) NOT NULL DEFAULT '',   -- '' conventional, 'HDX', 'FDX'
  DtCommande DATE NULL,
  DtAttribution DATE NULL,
  Disponible TINYINT NOT NULL DEFAULT 0,   -- not yet put on an animal
  PRIMARY KEY (CpBovin, NumBovin),
  KEY (CpCheptel, NumCheptel)
);

DROP TABLE IF EXISTS ede.BOUC_BOVIN_CHARGEMENT;
CREATE TABLE ede.BOUC_BOVIN_CHARGEMENT (
  DtChargement DATETIME NOT NULL
);

DROP TABLE IF EXISTS ede.CHEPTEL_INDICATIF_OC;
CREATE TABLE ede.CHEPTEL_INDICATIF_OC (
  CpCheptel CHAR(2) NOT NULL,
  NumCheptel CHAR(8) NOT NULL,
  NumIndicatif CHAR(6) NOT NULL,
  DtDebut DATE NOT NULL,
  DtFin DATE NULL,
  PRIMARY KEY (CpCheptel, NumCheptel, NumIndicatif)
);

CREATE OR REPLACE PROCEDURE ede.sp_getcol_BOUC_BOVIN_Elec(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8), IN p_DtDebut DATE, IN p_DtFin DATE, IN p_TypeBoucle CHAR(1), IN p_TypeElectronique VARCHAR(3))
  SELECT b.CpBovin, b.NumBovin, b.TypeElectronique, b.DtCommande, b.DtAttribution
  FROM ede.BOUC_BOVIN b
  WHERE b.CpCheptel = p_CpCheptel AND b.NumCheptel = p_NumCheptel AND b.TypeBoucle = p_TypeBoucle
    AND b.TypeElectronique <> '' AND b.TypeElectronique LIKE p_TypeElectronique
    AND b.DtCommande BETWEEN p_DtDebut AND p_DtFin;

CREATE OR REPLACE PROCEDURE ede.sp_getcol_BOUC_BOVIN_StockN98(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8))
  SELECT b.CpBovin, b.NumBovin, b.TypeElectronique, b.DtCommande, b.DtAttribution
  FROM ede.BOUC_BOVIN b
  WHERE b.CpCheptel = p_CpCheptel AND b.NumCheptel = p_NumCheptel AND b.TypeBoucle = '4'
    AND b.TypeElectronique = '' AND b.Disponible = 1;

CREATE OR REPLACE PROCEDURE ede.sp_get_BOUC_BOVIN_DtChargement()
  SELECT MAX(c.DtChargement) FROM ede.BOUC_BOVIN_CHARGEMENT c;

CREATE OR REPLACE PROCEDURE ede.sp_get_CHEPTEL_INDICATIF_OC_Actif(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8))
  SELECT i.NumIndicatif FROM ede.CHEPTEL_INDICATIF_OC i
  WHERE i.CpCheptel = p_CpCheptel AND i.NumCheptel = p_NumCheptel AND i.DtFin IS NULL
  ORDER BY i.DtDebut DESC LIMIT 1;

DROP TABLE IF EXISTS ede.FAC_FACTURE;
CREATE TABLE ede.FAC_FACTURE (
  IdFacture INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  IdCotisation INT NOT NULL,
  CdOrganisme CHAR(5) NOT NULL,
  TypeTiers INT NOT NULL DEFAULT 1,        -- TypeTiersEnum: 1 éleveur, 3 secteur
  NumeroTiers CHAR(8) NOT NULL,
  NumeroOrdre INT NOT NULL,
  Destinataire1 VARCHAR(50) NOT NULL DEFAULT '',
  Destinataire2 VARCHAR(50) NOT NULL DEFAULT '',
  ComplementAdresse VARCHAR(50) NOT NULL DEFAULT '',
  AdresseVoie VARCHAR(50) NOT NULL DEFAULT '',
  DistributionSpeciale VARCHAR(50) NOT NULL DEFAULT '',
  CodePostal VARCHAR(10) NOT NULL DEFAULT '',
  Commune VARCHAR(50) NOT NULL DEFAULT '',
  MontantHT DECIMAL(12,2) NOT NULL DEFAULT 0,
  MontantTva DECIMAL(12,2) NOT NULL DEFAULT 0,
  RestePayer DECIMAL(12,2) NOT NULL DEFAULT 0,
  CdStatut CHAR(1) NOT NULL DEFAULT 'I',   -- P payée, I impayée, A en attente
  LibModePaiement VARCHAR(30) NOT NULL DEFAULT '',
  NumeroTitre INT NULL,
  DtTitre DATE NULL,
  DtValeur DATE NOT NULL,
  Annule TINYINT(1) NOT NULL DEFAULT 0,
  KEY (IdCotisation)
);

DROP TABLE IF EXISTS ede.COT_VERSION_LISTE_COMPTA;
CREATE TABLE ede.COT_VERSION_LISTE_COMPTA (
  IdTypeCotisation INT NOT NULL,
  NumeroVersion INT NOT NULL,
  DtEditionVersion DATETIME NOT NULL,
  PRIMARY KEY (IdTypeCotisation, NumeroVersion)
);

DROP TABLE IF EXISTS ede.ATM_BORDEREAU;
CREATE TABLE ede.ATM_BORDEREAU (
  IdBordereau INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  CdAnnee SMALLINT NOT NULL
);

DROP TABLE IF EXISTS ede.ATM_BORDEREAU_FACTURE;
CREATE TABLE ede.ATM_BORDEREAU_FACTURE (
  IdBordereau INT NOT NULL,
  IdFacture INT NOT NULL,
  PRIMARY KEY (IdBordereau, IdFacture)
);

DROP TABLE IF EXISTS ede.ATM_BORDEREAU_ENVOI;
CREATE TABLE ede.ATM_BORDEREAU_ENVOI (
  IdBordereau INT NOT NULL,
  DtEnvoi DATETIME NOT NULL,
  PRIMARY KEY (IdBordereau, DtEnvoi)
);

DROP TABLE IF EXISTS ede.COM_COMMANDE;
CREATE TABLE ede.COM_COMMANDE (
  IdCommande INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  CdPays CHAR(2) NOT NULL,
  NumeroTiers CHAR(8) NOT NULL,
  DtCommande DATE NOT NULL
);

DROP TABLE IF EXISTS ede.DETENTEUR;
CREATE TABLE ede.DETENTEUR (
  CpDetenteur CHAR(2) NOT NULL,
  NumDetenteur CHAR(8) NOT NULL,
  Civilite VARCHAR(20) NOT NULL DEFAULT '',
  Nom VARCHAR(100) NOT NULL DEFAULT '',
  Adresse1 VARCHAR(50) NOT NULL DEFAULT '',
  Adresse2 VARCHAR(50) NOT NULL DEFAULT '',
  CodePostal VARCHAR(10) NOT NULL DEFAULT '',
  Commune VARCHAR(50) NOT NULL DEFAULT '',
  Telephone1 VARCHAR(20) NOT NULL DEFAULT '',
  Telephone2 VARCHAR(20) NOT NULL DEFAULT '',
  PRIMARY KEY (CpDetenteur, NumDetenteur)
);

CREATE OR REPLACE PROCEDURE ede.sp_get_FAC_FACTURE_Id(IN p_IdFacture INT)
  SELECT * FROM ede.FAC_FACTURE f WHERE f.IdFacture = p_IdFacture;

CREATE OR REPLACE PROCEDURE ede.sp_getcol_FAC_FACTURE_Cotisation(IN p_IdCotisation INT)
  SELECT * FROM ede.FAC_FACTURE f WHERE f.IdCotisation = p_IdCotisation;

CREATE OR REPLACE PROCEDURE ede.sp_getcol_FAC_FACTURE_TypeCotisation(IN p_IdTypeCotisation INT)
  SELECT f.* FROM ede.FAC_FACTURE f JOIN ede.COT_COTISATION c ON c.IdCotisation = f.IdCotisation
  WHERE c.IdTypeCotisation = p_IdTypeCotisation ORDER BY f.NumeroOrdre;

CREATE OR REPLACE PROCEDURE ede.sp_getcol_FAC_FACTURE_BordereauAtm(IN p_IdBordereau INT)
  SELECT f.* FROM ede.FAC_FACTURE f JOIN ede.ATM_BORDEREAU_FACTURE b ON b.IdFacture = f.IdFacture
  WHERE b.IdBordereau = p_IdBordereau ORDER BY f.IdFacture;

CREATE OR REPLACE PROCEDURE ede.sp_get_COT_VERSION_LISTE_COMPTA(IN p_IdTypeCotisation INT, IN p_NumeroVersion INT)
  SELECT * FROM ede.COT_VERSION_LISTE_COMPTA v WHERE v.IdTypeCotisation = p_IdTypeCotisation AND v.NumeroVersion = p_NumeroVersion;

CREATE OR REPLACE PROCEDURE ede.sp_get_ATM_BORDEREAU(IN p_IdBordereau INT)
  SELECT * FROM ede.ATM_BORDEREAU b WHERE b.IdBordereau = p_IdBordereau;

CREATE OR REPLACE PROCEDURE ede.sp_getcol_ATM_BORDEREAU_ENVOI(IN p_IdBordereau INT)
  SELECT e.DtEnvoi FROM ede.ATM_BORDEREAU_ENVOI e WHERE e.IdBordereau = p_IdBordereau ORDER BY e.DtEnvoi;

CREATE OR REPLACE PROCEDURE ede.sp_get_COM_COMMANDE_Id(IN p_IdCommande INT)
  SELECT * FROM ede.COM_COMMANDE c WHERE c.IdCommande = p_IdCommande;

CREATE OR REPLACE PROCEDURE ede.sp_get_DETENTEUR(IN p_CpDetenteur CHAR(2), IN p_NumDetenteur CHAR(8))
  SELECT * FROM ede.DETENTEUR d WHERE d.CpDetenteur = p_CpDetenteur AND d.NumDetenteur = p_NumDetenteur;
