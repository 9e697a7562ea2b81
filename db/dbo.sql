-- Schema dbo: organismes (the dbo checks of an area are in its own script).
-- Procedure parameters are named p_<name of the code's @parameter> (the data worker adds the prefix).
DROP TABLE IF EXISTS dbo.ORGANISME;
CREATE TABLE dbo.ORGANISME (
  CdOrganisme CHAR(5) NOT NULL PRIMARY KEY,
  LibOrganisme VARCHAR(100) NOT NULL,
  EstGds TINYINT(1) NOT NULL DEFAULT 0
);

DELIMITER //
CREATE OR REPLACE PROCEDURE dbo.sp_get_ORGANISME(IN p_CdOrganisme CHAR(5))
BEGIN
  SELECT * FROM dbo.ORGANISME WHERE CdOrganisme = p_CdOrganisme;
END //
DELIMITER ;
