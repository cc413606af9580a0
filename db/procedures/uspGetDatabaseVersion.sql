DELIMITER //
CREATE OR REPLACE PROCEDURE uspGetDatabaseVersion(OUT Version VARCHAR(10))
BEGIN
  SELECT v.Version INTO Version FROM tblDatabaseVersion v ORDER BY v.UpdatedDate DESC, v.ID DESC LIMIT 1;
END //
DELIMITER ;
