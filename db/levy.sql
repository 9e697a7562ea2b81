-- Levies (cotisations): levy types with their service and articles, the levies of the herds and
-- their articles, automatic debit mandates, and what the yearly extraction reads.
-- Procedure parameters are named p_<name of the code's @parameter> (the data worker adds the prefix).

DROP TABLE IF EXISTS ede.COT_PRESTATION;
CREATE TABLE ede.COT_PRESTATION (
  IdPrestation INT NOT NULL PRIMARY KEY,
  LibPrestation VARCHAR(100) NOT NULL,
  TauxRemisePrelAuto DECIMAL(5,2) NOT NULL DEFAULT 0
);

DROP TABLE IF EXISTS ede.COT_TYPE_COTISATION;
CREATE TABLE ede.COT_TYPE_COTISATION (
  IdTypeCotisation INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  CdAnnee SMALLINT NOT NULL,
  CdEspece CHAR(2) NOT NULL,
  LibEspece VARCHAR(50) NOT NULL DEFAULT '',
  CdModeSelection VARCHAR(4) NOT NULL,
  LibModeSelection VARCHAR(100) NOT NULL DEFAULT '',
  CdOrganisme CHAR(5) NOT NULL,
  CdDepartement INT NOT NULL,
  CdTypeCotisation VARCHAR(10) NOT NULL,
  LibTypeCotisation VARCHAR(100) NOT NULL DEFAULT '',
  IdPrestation INT NULL,
  TypeAdresseFact TINYINT NOT NULL DEFAULT 0,
  HasLimiteNbBovins TINYINT(1) NOT NULL DEFAULT 0,
  MinNbBovins DECIMAL(10,2) NOT NULL DEFAULT 0,
  MaxNbBovins DECIMAL(10,2) NOT NULL DEFAULT 0,
  NbBovinsArrondi TINYINT(1) NOT NULL DEFAULT 0,
  TauxMinRemiseNotifElec DECIMAL(5,2) NOT NULL DEFAULT 0,
  DtRechercheActifOC DATE NULL,
  ForcerDtValeur TINYINT(1) NOT NULL DEFAULT 0,
  DtValeurForcee DATE NULL,
  AvecFactBouclesNaisBovin TINYINT(1) NOT NULL DEFAULT 0,
  AvecFactBouclesN98 TINYINT(1) NOT NULL DEFAULT 0,
  AvecFactBouclesN10 TINYINT(1) NOT NULL DEFAULT 0,
  AvecFactBouclesR2 TINYINT(1) NOT NULL DEFAULT 0,
  AvecFactBouclesR2Elec TINYINT(1) NOT NULL DEFAULT 0,
  AvecFactBouclesR2Conv TINYINT(1) NOT NULL DEFAULT 0,
  AvecForfaitElevageVolaille TINYINT(1) NOT NULL DEFAULT 0,
  AvecDetailVolaille TINYINT(1) NOT NULL DEFAULT 0,
  AvecCaisseCoupDurVolaille TINYINT(1) NOT NULL DEFAULT 0,
  MontantCvoForfaitHT DECIMAL(10,2) NOT NULL DEFAULT 0
);

DROP TABLE IF EXISTS ede.COT_TYPE_COTISATION_ARTICLE;
CREATE TABLE ede.COT_TYPE_COTISATION_ARTICLE (
  IdTypeCotisation INT NOT NULL,
  NumOrdre INT NOT NULL,
  CdModeDecompte VARCHAR(4) NOT NULL,
  LibArticle VARCHAR(100) NOT NULL DEFAULT '',
  QuantiteFixe DECIMAL(10,3) NOT NULL DEFAULT 0,
  PrixUnitaireHT DECIMAL(10,4) NOT NULL DEFAULT 0,
  TauxTva DECIMAL(5,2) NOT NULL DEFAULT 0,
  Remisable TINYINT(1) NOT NULL DEFAULT 0,
  Facultatif TINYINT(1) NOT NULL DEFAULT 0,
  FacultatifActiveDefaut TINYINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (IdTypeCotisation, NumOrdre)
);

DROP TABLE IF EXISTS ede.COT_COTISATION;
CREATE TABLE ede.COT_COTISATION (
  IdCotisation INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  IdTypeCotisation INT NOT NULL,
  CdPays CHAR(2) NOT NULL,
  NumeroTiers CHAR(8) NOT NULL,
  CdAnnee SMALLINT NOT NULL,
  AnneeRecensementOC SMALLINT NULL,
  FactureRestePayer DECIMAL(12,2) NULL,
  AdherantNotificationElectronique TINYINT(1) NULL,
  AvecAbonnementCpb TINYINT(1) NULL,
  AvecAbonnementNotifElectronique TINYINT(1) NULL,
  AvecCaisseCoupDurVolaille TINYINT(1) NULL,
  AvecCvoBovins TINYINT(1) NULL,
  AvecCvoCaprins TINYINT(1) NULL,
  AvecCvoOvins TINYINT(1) NULL,
  AvecCvoOvinsCaprins TINYINT(1) NULL,
  AvecCvoVolaille TINYINT(1) NULL,
  AvecDocumentCirculationOC TINYINT(1) NULL,
  AvecFactBouclesN10 TINYINT(1) NULL,
  AvecFactBouclesN98 TINYINT(1) NULL,
  AvecFactBouclesNaissanceBovins TINYINT(1) NULL,
  AvecFactBouclesR2 TINYINT(1) NULL,
  AvecFactBouclesR2Conv TINYINT(1) NULL,
  AvecFactBouclesR2Elec TINYINT(1) NULL,
  AvecFactMouvements TINYINT(1) NULL,
  AvecFactVeauxCPB TINYINT(1) NULL,
  AvecForfaitCvoBovins TINYINT(1) NULL,
  AvecForfaitCvoOC TINYINT(1) NULL,
  AvecForfaitElevageBovin TINYINT(1) NULL,
  AvecForfaitElevageBovinGds TINYINT(1) NULL,
  AvecForfaitElevageGdsOC TINYINT(1) NULL,
  AvecForfaitElevageVolaille TINYINT(1) NULL,
  AvecForfaitOC TINYINT(1) NULL,
  AvecNewForfaitCvoOC TINYINT(1) NULL,
  AvecNombreBovins TINYINT(1) NULL,
  AvecPartAsda TINYINT(1) NULL,
  AvecPartAsdaJaune TINYINT(1) NULL,
  AvecPartAsdaVerte TINYINT(1) NULL,
  AvecPartAsdaVerteJaune TINYINT(1) NULL,
  AvecPartCaisseCoupDur TINYINT(1) NULL,
  AvecPartCaisseSolidarite TINYINT(1) NULL,
  AvecPartEde TINYINT(1) NULL,
  AvecPartFdsea TINYINT(1) NULL,
  AvecPartFmse TINYINT(1) NULL,
  AvecPartFmseOC TINYINT(1) NULL,
  AvecPartGds TINYINT(1) NULL,
  AvecPartGdsAsdaRech TINYINT(1) NULL,
  AvecPartGdsOC TINYINT(1) NULL,
  AvecRemboursementN98 TINYINT(1) NULL,
  AvecRemise TINYINT(1) NULL,
  AvecRemiseNotifElectronique TINYINT(1) NULL,
  EstAbonneEstElevageBovin TINYINT(1) NULL,
  EstAbonneEstElevageOvin TINYINT(1) NULL,
  EstAbonneFtp TINYINT(1) NULL,
  EstAbonneSiteNeutreBovin TINYINT(1) NULL,
  EstAbonneSiteNeutreOvin TINYINT(1) NULL,
  CaprinsEngraissesAnneePassee INT NULL,
  CaprinsLaitNesAnneePassee INT NULL,
  CaprinsLaitReproducteurs INT NULL,
  CaprinsViandeNesAnneePassee INT NULL,
  CaprinsViandeReproducteurs INT NULL,
  OvinsEngraissesAnneePassee INT NULL,
  OvinsLaitNesAnneePassee INT NULL,
  OvinsLaitReproducteurs INT NULL,
  OvinsViandeNesAnneePassee INT NULL,
  OvinsViandeReproducteurs INT NULL,
  NombreBouclesN10Fdx SMALLINT NULL,
  NombreBouclesN10Hdx SMALLINT NULL,
  NombreBouclesN98 SMALLINT NULL,
  NombreBouclesR2Conv SMALLINT NULL,
  NombreBouclesR2Fdx SMALLINT NULL,
  NombreBouclesR2Hdx SMALLINT NULL,
  NombreBovins DECIMAL(12,3) NULL,
  NombreCaisseCoupDurVolaille DECIMAL(12,3) NULL,
  NombreDocumentCirculationOC INT NULL,
  NombreMouvementElectronique INT NULL,
  NombreMouvementIgnore INT NULL,
  NombreMouvementPapier INT NULL,
  NombrePagesLivreBovins TINYINT UNSIGNED NULL,
  NombreTotalN98 INT NULL,
  NombreVeauxCPB SMALLINT NULL,
  QuantiteRemise DECIMAL(12,3) NULL,
  UbeAutreBovins DECIMAL(12,3) NULL,
  UbeVache DECIMAL(12,3) NULL,
  Categorie VARCHAR(100) NULL,
  CodeOrganismePrestation VARCHAR(100) NULL,
  Commentaire VARCHAR(100) NULL,
  ModeNombreBovins VARCHAR(100) NULL,
  SecteurCL VARCHAR(100) NULL,
  TypeFacture VARCHAR(100) NULL,
  FactureAnnule TINYINT(1) NULL,
  FactureDestinataire1 VARCHAR(100) NULL,
  FactureDestinataire2 VARCHAR(100) NULL,
  FactureComplementAdresse VARCHAR(100) NULL,
  FactureAdresseVoie VARCHAR(100) NULL,
  FactureDistributionSpeciale VARCHAR(100) NULL,
  FactureCodePostal VARCHAR(100) NULL,
  FactureCommune VARCHAR(100) NULL,
  FacturePays VARCHAR(100) NULL,
  DateEditionLivreBovin DATETIME NULL,
  DateMinimumAboNotifBovin DATE NULL,
  DateValeur DATE NULL,
  KEY (IdTypeCotisation, NumeroTiers)
);

DROP TABLE IF EXISTS ede.COT_COTISATION_ARTICLE;
CREATE TABLE ede.COT_COTISATION_ARTICLE (
  IdCotisation INT NOT NULL,
  CdModeDecompte VARCHAR(4) NOT NULL,
  NombreElement DECIMAL(12,3) NOT NULL,
  Selectionne TINYINT(1) NOT NULL,
  TauxRemise DECIMAL(5,2) NOT NULL,
  PRIMARY KEY (IdCotisation, CdModeDecompte)
);

DROP TABLE IF EXISTS ede.COT_PRELEVEMENT_AUTO;
CREATE TABLE ede.COT_PRELEVEMENT_AUTO (
  NumeroTiers CHAR(8) NOT NULL,
  CdOrganisme CHAR(5) NOT NULL,
  DtDebut DATE NOT NULL,
  DtFin DATE NULL,
  PRIMARY KEY (NumeroTiers, CdOrganisme, DtDebut)
);

DELIMITER //

CREATE OR REPLACE PROCEDURE ede.sp_get_COT_TYPE_COTISATION(IN p_CdAnnee SMALLINT, IN p_CdEspece CHAR(2), IN p_CdOrganisme CHAR(5), IN p_CdDepartement INT, IN p_CdTypeCotisation VARCHAR(10))
BEGIN
  SELECT t.*, p.LibPrestation, p.TauxRemisePrelAuto
  FROM ede.COT_TYPE_COTISATION t LEFT JOIN ede.COT_PRESTATION p ON p.IdPrestation = t.IdPrestation
  WHERE t.CdAnnee = p_CdAnnee AND t.CdEspece = p_CdEspece AND t.CdOrganisme = p_CdOrganisme
    AND t.CdDepartement = p_CdDepartement AND t.CdTypeCotisation = p_CdTypeCotisation;
END //

CREATE OR REPLACE PROCEDURE ede.sp_get_COT_TYPE_COTISATION_Id(IN p_IdTypeCotisation INT)
BEGIN
  SELECT t.*, p.LibPrestation, p.TauxRemisePrelAuto
  FROM ede.COT_TYPE_COTISATION t LEFT JOIN ede.COT_PRESTATION p ON p.IdPrestation = t.IdPrestation
  WHERE t.IdTypeCotisation = p_IdTypeCotisation;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_COT_TYPE_COTISATION_ARTICLE(IN p_IdTypeCotisation INT)
BEGIN
  SELECT * FROM ede.COT_TYPE_COTISATION_ARTICLE a WHERE a.IdTypeCotisation = p_IdTypeCotisation ORDER BY a.NumOrdre;
END //

CREATE OR REPLACE PROCEDURE ede.sp_get_COT_COTISATION_Id(IN p_IdCotisation INT)
BEGIN
  SELECT * FROM ede.COT_COTISATION c WHERE c.IdCotisation = p_IdCotisation;
END //

CREATE OR REPLACE PROCEDURE ede.sp_get_COT_COTISATION_TiersType(IN p_NumeroTiers CHAR(8), IN p_IdTypeCotisation INT)
BEGIN
  SELECT * FROM ede.COT_COTISATION c WHERE c.NumeroTiers = p_NumeroTiers AND c.IdTypeCotisation = p_IdTypeCotisation
  ORDER BY c.IdCotisation DESC LIMIT 1;
END //

CREATE OR REPLACE PROCEDURE ede.Action_COT_COTISATION(IN p_MODE CHAR(1), IN p_IdCotisation INT, IN p_IdTypeCotisation INT,
  IN p_CdPays CHAR(2), IN p_NumeroTiers CHAR(8), IN p_CdAnnee SMALLINT, IN p_AnneeRecensementOC SMALLINT,
  IN p_AdherantNotificationElectronique TINYINT(1),
  IN p_AvecAbonnementCpb TINYINT(1),
  IN p_AvecAbonnementNotifElectronique TINYINT(1),
  IN p_AvecCaisseCoupDurVolaille TINYINT(1),
  IN p_AvecCvoBovins TINYINT(1),
  IN p_AvecCvoCaprins TINYINT(1),
  IN p_AvecCvoOvins TINYINT(1),
  IN p_AvecCvoOvinsCaprins TINYINT(1),
  IN p_AvecCvoVolaille TINYINT(1),
  IN p_AvecDocumentCirculationOC TINYINT(1),
  IN p_AvecFactBouclesN10 TINYINT(1),
  IN p_AvecFactBouclesN98 TINYINT(1),
  IN p_AvecFactBouclesNaissanceBovins TINYINT(1),
  IN p_AvecFactBouclesR2 TINYINT(1),
  IN p_AvecFactBouclesR2Conv TINYINT(1),
  IN p_AvecFactBouclesR2Elec TINYINT(1),
  IN p_AvecFactMouvements TINYINT(1),
  IN p_AvecFactVeauxCPB TINYINT(1),
  IN p_AvecForfaitCvoBovins TINYINT(1),
  IN p_AvecForfaitCvoOC TINYINT(1),
  IN p_AvecForfaitElevageBovin TINYINT(1),
  IN p_AvecForfaitElevageBovinGds TINYINT(1),
  IN p_AvecForfaitElevageGdsOC TINYINT(1),
  IN p_AvecForfaitElevageVolaille TINYINT(1),
  IN p_AvecForfaitOC TINYINT(1),
  IN p_AvecNewForfaitCvoOC TINYINT(1),
  IN p_AvecNombreBovins TINYINT(1),
  IN p_AvecPartAsda TINYINT(1),
  IN p_AvecPartAsdaJaune TINYINT(1),
  IN p_AvecPartAsdaVerte TINYINT(1),
  IN p_AvecPartAsdaVerteJaune TINYINT(1),
  IN p_AvecPartCaisseCoupDur TINYINT(1),
  IN p_AvecPartCaisseSolidarite TINYINT(1),
  IN p_AvecPartEde TINYINT(1),
  IN p_AvecPartFdsea TINYINT(1),
  IN p_AvecPartFmse TINYINT(1),
  IN p_AvecPartFmseOC TINYINT(1),
  IN p_AvecPartGds TINYINT(1),
  IN p_AvecPartGdsAsdaRech TINYINT(1),
  IN p_AvecPartGdsOC TINYINT(1),
  IN p_AvecRemboursementN98 TINYINT(1),
  IN p_AvecRemise TINYINT(1),
  IN p_AvecRemiseNotifElectronique TINYINT(1),
  IN p_EstAbonneEstElevageBovin TINYINT(1),
  IN p_EstAbonneEstElevageOvin TINYINT(1),
  IN p_EstAbonneFtp TINYINT(1),
  IN p_EstAbonneSiteNeutreBovin TINYINT(1),
  IN p_EstAbonneSiteNeutreOvin TINYINT(1),
  IN p_CaprinsEngraissesAnneePassee INT,
  IN p_CaprinsLaitNesAnneePassee INT,
  IN p_CaprinsLaitReproducteurs INT,
  IN p_CaprinsViandeNesAnneePassee INT,
  IN p_CaprinsViandeReproducteurs INT,
  IN p_OvinsEngraissesAnneePassee INT,
  IN p_OvinsLaitNesAnneePassee INT,
  IN p_OvinsLaitReproducteurs INT,
  IN p_OvinsViandeNesAnneePassee INT,
  IN p_OvinsViandeReproducteurs INT,
  IN p_NombreBouclesN10Fdx SMALLINT,
  IN p_NombreBouclesN10Hdx SMALLINT,
  IN p_NombreBouclesN98 SMALLINT,
  IN p_NombreBouclesR2Conv SMALLINT,
  IN p_NombreBouclesR2Fdx SMALLINT,
  IN p_NombreBouclesR2Hdx SMALLINT,
  IN p_NombreBovins DECIMAL(12,3),
  IN p_NombreCaisseCoupDurVolaille DECIMAL(12,3),
  IN p_NombreDocumentCirculationOC INT,
  IN p_NombreMouvementElectronique INT,
  IN p_NombreMouvementIgnore INT,
  IN p_NombreMouvementPapier INT,
  IN p_NombrePagesLivreBovins TINYINT UNSIGNED,
  IN p_NombreTotalN98 INT,
  IN p_NombreVeauxCPB SMALLINT,
  IN p_QuantiteRemise DECIMAL(12,3),
  IN p_UbeAutreBovins DECIMAL(12,3),
  IN p_UbeVache DECIMAL(12,3),
  IN p_Categorie VARCHAR(100),
  IN p_CodeOrganismePrestation VARCHAR(100),
  IN p_Commentaire VARCHAR(100),
  IN p_ModeNombreBovins VARCHAR(100),
  IN p_SecteurCL VARCHAR(100),
  IN p_TypeFacture VARCHAR(100),
  IN p_FactureAnnule TINYINT(1),
  IN p_FactureDestinataire1 VARCHAR(100),
  IN p_FactureDestinataire2 VARCHAR(100),
  IN p_FactureComplementAdresse VARCHAR(100),
  IN p_FactureAdresseVoie VARCHAR(100),
  IN p_FactureDistributionSpeciale VARCHAR(100),
  IN p_FactureCodePostal VARCHAR(100),
  IN p_FactureCommune VARCHAR(100),
  IN p_FacturePays VARCHAR(100),
  IN p_DateEditionLivreBovin DATETIME,
  IN p_DateMinimumAboNotifBovin DATE,
  IN p_DateValeur DATE)
BEGIN
  IF p_MODE = 'I' THEN
    INSERT INTO ede.COT_COTISATION (IdTypeCotisation, CdPays, NumeroTiers, CdAnnee, AnneeRecensementOC, AdherantNotificationElectronique, AvecAbonnementCpb, AvecAbonnementNotifElectronique, AvecCaisseCoupDurVolaille, AvecCvoBovins, AvecCvoCaprins, AvecCvoOvins, AvecCvoOvinsCaprins, AvecCvoVolaille, AvecDocumentCirculationOC, AvecFactBouclesN10, AvecFactBouclesN98, AvecFactBouclesNaissanceBovins, AvecFactBouclesR2, AvecFactBouclesR2Conv, AvecFactBouclesR2Elec, AvecFactMouvements, AvecFactVeauxCPB, AvecForfaitCvoBovins, AvecForfaitCvoOC, AvecForfaitElevageBovin, AvecForfaitElevageBovinGds, AvecForfaitElevageGdsOC, AvecForfaitElevageVolaille, AvecForfaitOC, AvecNewForfaitCvoOC, AvecNombreBovins, AvecPartAsda, AvecPartAsdaJaune, AvecPartAsdaVerte, AvecPartAsdaVerteJaune, AvecPartCaisseCoupDur, AvecPartCaisseSolidarite, AvecPartEde, AvecPartFdsea, AvecPartFmse, AvecPartFmseOC, AvecPartGds, AvecPartGdsAsdaRech, AvecPartGdsOC, AvecRemboursementN98, AvecRemise, AvecRemiseNotifElectronique, EstAbonneEstElevageBovin, EstAbonneEstElevageOvin, EstAbonneFtp, EstAbonneSiteNeutreBovin, EstAbonneSiteNeutreOvin, CaprinsEngraissesAnneePassee, CaprinsLaitNesAnneePassee, CaprinsLaitReproducteurs, CaprinsViandeNesAnneePassee, CaprinsViandeReproducteurs, OvinsEngraissesAnneePassee, OvinsLaitNesAnneePassee, OvinsLaitReproducteurs, OvinsViandeNesAnneePassee, OvinsViandeReproducteurs, NombreBouclesN10Fdx, NombreBouclesN10Hdx, NombreBouclesN98, NombreBouclesR2Conv, NombreBouclesR2Fdx, NombreBouclesR2Hdx, NombreBovins, NombreCaisseCoupDurVolaille, NombreDocumentCirculationOC, NombreMouvementElectronique, NombreMouvementIgnore, NombreMouvementPapier, NombrePagesLivreBovins, NombreTotalN98, NombreVeauxCPB, QuantiteRemise, UbeAutreBovins, UbeVache, Categorie, CodeOrganismePrestation, Commentaire, ModeNombreBovins, SecteurCL, TypeFacture, FactureAnnule, FactureDestinataire1, FactureDestinataire2, FactureComplementAdresse, FactureAdresseVoie, FactureDistributionSpeciale, FactureCodePostal, FactureCommune, FacturePays, DateEditionLivreBovin, DateMinimumAboNotifBovin, DateValeur)
    VALUES (p_IdTypeCotisation, p_CdPays, p_NumeroTiers, p_CdAnnee, p_AnneeRecensementOC, p_AdherantNotificationElectronique, p_AvecAbonnementCpb, p_AvecAbonnementNotifElectronique, p_AvecCaisseCoupDurVolaille, p_AvecCvoBovins, p_AvecCvoCaprins, p_AvecCvoOvins, p_AvecCvoOvinsCaprins, p_AvecCvoVolaille, p_AvecDocumentCirculationOC, p_AvecFactBouclesN10, p_AvecFactBouclesN98, p_AvecFactBouclesNaissanceBovins, p_AvecFactBouclesR2, p_AvecFactBouclesR2Conv, p_AvecFactBouclesR2Elec, p_AvecFactMouvements, p_AvecFactVeauxCPB, p_AvecForfaitCvoBovins, p_AvecForfaitCvoOC, p_AvecForfaitElevageBovin, p_AvecForfaitElevageBovinGds, p_AvecForfaitElevageGdsOC, p_AvecForfaitElevageVolaille, p_AvecForfaitOC, p_AvecNewForfaitCvoOC, p_AvecNombreBovins, p_AvecPartAsda, p_AvecPartAsdaJaune, p_AvecPartAsdaVerte, p_AvecPartAsdaVerteJaune, p_AvecPartCaisseCoupDur, p_AvecPartCaisseSolidarite, p_AvecPartEde, p_AvecPartFdsea, p_AvecPartFmse, p_AvecPartFmseOC, p_AvecPartGds, p_AvecPartGdsAsdaRech, p_AvecPartGdsOC, p_AvecRemboursementN98, p_AvecRemise, p_AvecRemiseNotifElectronique, p_EstAbonneEstElevageBovin, p_EstAbonneEstElevageOvin, p_EstAbonneFtp, p_EstAbonneSiteNeutreBovin, p_EstAbonneSiteNeutreOvin, p_CaprinsEngraissesAnneePassee, p_CaprinsLaitNesAnneePassee, p_CaprinsLaitReproducteurs, p_CaprinsViandeNesAnneePassee, p_CaprinsViandeReproducteurs, p_OvinsEngraissesAnneePassee, p_OvinsLaitNesAnneePassee, p_OvinsLaitReproducteurs, p_OvinsViandeNesAnneePassee, p_OvinsViandeReproducteurs, p_NombreBouclesN10Fdx, p_NombreBouclesN10Hdx, p_NombreBouclesN98, p_NombreBouclesR2Conv, p_NombreBouclesR2Fdx, p_NombreBouclesR2Hdx, p_NombreBovins, p_NombreCaisseCoupDurVolaille, p_NombreDocumentCirculationOC, p_NombreMouvementElectronique, p_NombreMouvementIgnore, p_NombreMouvementPapier, p_NombrePagesLivreBovins, p_NombreTotalN98, p_NombreVeauxCPB, p_QuantiteRemise, p_UbeAutreBovins, p_UbeVache, p_Categorie, p_CodeOrganismePrestation, p_Commentaire, p_ModeNombreBovins, p_SecteurCL, p_TypeFacture, p_FactureAnnule, p_FactureDestinataire1, p_FactureDestinataire2, p_FactureComplementAdresse, p_FactureAdresseVoie, p_FactureDistributionSpeciale, p_FactureCodePostal, p_FactureCommune, p_FacturePays, p_DateEditionLivreBovin, p_DateMinimumAboNotifBovin, p_DateValeur);
    SELECT LAST_INSERT_ID();
  ELSEIF p_MODE = 'U' THEN
    UPDATE ede.COT_COTISATION c SET c.IdTypeCotisation = p_IdTypeCotisation, c.CdPays = p_CdPays, c.NumeroTiers = p_NumeroTiers,
      c.CdAnnee = p_CdAnnee, c.AnneeRecensementOC = p_AnneeRecensementOC,
      c.AdherantNotificationElectronique = p_AdherantNotificationElectronique,
      c.AvecAbonnementCpb = p_AvecAbonnementCpb,
      c.AvecAbonnementNotifElectronique = p_AvecAbonnementNotifElectronique,
      c.AvecCaisseCoupDurVolaille = p_AvecCaisseCoupDurVolaille,
      c.AvecCvoBovins = p_AvecCvoBovins,
      c.AvecCvoCaprins = p_AvecCvoCaprins,
      c.AvecCvoOvins = p_AvecCvoOvins,
      c.AvecCvoOvinsCaprins = p_AvecCvoOvinsCaprins,
      c.AvecCvoVolaille = p_AvecCvoVolaille,
      c.AvecDocumentCirculationOC = p_AvecDocumentCirculationOC,
      c.AvecFactBouclesN10 = p_AvecFactBouclesN10,
      c.AvecFactBouclesN98 = p_AvecFactBouclesN98,
      c.AvecFactBouclesNaissanceBovins = p_AvecFactBouclesNaissanceBovins,
      c.AvecFactBouclesR2 = p_AvecFactBouclesR2,
      c.AvecFactBouclesR2Conv = p_AvecFactBouclesR2Conv,
      c.AvecFactBouclesR2Elec = p_AvecFactBouclesR2Elec,
      c.AvecFactMouvements = p_AvecFactMouvements,
      c.AvecFactVeauxCPB = p_AvecFactVeauxCPB,
      c.AvecForfaitCvoBovins = p_AvecForfaitCvoBovins,
      c.AvecForfaitCvoOC = p_AvecForfaitCvoOC,
      c.AvecForfaitElevageBovin = p_AvecForfaitElevageBovin,
      c.AvecForfaitElevageBovinGds = p_AvecForfaitElevageBovinGds,
      c.AvecForfaitElevageGdsOC = p_AvecForfaitElevageGdsOC,
      c.AvecForfaitElevageVolaille = p_AvecForfaitElevageVolaille,
      c.AvecForfaitOC = p_AvecForfaitOC,
      c.AvecNewForfaitCvoOC = p_AvecNewForfaitCvoOC,
      c.AvecNombreBovins = p_AvecNombreBovins,
      c.AvecPartAsda = p_AvecPartAsda,
      c.AvecPartAsdaJaune = p_AvecPartAsdaJaune,
      c.AvecPartAsdaVerte = p_AvecPartAsdaVerte,
      c.AvecPartAsdaVerteJaune = p_AvecPartAsdaVerteJaune,
      c.AvecPartCaisseCoupDur = p_AvecPartCaisseCoupDur,
      c.AvecPartCaisseSolidarite = p_AvecPartCaisseSolidarite,
      c.AvecPartEde = p_AvecPartEde,
      c.AvecPartFdsea = p_AvecPartFdsea,
      c.AvecPartFmse = p_AvecPartFmse,
      c.AvecPartFmseOC = p_AvecPartFmseOC,
      c.AvecPartGds = p_AvecPartGds,
      c.AvecPartGdsAsdaRech = p_AvecPartGdsAsdaRech,
      c.AvecPartGdsOC = p_AvecPartGdsOC,
      c.AvecRemboursementN98 = p_AvecRemboursementN98,
      c.AvecRemise = p_AvecRemise,
      c.AvecRemiseNotifElectronique = p_AvecRemiseNotifElectronique,
      c.EstAbonneEstElevageBovin = p_EstAbonneEstElevageBovin,
      c.EstAbonneEstElevageOvin = p_EstAbonneEstElevageOvin,
      c.EstAbonneFtp = p_EstAbonneFtp,
      c.EstAbonneSiteNeutreBovin = p_EstAbonneSiteNeutreBovin,
      c.EstAbonneSiteNeutreOvin = p_EstAbonneSiteNeutreOvin,
      c.CaprinsEngraissesAnneePassee = p_CaprinsEngraissesAnneePassee,
      c.CaprinsLaitNesAnneePassee = p_CaprinsLaitNesAnneePassee,
      c.CaprinsLaitReproducteurs = p_CaprinsLaitReproducteurs,
      c.CaprinsViandeNesAnneePassee = p_CaprinsViandeNesAnneePassee,
      c.CaprinsViandeReproducteurs = p_CaprinsViandeReproducteurs,
      c.OvinsEngraissesAnneePassee = p_OvinsEngraissesAnneePassee,
      c.OvinsLaitNesAnneePassee = p_OvinsLaitNesAnneePassee,
      c.OvinsLaitReproducteurs = p_OvinsLaitReproducteurs,
      c.OvinsViandeNesAnneePassee = p_OvinsViandeNesAnneePassee,
      c.OvinsViandeReproducteurs = p_OvinsViandeReproducteurs,
      c.NombreBouclesN10Fdx = p_NombreBouclesN10Fdx,
      c.NombreBouclesN10Hdx = p_NombreBouclesN10Hdx,
      c.NombreBouclesN98 = p_NombreBouclesN98,
      c.NombreBouclesR2Conv = p_NombreBouclesR2Conv,
      c.NombreBouclesR2Fdx = p_NombreBouclesR2Fdx,
      c.NombreBouclesR2Hdx = p_NombreBouclesR2Hdx,
      c.NombreBovins = p_NombreBovins,
      c.NombreCaisseCoupDurVolaille = p_NombreCaisseCoupDurVolaille,
      c.NombreDocumentCirculationOC = p_NombreDocumentCirculationOC,
      c.NombreMouvementElectronique = p_NombreMouvementElectronique,
      c.NombreMouvementIgnore = p_NombreMouvementIgnore,
      c.NombreMouvementPapier = p_NombreMouvementPapier,
      c.NombrePagesLivreBovins = p_NombrePagesLivreBovins,
      c.NombreTotalN98 = p_NombreTotalN98,
      c.NombreVeauxCPB = p_NombreVeauxCPB,
      c.QuantiteRemise = p_QuantiteRemise,
      c.UbeAutreBovins = p_UbeAutreBovins,
      c.UbeVache = p_UbeVache,
      c.Categorie = p_Categorie,
      c.CodeOrganismePrestation = p_CodeOrganismePrestation,
      c.Commentaire = p_Commentaire,
      c.ModeNombreBovins = p_ModeNombreBovins,
      c.SecteurCL = p_SecteurCL,
      c.TypeFacture = p_TypeFacture,
      c.FactureAnnule = p_FactureAnnule,
      c.FactureDestinataire1 = p_FactureDestinataire1,
      c.FactureDestinataire2 = p_FactureDestinataire2,
      c.FactureComplementAdresse = p_FactureComplementAdresse,
      c.FactureAdresseVoie = p_FactureAdresseVoie,
      c.FactureDistributionSpeciale = p_FactureDistributionSpeciale,
      c.FactureCodePostal = p_FactureCodePostal,
      c.FactureCommune = p_FactureCommune,
      c.FacturePays = p_FacturePays,
      c.DateEditionLivreBovin = p_DateEditionLivreBovin,
      c.DateMinimumAboNotifBovin = p_DateMinimumAboNotifBovin,
      c.DateValeur = p_DateValeur
    WHERE c.IdCotisation = p_IdCotisation;
  ELSEIF p_MODE = 'D' THEN
    DELETE FROM ede.COT_COTISATION_ARTICLE WHERE IdCotisation = p_IdCotisation;
    DELETE FROM ede.COT_COTISATION WHERE IdCotisation = p_IdCotisation;
  END IF;
END //

CREATE OR REPLACE PROCEDURE ede.Action_COT_COTISATION_ARTICLE(IN p_IdCotisation INT, IN p_CdModeDecompte VARCHAR(4),
  IN p_NombreElement DECIMAL(12,3), IN p_Selectionne TINYINT(1), IN p_TauxRemise DECIMAL(5,2))
BEGIN
  INSERT INTO ede.COT_COTISATION_ARTICLE (IdCotisation, CdModeDecompte, NombreElement, Selectionne, TauxRemise)
  VALUES (p_IdCotisation, p_CdModeDecompte, p_NombreElement, p_Selectionne, p_TauxRemise)
  ON DUPLICATE KEY UPDATE NombreElement = p_NombreElement, Selectionne = p_Selectionne, TauxRemise = p_TauxRemise;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_COT_COTISATION_ARTICLE(IN p_IdCotisation INT)
BEGIN
  SELECT * FROM ede.COT_COTISATION_ARTICLE a WHERE a.IdCotisation = p_IdCotisation;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getCount_COT_PRELEVEMENT_AUTO_Actif(IN p_NumeroTiers CHAR(8), IN p_CdOrganisme CHAR(5), IN p_DtValeur DATE)
BEGIN
  SELECT COUNT(*) FROM ede.COT_PRELEVEMENT_AUTO m
  WHERE m.NumeroTiers = p_NumeroTiers AND m.CdOrganisme = p_CdOrganisme
    AND m.DtDebut <= p_DtValeur AND (m.DtFin IS NULL OR m.DtFin >= p_DtValeur);
END //

DELIMITER ;

-- What the yearly extraction reads about the herds.

DROP TABLE IF EXISTS ede.CHEPTEL_INFO;
CREATE TABLE ede.CHEPTEL_INFO (
  CpCheptel CHAR(2) NOT NULL,
  NumCheptel CHAR(8) NOT NULL,
  TypeExploitation CHAR(2) NOT NULL,
  EstAdherantCL TINYINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (CpCheptel, NumCheptel)
);

DROP TABLE IF EXISTS ede.CHEPTEL_UNITE_LAITIERE;
CREATE TABLE ede.CHEPTEL_UNITE_LAITIERE (
  CpCheptel CHAR(2) NOT NULL,
  NumCheptel CHAR(8) NOT NULL,
  NumSecteur CHAR(3) NOT NULL,
  DtDebut DATE NOT NULL,
  DtFin DATE NULL,
  PRIMARY KEY (CpCheptel, NumCheptel, DtDebut)
);

DROP TABLE IF EXISTS ede.CHEPTEL_ADRESSE_COURRIER;
CREATE TABLE ede.CHEPTEL_ADRESSE_COURRIER (
  CpCheptel CHAR(2) NOT NULL,
  NumCheptel CHAR(8) NOT NULL,
  Destinataire1 VARCHAR(50) NOT NULL DEFAULT '',
  Destinataire2 VARCHAR(50) NOT NULL DEFAULT '',
  ComplementAdresse VARCHAR(50) NOT NULL DEFAULT '',
  AdresseVoie VARCHAR(50) NOT NULL DEFAULT '',
  DistributionSpeciale VARCHAR(50) NOT NULL DEFAULT '',
  CodePostal VARCHAR(10) NOT NULL DEFAULT '',
  Commune VARCHAR(50) NOT NULL DEFAULT '',
  Pays VARCHAR(50) NOT NULL DEFAULT '',
  PRIMARY KEY (CpCheptel, NumCheptel)
);

DROP TABLE IF EXISTS ede.HISTO_ARSOE_EDIT;
CREATE TABLE ede.HISTO_ARSOE_EDIT (
  CpCheptel CHAR(2) NOT NULL,
  NumCheptel CHAR(8) NOT NULL,
  CdTypeEdition VARCHAR(4) NOT NULL,
  CdAnnee SMALLINT NOT NULL,
  DtHeureEdition DATETIME NOT NULL,
  NbPages INT NOT NULL DEFAULT 0,
  NbBovinsValide INT NOT NULL DEFAULT 0,
  EstProvisoire TINYINT(1) NOT NULL DEFAULT 0,
  KEY (CpCheptel, NumCheptel)
);

DROP TABLE IF EXISTS ede.STAT_TYPE_NOTIF;
CREATE TABLE ede.STAT_TYPE_NOTIF (
  CpCheptel CHAR(2) NOT NULL,
  NumCheptel CHAR(8) NOT NULL,
  CdAnnee SMALLINT NOT NULL,
  NbElectronique INT NOT NULL DEFAULT 0,
  NbIgnore INT NOT NULL DEFAULT 0,
  NbPapier INT NOT NULL DEFAULT 0,
  PRIMARY KEY (CpCheptel, NumCheptel, CdAnnee)
);

DROP TABLE IF EXISTS ede.ABO_NOTIF_ELEC;
CREATE TABLE ede.ABO_NOTIF_ELEC (
  CpCheptel CHAR(2) NOT NULL,
  NumCheptel CHAR(8) NOT NULL,
  CdService CHAR(3) NOT NULL,
  DtDebut DATE NOT NULL,
  DtFin DATE NULL,
  PRIMARY KEY (CpCheptel, NumCheptel, CdService, DtDebut)
);

DROP TABLE IF EXISTS ede.CONTRAT_CPB;
CREATE TABLE ede.CONTRAT_CPB (
  CpCheptel CHAR(2) NOT NULL,
  NumCheptel CHAR(8) NOT NULL,
  DtDebut DATE NOT NULL,
  DtFin DATE NULL,
  PRIMARY KEY (CpCheptel, NumCheptel, DtDebut)
);

DROP TABLE IF EXISTS ede.CPB_VEAU;
CREATE TABLE ede.CPB_VEAU (
  CpCheptel CHAR(2) NOT NULL,
  NumCheptel CHAR(8) NOT NULL,
  CpBovin CHAR(2) NOT NULL,
  NumBovin VARCHAR(12) NOT NULL,
  PRIMARY KEY (CpCheptel, NumCheptel, CpBovin, NumBovin)
);

DROP TABLE IF EXISTS ede.RECENSEMENT_OC;
CREATE TABLE ede.RECENSEMENT_OC (
  CpCheptel CHAR(2) NOT NULL,
  NumCheptel CHAR(8) NOT NULL,
  CdAnnee SMALLINT NOT NULL,
  OvinsLaitRepro INT NOT NULL DEFAULT 0,
  OvinsViandeRepro INT NOT NULL DEFAULT 0,
  OvinsLaitAnneePassee INT NOT NULL DEFAULT 0,
  OvinsViandeAnneePassee INT NOT NULL DEFAULT 0,
  OvinsEngraisses INT NOT NULL DEFAULT 0,
  CaprinsLaitRepro INT NOT NULL DEFAULT 0,
  CaprinsViandeRepro INT NOT NULL DEFAULT 0,
  CaprinsLaitAnneePassee INT NOT NULL DEFAULT 0,
  CaprinsViandeAnneePassee INT NOT NULL DEFAULT 0,
  CaprinsEngraisses INT NOT NULL DEFAULT 0,
  PRIMARY KEY (CpCheptel, NumCheptel, CdAnnee)
);

DROP TABLE IF EXISTS ede.DOC_CIRC_OC;
CREATE TABLE ede.DOC_CIRC_OC (
  CpCheptel CHAR(2) NOT NULL,
  NumCheptel CHAR(8) NOT NULL,
  DtDocument DATE NOT NULL,
  CdTypeDocument CHAR(1) NOT NULL,
  KEY (CpCheptel, NumCheptel)
);

DROP TABLE IF EXISTS ede.SUIVI_APCA;
CREATE TABLE ede.SUIVI_APCA (
  CpCheptel CHAR(2) NOT NULL,
  NumCheptel CHAR(8) NOT NULL,
  Periode CHAR(6) NOT NULL,
  CdCritere VARCHAR(10) NOT NULL,
  Valeur DECIMAL(10,2) NOT NULL,
  KEY (Periode, CdCritere)
);

DROP TABLE IF EXISTS ede.CVO_LISTE_VOLAILLE;
CREATE TABLE ede.CVO_LISTE_VOLAILLE (
  CpCheptel CHAR(2) NOT NULL,
  NumCheptel CHAR(8) NOT NULL,
  DtMiseEnPlace DATE NOT NULL,
  CdCategorie VARCHAR(10) NOT NULL,
  Quantite INT NOT NULL,
  KEY (CpCheptel, NumCheptel)
);

DROP TABLE IF EXISTS ref.CVO_CATEGORIE_VOLAILLE;
CREATE TABLE ref.CVO_CATEGORIE_VOLAILLE (
  CdCategorie VARCHAR(10) NOT NULL PRIMARY KEY,
  Famille VARCHAR(50) NOT NULL,
  CaisseCoupDur TINYINT(1) NOT NULL DEFAULT 0
);

DROP TABLE IF EXISTS dbo.ORGANISME_OPTIONS_COMPTA;
CREATE TABLE dbo.ORGANISME_OPTIONS_COMPTA (
  CdOrganisme CHAR(5) NOT NULL,
  DtDebut DATE NOT NULL,
  UsesOctagri TINYINT(1) NOT NULL DEFAULT 0,
  PRIMARY KEY (CdOrganisme, DtDebut)
);

DELIMITER //

CREATE OR REPLACE PROCEDURE ede.sp_get_CHEPTEL_INFO(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8))
BEGIN
  SELECT * FROM ede.CHEPTEL_INFO i WHERE i.CpCheptel = p_CpCheptel AND i.NumCheptel = p_NumCheptel;
END //

CREATE OR REPLACE PROCEDURE ede.sp_get_CHEPTEL_UNITE_LAITIERE_Active(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8), IN p_DtRech DATE)
BEGIN
  SELECT * FROM ede.CHEPTEL_UNITE_LAITIERE u
  WHERE u.CpCheptel = p_CpCheptel AND u.NumCheptel = p_NumCheptel AND u.DtDebut <= p_DtRech AND (u.DtFin IS NULL OR u.DtFin >= p_DtRech)
  ORDER BY u.DtDebut DESC LIMIT 1;
END //

CREATE OR REPLACE PROCEDURE ede.sp_get_CHEPTEL_ADRESSE_COURRIER(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8))
BEGIN
  SELECT * FROM ede.CHEPTEL_ADRESSE_COURRIER a WHERE a.CpCheptel = p_CpCheptel AND a.NumCheptel = p_NumCheptel;
END //

CREATE OR REPLACE PROCEDURE ede.sp_get_HISTO_ARSOE_EDIT_LastLivreBovin(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8), IN p_CdAnnee SMALLINT, IN p_AvecProvisoires TINYINT(1))
BEGIN
  SELECT * FROM ede.HISTO_ARSOE_EDIT h
  WHERE h.CpCheptel = p_CpCheptel AND h.NumCheptel = p_NumCheptel AND h.CdTypeEdition = 'LB' AND h.CdAnnee = p_CdAnnee
    AND (p_AvecProvisoires = 1 OR h.EstProvisoire = 0)
  ORDER BY h.DtHeureEdition DESC LIMIT 1;
END //

CREATE OR REPLACE PROCEDURE ede.sp_get_STAT_TYPE_NOTIF(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8), IN p_CdAnnee SMALLINT)
BEGIN
  SELECT * FROM ede.STAT_TYPE_NOTIF s WHERE s.CpCheptel = p_CpCheptel AND s.NumCheptel = p_NumCheptel AND s.CdAnnee = p_CdAnnee;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_ABO_NOTIF_ELEC_Actif(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8), IN p_DtRech DATE)
BEGIN
  SELECT * FROM ede.ABO_NOTIF_ELEC a
  WHERE a.CpCheptel = p_CpCheptel AND a.NumCheptel = p_NumCheptel AND a.DtDebut <= p_DtRech AND (a.DtFin IS NULL OR a.DtFin >= p_DtRech);
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_CONTRAT_CPB_Actif(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8), IN p_DtRech DATE)
BEGIN
  SELECT * FROM ede.CONTRAT_CPB k
  WHERE k.CpCheptel = p_CpCheptel AND k.NumCheptel = p_NumCheptel AND k.DtDebut <= p_DtRech AND (k.DtFin IS NULL OR k.DtFin >= p_DtRech);
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_BOVIN_VeauxCpb(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8), IN p_CdAnnee SMALLINT)
BEGIN
  SELECT b.* FROM ede.CPB_VEAU v JOIN ede.BOVIN b ON b.CpBovin = v.CpBovin AND b.NumBovin = v.NumBovin
  WHERE v.CpCheptel = p_CpCheptel AND v.NumCheptel = p_NumCheptel AND YEAR(b.DtNaissance) = p_CdAnnee;
END //

CREATE OR REPLACE PROCEDURE ede.sp_get_RECENSEMENT_OC_MaxAnnee(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8), IN p_CdAnnee SMALLINT)
BEGIN
  SELECT * FROM ede.RECENSEMENT_OC r
  WHERE r.CpCheptel = p_CpCheptel AND r.NumCheptel = p_NumCheptel AND (p_CdAnnee IS NULL OR r.CdAnnee <= p_CdAnnee)
  ORDER BY r.CdAnnee DESC LIMIT 1;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_DOC_CIRC_OC_Periode(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8), IN p_DtDebut DATE, IN p_DtFin DATE, IN p_CdTypeDocument CHAR(1))
BEGIN
  SELECT * FROM ede.DOC_CIRC_OC d
  WHERE d.CpCheptel = p_CpCheptel AND d.NumCheptel = p_NumCheptel AND d.DtDocument BETWEEN p_DtDebut AND p_DtFin AND d.CdTypeDocument = p_CdTypeDocument;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_SUIVI_APCA_PeriodeCritere(IN p_Periode CHAR(6), IN p_CdCritere VARCHAR(10))
BEGIN
  SELECT * FROM ede.SUIVI_APCA s WHERE s.Periode = p_Periode AND s.CdCritere = p_CdCritere;
END //

-- Conventional ear tags (no electronic technology) attributed from p_DtDebut to p_DtFin, per herd and type.
CREATE OR REPLACE PROCEDURE ede.sp_getcol_BILAN_BOUCLE_BOVIN_Conv(IN p_DtDebut DATE, IN p_DtFin DATE)
BEGIN
  SELECT b.CpCheptel, b.NumCheptel, b.TypeBoucle, '' AS TypeElectronique, COUNT(*) AS NombreBoucles
  FROM ede.BOUC_BOVIN b
  WHERE b.TypeElectronique = '' AND b.DtAttribution BETWEEN p_DtDebut AND p_DtFin
  GROUP BY b.CpCheptel, b.NumCheptel, b.TypeBoucle
  ORDER BY b.CpCheptel, b.NumCheptel;
END //

-- N98 tags (classic type, conventional) of a herd ordered from p_DtDebut to p_DtFin.
CREATE OR REPLACE PROCEDURE ede.sp_getcol_BOUC_BOVIN_N98_Periode(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8), IN p_DtDebut DATE, IN p_DtFin DATE)
BEGIN
  SELECT * FROM ede.BOUC_BOVIN b
  WHERE b.CpCheptel = p_CpCheptel AND b.NumCheptel = p_NumCheptel AND b.TypeBoucle = '4' AND b.TypeElectronique = ''
    AND b.DtCommande BETWEEN p_DtDebut AND p_DtFin;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_CVO_LISTE_VOLAILLE_Cheptel(IN p_CpCheptel CHAR(2), IN p_NumCheptel CHAR(8), IN p_DtDebut DATETIME, IN p_DtFin DATETIME)
BEGIN
  SELECT l.*, k.Famille, k.CaisseCoupDur
  FROM ede.CVO_LISTE_VOLAILLE l LEFT JOIN ref.CVO_CATEGORIE_VOLAILLE k ON k.CdCategorie = l.CdCategorie
  WHERE l.CpCheptel = p_CpCheptel AND l.NumCheptel = p_NumCheptel AND l.DtMiseEnPlace BETWEEN DATE(p_DtDebut) AND DATE(p_DtFin);
END //

CREATE OR REPLACE PROCEDURE dbo.sp_get_ORGANISME_OPTIONS_COMPTA(IN p_CdOrganisme CHAR(5), IN p_DtRech DATE)
BEGIN
  SELECT * FROM dbo.ORGANISME_OPTIONS_COMPTA o WHERE o.CdOrganisme = p_CdOrganisme AND o.DtDebut <= p_DtRech
  ORDER BY o.DtDebut DESC LIMIT 1;
END //

-- Herds to bill for a levy type: number LIKE p_Filtre, not billed yet for the type (unless p_AllowDoublon),
-- one row per matching production period.
CREATE OR REPLACE PROCEDURE ede.sp_getcol_COT_EXTRACTION_Bovin(IN p_IdTypeCotisation INT, IN p_Filtre VARCHAR(10), IN p_AllowDoublon TINYINT(1), IN p_CdAnnee SMALLINT,
  IN p_Hcp TINYINT(1), IN p_Cpl TINYINT(1), IN p_Cpv TINYINT(1), IN p_Cplv TINYINT(1))
BEGIN
  SELECT c.* FROM ede.CHEPTEL c
  JOIN ede.CHEPTEL_PERIODE_PRODUCTION p ON p.CpCheptel = c.CpCheptel AND p.NumCheptel = c.NumCheptel AND p.Espece = 'B'
    AND YEAR(p.DtDebutProduction) <= p_CdAnnee AND (p.DtFinProduction IS NULL OR YEAR(p.DtFinProduction) >= p_CdAnnee)
  WHERE c.NumCheptel LIKE p_Filtre
    AND ((p_Hcp = 1 AND COALESCE(c.CategorieCheptelBovin, '') NOT IN ('CPL', 'CPV', 'CPLV'))
      OR (p_Cpl = 1 AND c.CategorieCheptelBovin = 'CPL') OR (p_Cpv = 1 AND c.CategorieCheptelBovin = 'CPV')
      OR (p_Cplv = 1 AND c.CategorieCheptelBovin = 'CPLV'))
    AND (p_AllowDoublon = 1 OR NOT EXISTS (SELECT 1 FROM ede.COT_COTISATION k WHERE k.IdTypeCotisation = p_IdTypeCotisation
      AND k.CdPays = c.CpCheptel AND k.NumeroTiers = c.NumCheptel AND k.FactureAnnule = 0))
  ORDER BY c.NumCheptel;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_COT_EXTRACTION_OvinCaprin(IN p_IdTypeCotisation INT, IN p_Filtre VARCHAR(10), IN p_AllowDoublon TINYINT(1), IN p_DtRech DATE)
BEGIN
  SELECT c.* FROM ede.CHEPTEL c
  JOIN ede.CHEPTEL_PERIODE_PRODUCTION p ON p.CpCheptel = c.CpCheptel AND p.NumCheptel = c.NumCheptel AND p.Espece IN ('O', 'C')
    AND p.DtDebutProduction <= p_DtRech AND (p.DtFinProduction IS NULL OR p.DtFinProduction >= p_DtRech)
  WHERE c.NumCheptel LIKE p_Filtre
    AND (p_AllowDoublon = 1 OR NOT EXISTS (SELECT 1 FROM ede.COT_COTISATION k WHERE k.IdTypeCotisation = p_IdTypeCotisation
      AND k.CdPays = c.CpCheptel AND k.NumeroTiers = c.NumCheptel AND k.FactureAnnule = 0))
  ORDER BY c.NumCheptel;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_COT_EXTRACTION_Volaille(IN p_IdTypeCotisation INT, IN p_Filtre VARCHAR(10), IN p_AllowDoublon TINYINT(1), IN p_CdAnnee SMALLINT)
BEGIN
  SELECT c.* FROM ede.CHEPTEL c
  JOIN ede.CVO_LISTE_VOLAILLE l ON l.CpCheptel = c.CpCheptel AND l.NumCheptel = c.NumCheptel AND YEAR(l.DtMiseEnPlace) = p_CdAnnee
  WHERE c.NumCheptel LIKE p_Filtre
    AND (p_AllowDoublon = 1 OR NOT EXISTS (SELECT 1 FROM ede.COT_COTISATION k WHERE k.IdTypeCotisation = p_IdTypeCotisation
      AND k.CdPays = c.CpCheptel AND k.NumeroTiers = c.NumCheptel AND k.FactureAnnule = 0))
  ORDER BY c.NumCheptel;
END //

DELIMITER ;
