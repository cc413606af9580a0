DELIMITER //
-- The table whose LockUser column holds the locks of a RecordType.
CREATE OR REPLACE FUNCTION LedgerLockTable(RecordType VARCHAR(10)) RETURNS VARCHAR(64)
BEGIN
  RETURN CASE RecordType WHEN 'Expenses' THEN 'tblExpense' WHEN 'Income' THEN 'tblIncome' WHEN 'JobHeader' THEN 'tblJobHeader'
    WHEN 'PO' THEN 'tblPurchaseOrderHeader' WHEN 'RecurPay' THEN 'tblRecurringPayment' END;
END //

-- Locks record RecordID of RecordType (through uspLockEntityRecord, its codes mapped), or with RecordType 'Entity' the named entity of the branch, for UserID.
-- Returncode: -1 locked for UserID (also when already held by UserID), -9 held by another user (LockUser names them), 0 no such record.
CREATE OR REPLACE PROCEDURE uspLockRecord(IN BranchID INT, IN RecordType VARCHAR(10), IN RecordID INT, IN EntityName VARCHAR(50), IN UserID VARCHAR(10),
  OUT Returncode INT, OUT LockUser VARCHAR(10))
BEGIN
  DECLARE tbl VARCHAR(64) DEFAULT LedgerLockTable(RecordType);
  DECLARE rc INT;
  IF RecordType = 'Entity' THEN
    INSERT IGNORE INTO tblEntityLock (BranchID, EntityName, LockUser, LockedTime) VALUES (IFNULL(BranchID, 0), EntityName, UserID, NOW());
    SELECT l.LockUser INTO LockUser FROM tblEntityLock l WHERE l.BranchID = IFNULL(BranchID, 0) AND l.EntityName = EntityName;
    SET Returncode = IF(LockUser = UserID, -1, -9);
  ELSEIF tbl IS NULL THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'uspLockRecord: unknown record type';
  ELSE
    CALL uspLockEntityRecord(tbl, RecordID, UserID, LockUser, rc);
    SET Returncode = CASE rc WHEN 0 THEN -1 WHEN -1 THEN 0 ELSE -9 END;
  END IF;
END //

-- Releases the lock whoever holds it. Returncode: 0 released, -1 no such record.
CREATE OR REPLACE PROCEDURE uspUnLockRecord(IN BranchID INT, IN RecordType VARCHAR(10), IN RecordID INT, IN EntityName VARCHAR(50), OUT Returncode INT)
BEGIN
  DECLARE tbl VARCHAR(64) DEFAULT LedgerLockTable(RecordType);
  IF RecordType = 'Entity' THEN
    DELETE FROM tblEntityLock WHERE tblEntityLock.BranchID = IFNULL(BranchID, 0) AND tblEntityLock.EntityName = EntityName;
    SET Returncode = 0;
  ELSEIF tbl IS NULL THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'uspUnLockRecord: unknown record type';
  ELSE
    CALL uspUnLockEntityRecord(tbl, RecordID, Returncode);
  END IF;
END //
DELIMITER ;
