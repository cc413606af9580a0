-- Locks record ID of entity (table) EntityName for UserID. ReturnValue: 0 = locked for this user, -9 = another user holds it (LockUser), -1 = no such record.
DROP PROCEDURE IF EXISTS uspLockEntityRecord;
DELIMITER //
CREATE PROCEDURE uspLockEntityRecord(IN EntityName VARCHAR(50), IN ID INT, IN UserID VARCHAR(50), OUT LockUser VARCHAR(50), OUT ReturnValue INT)
BEGIN
  DECLARE tbl VARCHAR(64) DEFAULT NULL;
  SELECT c.TABLE_NAME INTO tbl FROM information_schema.COLUMNS c
    WHERE c.TABLE_SCHEMA = DATABASE() AND c.TABLE_NAME = EntityName AND c.COLUMN_NAME = 'LockUser' LIMIT 1;
  IF tbl IS NULL THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'uspLockEntityRecord: unknown entity';
  END IF;
  SET @lerID = ID, @lerUser = UserID, @lerCount = 0, @lerHolder = NULL;
  SET @lerSql = CONCAT('UPDATE `', tbl, '` SET LockUser = ? WHERE ID = ? AND (LockUser IS NULL OR LockUser = '''' OR LockUser = ?)');
  PREPARE lerStmt FROM @lerSql;
  EXECUTE lerStmt USING @lerUser, @lerID, @lerUser;
  DEALLOCATE PREPARE lerStmt;
  SET @lerSql = CONCAT('SELECT COUNT(*), MAX(LockUser) INTO @lerCount, @lerHolder FROM `', tbl, '` WHERE ID = ?');
  PREPARE lerStmt FROM @lerSql;
  EXECUTE lerStmt USING @lerID;
  DEALLOCATE PREPARE lerStmt;
  SET LockUser = @lerHolder;
  SET ReturnValue = CASE WHEN @lerCount = 0 THEN -1 WHEN @lerHolder = UserID THEN 0 ELSE -9 END;
END //
DELIMITER ;
