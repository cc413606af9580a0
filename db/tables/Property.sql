-- Let properties; ParentID links a unit to its building, LockUser is the inline-SQL lock of _Property.TryLock.
CREATE TABLE IF NOT EXISTS tblProperty (
  ID INT AUTO_INCREMENT PRIMARY KEY, ParentID INT NULL, Status VARCHAR(10) NULL, BranchID INT NULL, BuildingType VARCHAR(25) NULL,
  NickName VARCHAR(250) NULL, Description VARCHAR(2048) NULL, MarketingDescription VARCHAR(2048) NULL, Size VARCHAR(250) NULL,
  AddressLine1 VARCHAR(30) NULL, AddressLine2 VARCHAR(30) NULL, AddressLine3 VARCHAR(30) NULL, AddressLine4 VARCHAR(30) NULL, AddressLine5 VARCHAR(30) NULL,
  Postcode VARCHAR(8) NULL, Latitude DECIMAL(9,6) NULL, Longtitude DECIMAL(9,6) NULL, Notes TEXT NULL, AccessInformation VARCHAR(2048) NULL,
  YearBuilt INT NULL, Garages SMALLINT NULL, ParkingSpaces SMALLINT NULL, SmokeAlarms SMALLINT NULL, HouseAlarm TINYINT(1) NOT NULL DEFAULT 0,
  LandlordID VARCHAR(10) NULL, CurrentValue DECIMAL(19,4) NULL, ValuationDate DATETIME NULL, ValuationNotes VARCHAR(2048) NULL,
  PurchaseType VARCHAR(20) NULL, PurchasePrice DECIMAL(19,4) NULL, PurchaseDate DATETIME NULL, PurchaseNotes VARCHAR(2048) NULL,
  SalePrice DECIMAL(19,4) NULL, SaleDate DATETIME NULL, SaleNotes VARCHAR(2048) NULL, LeaseStart DATETIME NULL, LeaseEnd DATETIME NULL,
  LeaseNotes VARCHAR(2048) NULL, TemplateType CHAR(1) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL, LockUser VARCHAR(50) NULL,
  KEY IX_tblProperty_Branch (BranchID), KEY IX_tblProperty_Parent (ParentID)
);
