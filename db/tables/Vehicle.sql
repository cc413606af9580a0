-- Company vehicles keyed by registration.
CREATE TABLE IF NOT EXISTS tblVehicle (
  Registration VARCHAR(10) NOT NULL PRIMARY KEY, Status VARCHAR(10) NULL, Type VARCHAR(10) NULL, VIN VARCHAR(17) NULL, Make VARCHAR(20) NULL,
  Model VARCHAR(20) NULL, Colour VARCHAR(20) NULL, EngineSize INT NULL, FuelType VARCHAR(15) NULL, Emissions INT NULL, YearofManufacture INT NULL,
  RegisteredOwner VARCHAR(50) NULL, MOTExpireDate DATETIME NULL, TaxExpireDate DATETIME NULL, AnnualVEDRate DECIMAL(19,4) NULL,
  InsurancePolicyType CHAR(1) NULL, InsuranceExpireDate DATETIME NULL, InsurancyPolicyNumber VARCHAR(20) NULL, InsuranceCompayDetails VARCHAR(2048) NULL,
  CurrentValue DECIMAL(19,4) NULL, ValuationDate DATETIME NULL, PurchaseType VARCHAR(20) NULL, PurchasePrice DECIMAL(19,4) NULL, PurchaseDate DATETIME NULL,
  PurchaseNotes VARCHAR(2048) NULL, SalePrice DECIMAL(19,4) NULL, SaleDate DATETIME NULL, SaleNotes VARCHAR(2048) NULL, LeaseStart DATETIME NULL,
  LeaseEnd DATETIME NULL, LeaseCostPCM DECIMAL(19,4) NULL, LeaseNotes VARCHAR(2048) NULL, Notes VARCHAR(2048) NULL, BranchID INT NULL,
  LastUpdatedUser VARCHAR(10) NULL, LastUpdatedTime DATETIME NULL, DepreciationType CHAR(1) NULL, DepreciationRate DECIMAL(9,4) NULL
);
