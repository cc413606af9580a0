-- Enhanced services counts and a fridge temperature reading of a branch; RPRecordID ties the row saved with a responsible pharmacist record.
CREATE TABLE IF NOT EXISTS tblPharmacistEnhancedServices (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, BranchID INT NULL, StaffID VARCHAR(10) NULL, TimeStamp DATETIME NULL, MURCount INT NULL, AURPremiseCount INT NULL,
  AURHomeCount INT NULL, NMSCount INT NULL, TimeOfReading DATETIME NULL, MinTemp DECIMAL(5,2) NULL, MaxTemp DECIMAL(5,2) NULL, TempNotes VARCHAR(1024) NULL,
  RPRecordID INT NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, KEY IX_tblPharmacistEnhancedServices_Branch (BranchID, TimeStamp),
  KEY IX_tblPharmacistEnhancedServices_RP (RPRecordID)
);
