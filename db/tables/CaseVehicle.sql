-- A person's vehicle on a case (client, defendant, ...), with its registered keeper and driver.
CREATE TABLE IF NOT EXISTS tblCaseVehicle (
  ID INT AUTO_INCREMENT PRIMARY KEY, CaseID INT NOT NULL, PersonID VARCHAR(10) NULL, Registration VARCHAR(10) NULL, Make VARCHAR(50) NULL, Model VARCHAR(50) NULL,
  Colour VARCHAR(50) NULL, Year INT NULL, MOTExpireDate DATETIME NULL, TaxExpireDate DATETIME NULL, Value FLOAT NULL, Damage TEXT NULL, Notes TEXT NULL,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL, RepairCost FLOAT NULL, RegKeeperID VARCHAR(10) NULL, NoOfOccupants INT NULL,
  DriverID VARCHAR(10) NULL, TotalLoss CHAR(1) NULL, RepairStatus VARCHAR(50) NULL, ClientClaimingDamage CHAR(1) NULL, ClaimThruClientInsurer CHAR(1) NULL,
  ClaimThruClientAltCompany CHAR(1) NULL, AltVehEntitled CHAR(1) NULL, DefInsurerInspectRepair CHAR(1) NULL, VehicleLocation TEXT NULL,
  VehicleLocationContactDetails TEXT NULL, OwnInsurerProvidedVehicle CHAR(1) NULL, EngineSize INT NULL,
  KEY IX_tblCaseVehicle_Case (CaseID, PersonID), KEY IX_tblCaseVehicle_Reg (CaseID, Registration)
);
