-- Printed lists, documents and exports (issues 11 and 13): cattle and sheep/goat tags, invoices,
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
