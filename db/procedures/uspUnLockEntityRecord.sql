-- Clears the lock of record ID of entity (table) EntityName. ReturnValue: 0 = done, -1 = no such record.
DROP PROCEDURE IF EXISTS uspUnLockEntityRecord;
DELIMITER //
CREATE PROCEDURE uspUnLockEntityRecord(IN EntityName VARCHAR(50), IN ID INT, OUT ReturnValue INT)
BEGIN
  DECLARE tbl VARCHAR(64) DEFAULT NULL;
  SELECT c.TABLE_NAME INTO tbl FROM information_schema.COLUMNS c
    WHERE c.TABLE_SCHEMA = DATABASE() AND c.TABLE_NAME = EntityName AND c.COLUMN_NAME = 'LockUser' LIMIT 1;
  IF tbl IS NULL THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'uspUnLockEntityRecord: unknown entity';
  END IF;
  SET @uerID = ID, @uerCount = 0;
  SET @uerSql = CONCAT('UPDATE `', tbl, '` SET LockUser = NULL WHERE ID = ?');
  PREPARE uerStmt FROM @uerSql;
  EXECUTE uerStmt USING @uerID;
  DEALLOCATE PREPARE uerStmt;
  SET @uerSql = CONCAT('SELECT COUNT(*) INTO @uerCount FROM `', tbl, '` WHERE ID = ?');
  PREPARE uerStmt FROM @uerSql;
  EXECUTE uerStmt USING @uerID;
  DEALLOCATE PREPARE uerStmt;
  SET ReturnValue = IF(@uerCount = 0, -1, 0);
END //
DELIMITER ;
