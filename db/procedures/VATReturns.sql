DELIMITER //
-- Entries up to the end of the latest locked VAT return are closed to edits; NULL when none is locked.
CREATE OR REPLACE PROCEDURE uspGetLockedDate(OUT LockedDate DATETIME)
BEGIN
  SELECT MAX(v.EndDate) INTO LockedDate FROM tblVATReturn v WHERE v.Locked = 1;
END //
DELIMITER ;
