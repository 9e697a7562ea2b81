-- Herd management (GestionCheptel), GDS ASDA periods (Gds): tables and procedures.
-- Procedure parameters are named p_<name of the code's @parameter> (the data worker adds the prefix).
-- Periods: an open end date is NULL; a period is active at a date d when start <= d and
-- (end IS NULL or end >= d); two periods overlap when some day is active in both.

-- CFG memberships (AdhesionCfg); two loads are inline SELECTs on this table.
DROP TABLE IF EXISTS ede.CFG_ADHESION;
CREATE TABLE ede.CFG_ADHESION (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Cheptel CHAR(8) NOT NULL,
  NumCFG VARCHAR(8) NULL,
  Comptable VARCHAR(2) NULL,
  DtCloture VARCHAR(10) NULL,
  DtAdhesion DATE NOT NULL,
  DtRadiation DATE NULL,
  Commentaire VARCHAR(255) NULL,
  ConventionOK TINYINT(1) NOT NULL DEFAULT 0,
  KEY IX_CFG_ADHESION_Cheptel (Cheptel)
);

-- Complement types of an organisme (TypeComplementCheptel).
DROP TABLE IF EXISTS ref.CHEP_TYPE_COMPLEMENT;
CREATE TABLE ref.CHEP_TYPE_COMPLEMENT (
  CdOrganisme CHAR(5) NOT NULL,
  IdTypeComplement VARCHAR(10) NOT NULL,
  LibTypeComplement VARCHAR(100) NOT NULL,
  PRIMARY KEY (CdOrganisme, IdTypeComplement)
);

-- Herd complements (ComplementCheptel).
DROP TABLE IF EXISTS ede.CHEP_COMPLEMENTS;
CREATE TABLE ede.CHEP_COMPLEMENTS (
  IdComplement INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Cheptel CHAR(8) NOT NULL,
  CdOrganisme CHAR(5) NOT NULL,
  CdTypeComplement VARCHAR(10) NOT NULL,
  DtDebutValidite DATE NOT NULL,
  DtFinValidite DATE NULL,
  Observations VARCHAR(255) NULL,
  KEY IX_CHEP_COMPLEMENTS_Type (CdOrganisme, CdTypeComplement, Cheptel)
);

-- GDS ASDA periods of a herd (CheptelAsda); TypeAsda holds the colour letters V, J, R.
DROP TABLE IF EXISTS ede.GDS_CHEPTEL_ASDA;
CREATE TABLE ede.GDS_CHEPTEL_ASDA (
  IdGdsCheptelAsda INT NOT NULL AUTO_INCREMENT PRIMARY KEY,
  Cheptel CHAR(8) NOT NULL,
  DtDebut DATE NOT NULL,
  DtFin DATE NULL,
  TypeAsda VARCHAR(3) NULL,
  KEY IX_GDS_CHEPTEL_ASDA_Cheptel (Cheptel)
);

DELIMITER //

-- CFG memberships
CREATE OR REPLACE PROCEDURE ede.sp_get_CFG_ADHESION_by_ID(IN p_ID INT)
BEGIN
  SELECT a.* FROM ede.CFG_ADHESION a WHERE a.ID = p_ID;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_CFG_ADHESION_Actifs_By_DtCloture(IN p_DtCloture DATETIME)
BEGIN
  SELECT a.* FROM ede.CFG_ADHESION a
  WHERE a.DtAdhesion <= DATE(p_DtCloture) AND (a.DtRadiation IS NULL OR a.DtRadiation > DATE(p_DtCloture))
  ORDER BY a.Cheptel, a.DtAdhesion;
END //

-- Complement types
CREATE OR REPLACE PROCEDURE ref.Action_CHEP_TYPE_COMPLEMENT(IN p_MODE CHAR(1), IN p_IdTypeComplement VARCHAR(10), IN p_CdOrganisme CHAR(5), IN p_LibTypeComplement VARCHAR(100))
BEGIN
  IF p_MODE = 'I' THEN
    INSERT INTO ref.CHEP_TYPE_COMPLEMENT (CdOrganisme, IdTypeComplement, LibTypeComplement) VALUES (p_CdOrganisme, p_IdTypeComplement, p_LibTypeComplement);
  ELSEIF p_MODE = 'U' THEN
    UPDATE ref.CHEP_TYPE_COMPLEMENT t SET t.LibTypeComplement = p_LibTypeComplement
    WHERE t.CdOrganisme = p_CdOrganisme AND t.IdTypeComplement = p_IdTypeComplement;
  ELSEIF p_MODE = 'D' THEN
    DELETE FROM ref.CHEP_TYPE_COMPLEMENT WHERE CdOrganisme = p_CdOrganisme AND IdTypeComplement = p_IdTypeComplement;
  END IF;
END //

CREATE OR REPLACE PROCEDURE ref.sp_get_CHEP_TYPE_COMPLEMENT(IN p_IdTypeComplement VARCHAR(10), IN p_CdOrganisme CHAR(5))
BEGIN
  SELECT t.* FROM ref.CHEP_TYPE_COMPLEMENT t WHERE t.IdTypeComplement = p_IdTypeComplement AND t.CdOrganisme = p_CdOrganisme;
END //

CREATE OR REPLACE PROCEDURE ref.sp_getused_CHEP_TYPE_COMPLEMENT(IN p_CdOrganisme CHAR(5), IN p_CdTypeComplement VARCHAR(10))
BEGIN
  SELECT COUNT(*) FROM ede.CHEP_COMPLEMENTS c WHERE c.CdOrganisme = p_CdOrganisme AND c.CdTypeComplement = p_CdTypeComplement;
END //

CREATE OR REPLACE PROCEDURE ref.sp_getexists_CHEP_TYPE_COMPLEMENT(IN p_CdOrganisme CHAR(5), IN p_IdTypeComplement VARCHAR(10))
BEGIN
  SELECT COUNT(*) FROM ref.CHEP_TYPE_COMPLEMENT t WHERE t.CdOrganisme = p_CdOrganisme AND t.IdTypeComplement = p_IdTypeComplement;
END //

CREATE OR REPLACE PROCEDURE ref.sp_getcol_CHEP_TYPE_COMPLEMENT_All()
BEGIN
  SELECT t.* FROM ref.CHEP_TYPE_COMPLEMENT t ORDER BY t.CdOrganisme, t.IdTypeComplement;
END //

CREATE OR REPLACE PROCEDURE ref.sp_getcol_CHEP_TYPE_COMPLEMENT_Organisme(IN p_CdOrganisme CHAR(5))
BEGIN
  SELECT t.* FROM ref.CHEP_TYPE_COMPLEMENT t WHERE t.CdOrganisme = p_CdOrganisme ORDER BY t.IdTypeComplement;
END //

-- Herd complements
CREATE OR REPLACE PROCEDURE ede.Action_CHEP_COMPLEMENTS(IN p_MODE CHAR(1), IN p_IdComplement INT, IN p_Cheptel CHAR(8), IN p_CdOrganisme CHAR(5), IN p_CdTypeComplement VARCHAR(10),
                                                        IN p_DtDebutValidite DATETIME, IN p_DtFinValidite DATETIME, IN p_Observations VARCHAR(255))
BEGIN
  IF p_MODE = 'I' THEN
    INSERT INTO ede.CHEP_COMPLEMENTS (Cheptel, CdOrganisme, CdTypeComplement, DtDebutValidite, DtFinValidite, Observations)
    VALUES (p_Cheptel, p_CdOrganisme, p_CdTypeComplement, DATE(p_DtDebutValidite), DATE(p_DtFinValidite), p_Observations);
    SELECT LAST_INSERT_ID();
  ELSEIF p_MODE = 'U' THEN
    UPDATE ede.CHEP_COMPLEMENTS c SET c.Cheptel = p_Cheptel, c.CdOrganisme = p_CdOrganisme, c.CdTypeComplement = p_CdTypeComplement,
      c.DtDebutValidite = DATE(p_DtDebutValidite), c.DtFinValidite = DATE(p_DtFinValidite), c.Observations = p_Observations
    WHERE c.IdComplement = p_IdComplement;
  ELSEIF p_MODE = 'D' THEN
    DELETE FROM ede.CHEP_COMPLEMENTS WHERE IdComplement = p_IdComplement;
  END IF;
END //

CREATE OR REPLACE PROCEDURE ede.sp_get_CHEP_COMPLEMENTS_Id(IN p_IdComplement INT)
BEGIN
  SELECT c.* FROM ede.CHEP_COMPLEMENTS c WHERE c.IdComplement = p_IdComplement;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_CHEP_COMPLEMENTS(IN p_OnlyActif BIT)
BEGIN
  SELECT c.* FROM ede.CHEP_COMPLEMENTS c WHERE p_OnlyActif = 0 OR c.DtFinValidite IS NULL
  ORDER BY c.Cheptel, c.CdOrganisme, c.CdTypeComplement, c.DtDebutValidite;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_CHEP_COMPLEMENTS_Cheptel(IN p_Cheptel CHAR(8))
BEGIN
  SELECT c.* FROM ede.CHEP_COMPLEMENTS c WHERE c.Cheptel = p_Cheptel
  ORDER BY c.CdOrganisme, c.CdTypeComplement, c.DtDebutValidite;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_CHEP_COMPLEMENTS_OrgaTypeDt(IN p_CdOrganisme CHAR(5), IN p_CdTypeComplement VARCHAR(10), IN p_DtRecherche DATE)
BEGIN
  SELECT c.* FROM ede.CHEP_COMPLEMENTS c
  WHERE c.CdOrganisme = p_CdOrganisme AND c.CdTypeComplement = p_CdTypeComplement
    AND c.DtDebutValidite <= p_DtRecherche AND (c.DtFinValidite IS NULL OR c.DtFinValidite >= p_DtRecherche)
  ORDER BY c.Cheptel;
END //

CREATE OR REPLACE PROCEDURE ede.sp_get_CHEP_COMPLEMENTS_CheptelOrgaTypeDt(IN p_Cheptel CHAR(8), IN p_CdOrganisme CHAR(5), IN p_CdTypeComplement VARCHAR(10), IN p_DtRecherche DATETIME)
BEGIN
  SELECT c.* FROM ede.CHEP_COMPLEMENTS c
  WHERE c.Cheptel = p_Cheptel AND c.CdOrganisme = p_CdOrganisme AND c.CdTypeComplement = p_CdTypeComplement
    AND c.DtDebutValidite <= DATE(p_DtRecherche) AND (c.DtFinValidite IS NULL OR c.DtFinValidite >= DATE(p_DtRecherche));
END //

CREATE OR REPLACE PROCEDURE ede.sp_getCount_CHEP_COMPLEMENTS_CheptelOrgaTypeDt(IN p_Cheptel CHAR(8), IN p_CdOrganisme CHAR(5), IN p_CdTypeComplement VARCHAR(10), IN p_DtRecherche DATE)
BEGIN
  SELECT COUNT(*) FROM ede.CHEP_COMPLEMENTS c
  WHERE c.Cheptel = p_Cheptel AND c.CdOrganisme = p_CdOrganisme AND c.CdTypeComplement = p_CdTypeComplement
    AND c.DtDebutValidite <= p_DtRecherche AND (c.DtFinValidite IS NULL OR c.DtFinValidite >= p_DtRecherche);
END //

CREATE OR REPLACE PROCEDURE ede.sp_getchevauchement_CHEP_COMPLEMENTS(IN p_IdComplement INT, IN p_Cheptel CHAR(8), IN p_CdOrganisme CHAR(5), IN p_CdTypeComplement VARCHAR(10),
                                                                     IN p_DtDebutValidite DATETIME, IN p_DtFinValidite DATETIME)
BEGIN
  SELECT COUNT(*) FROM ede.CHEP_COMPLEMENTS c
  WHERE c.IdComplement <> p_IdComplement AND c.Cheptel = p_Cheptel AND c.CdOrganisme = p_CdOrganisme AND c.CdTypeComplement = p_CdTypeComplement
    AND c.DtDebutValidite <= COALESCE(DATE(p_DtFinValidite), '9999-12-31')
    AND DATE(p_DtDebutValidite) <= COALESCE(c.DtFinValidite, '9999-12-31');
END //

-- GDS ASDA periods
CREATE OR REPLACE PROCEDURE ede.Action_GDS_CHEPTEL_ASDA(IN p_MODE CHAR(1), IN p_IdGdsCheptelAsda INT, IN p_Cheptel CHAR(8), IN p_DtDebut DATE, IN p_DtFin DATE, IN p_TypeAsda VARCHAR(3))
BEGIN
  IF p_MODE = 'I' THEN
    INSERT INTO ede.GDS_CHEPTEL_ASDA (Cheptel, DtDebut, DtFin, TypeAsda) VALUES (p_Cheptel, p_DtDebut, p_DtFin, p_TypeAsda);
    SELECT LAST_INSERT_ID();
  ELSEIF p_MODE = 'U' THEN
    UPDATE ede.GDS_CHEPTEL_ASDA a SET a.Cheptel = p_Cheptel, a.DtDebut = p_DtDebut, a.DtFin = p_DtFin, a.TypeAsda = p_TypeAsda
    WHERE a.IdGdsCheptelAsda = p_IdGdsCheptelAsda;
  ELSEIF p_MODE = 'D' THEN
    DELETE FROM ede.GDS_CHEPTEL_ASDA WHERE IdGdsCheptelAsda = p_IdGdsCheptelAsda;
  END IF;
END //

CREATE OR REPLACE PROCEDURE ede.sp_get_GDS_CHEPTEL_ASDA_Id(IN p_IdGdsCheptelAsda INT)
BEGIN
  SELECT a.* FROM ede.GDS_CHEPTEL_ASDA a WHERE a.IdGdsCheptelAsda = p_IdGdsCheptelAsda;
END //

CREATE OR REPLACE PROCEDURE ede.sp_get_GDS_CHEPTEL_ASDA_CheptelDtRech(IN p_Cheptel CHAR(8), IN p_DtRech DATE)
BEGIN
  SELECT a.* FROM ede.GDS_CHEPTEL_ASDA a
  WHERE a.Cheptel = p_Cheptel AND a.DtDebut <= p_DtRech AND (a.DtFin IS NULL OR a.DtFin >= p_DtRech);
END //

CREATE OR REPLACE PROCEDURE ede.sp_getchevauchement_GDS_CHEPTEL_ASDA(IN p_IdGdsCheptelAsda INT, IN p_Cheptel CHAR(8), IN p_DtDebut DATE, IN p_DtFin DATE)
BEGIN
  SELECT COUNT(*) FROM ede.GDS_CHEPTEL_ASDA a
  WHERE a.IdGdsCheptelAsda <> p_IdGdsCheptelAsda AND a.Cheptel = p_Cheptel
    AND a.DtDebut <= COALESCE(p_DtFin, '9999-12-31') AND p_DtDebut <= COALESCE(a.DtFin, '9999-12-31');
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_GDS_CHEPTEL_ASDA(IN p_OnlyActif BIT)
BEGIN
  SELECT a.* FROM ede.GDS_CHEPTEL_ASDA a WHERE p_OnlyActif = 0 OR a.DtFin IS NULL ORDER BY a.Cheptel, a.DtDebut;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_GDS_CHEPTEL_ASDA_Cheptel(IN p_Cheptel CHAR(8))
BEGIN
  SELECT a.* FROM ede.GDS_CHEPTEL_ASDA a WHERE a.Cheptel = p_Cheptel ORDER BY a.DtDebut;
END //

CREATE OR REPLACE PROCEDURE ede.sp_getcol_GDS_CHEPTEL_ASDA_TypeAsdaDtRech(IN p_TypeAsda VARCHAR(3), IN p_DtRech DATE)
BEGIN
  SELECT a.* FROM ede.GDS_CHEPTEL_ASDA a
  WHERE INSTR(a.TypeAsda, p_TypeAsda) > 0 AND a.DtDebut <= p_DtRech AND (a.DtFin IS NULL OR a.DtFin >= p_DtRech)
  ORDER BY a.Cheptel;
END //

DELIMITER ;
