-- Equipment assets keyed by the caller's ID.
CREATE TABLE IF NOT EXISTS tblEquipment (
  ID VARCHAR(20) NOT NULL PRIMARY KEY, Status VARCHAR(10) NULL, EquipmentType VARCHAR(25) NULL, Make VARCHAR(50) NULL, Model VARCHAR(50) NULL,
  Description VARCHAR(250) NULL, Notes VARCHAR(2048) NULL, PurchaseType VARCHAR(20) NULL, PurchasePrice DECIMAL(19,4) NULL, PurchaseDate DATETIME NULL,
  PurchaseNotes VARCHAR(2048) NULL, SalePrice DECIMAL(19,4) NULL, SaleDate DATETIME NULL, SaleNotes VARCHAR(2048) NULL, CurrentValue DECIMAL(19,4) NULL,
  ValuationDate DATETIME NULL, SerialNumber VARCHAR(50) NULL, DateTested DATETIME NULL, DateTestDue DATETIME NULL, TestingNotes VARCHAR(2048) NULL,
  Photo LONGBLOB NULL, BranchID INT NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, DepreciationType CHAR(1) NULL,
  DepreciationRate DECIMAL(9,4) NULL, Quantity INT NULL, `Condition` VARCHAR(250) NULL
);
