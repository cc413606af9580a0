-- Responsible pharmacist sign-in (StartTime) and sign-out (EndTime) at a branch.
CREATE TABLE IF NOT EXISTS tblRespPharmacist (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, BranchID INT NOT NULL, RPID VARCHAR(10) NULL, RPName VARCHAR(100) NULL, RPRegistrationNumber VARCHAR(100) NULL,
  StartTime DATETIME NULL, EndTime DATETIME NULL, Notes VARCHAR(2048) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL,
  KEY IX_tblRespPharmacist_Branch (BranchID, StartTime)
);
