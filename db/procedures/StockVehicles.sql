DELIMITER //
-- The vehicle, then its maintenance history (latest first).
CREATE OR REPLACE PROCEDURE uspRetrieveVehicle(IN Registration VARCHAR(10))
BEGIN
  SELECT v.Registration, v.Status, v.Type, v.VIN, v.Make, v.Model, v.Colour, v.EngineSize, v.FuelType, v.Emissions, v.YearofManufacture, v.RegisteredOwner,
    v.MOTExpireDate, v.TaxExpireDate, v.AnnualVEDRate, v.InsurancePolicyType, v.InsuranceExpireDate, v.InsurancyPolicyNumber, v.InsuranceCompayDetails,
    v.CurrentValue, v.ValuationDate, v.PurchaseType, v.PurchasePrice, v.PurchaseDate, v.PurchaseNotes, v.SalePrice, v.SaleDate, v.SaleNotes, v.LeaseStart,
    v.LeaseEnd, v.LeaseCostPCM, v.LeaseNotes, v.Notes, v.BranchID, v.LastUpdatedUser, v.LastUpdatedTime, v.DepreciationType, v.DepreciationRate
  FROM tblVehicle v WHERE v.Registration = Registration;
  SELECT m.ID, m.Registration, m.MaintenanceDate, m.Description, m.Mileage, m.Location, m.Notes, m.FileName, m.ExpenseID
  FROM tblVehicleMaintenance m WHERE m.Registration = Registration ORDER BY m.MaintenanceDate DESC, m.ID DESC;
END //

-- Adds or updates by registration; an unset one-letter code (CHAR(0)) is kept as NULL.
CREATE OR REPLACE PROCEDURE uspUpdateVehicle(IN Registration VARCHAR(10), IN Status VARCHAR(10), IN BranchID INT, IN Type VARCHAR(10), IN VIN VARCHAR(17),
  IN Make VARCHAR(20), IN Model VARCHAR(20), IN Colour VARCHAR(20), IN EngineSize INT, IN FuelType VARCHAR(15), IN Emissions INT, IN YearofManufacture INT,
  IN RegisteredOwner VARCHAR(50), IN MOTExpireDate DATETIME, IN TaxExpireDate DATETIME, IN AnnualVEDRate DECIMAL(19,4), IN InsurancePolicyType CHAR(1),
  IN InsuranceExpireDate DATETIME, IN InsurancyPolicyNumber VARCHAR(20), IN InsuranceCompayDetails VARCHAR(2048), IN CurrentValue DECIMAL(19,4),
  IN ValuationDate DATETIME, IN PurchaseType VARCHAR(20), IN PurchasePrice DECIMAL(19,4), IN PurchaseDate DATETIME, IN PurchaseNotes VARCHAR(2048),
  IN SalePrice DECIMAL(19,4), IN SaleDate DATETIME, IN SaleNotes VARCHAR(2048), IN LeaseStart DATETIME, IN LeaseEnd DATETIME, IN LeaseCostPCM DECIMAL(19,4),
  IN LeaseNotes VARCHAR(2048), IN Notes VARCHAR(2048), IN UserID VARCHAR(10), IN DepreciationType CHAR(1), IN DepreciationRate DECIMAL(9,4))
BEGIN
  INSERT INTO tblVehicle (Registration, Status, BranchID, Type, VIN, Make, Model, Colour, EngineSize, FuelType, Emissions, YearofManufacture, RegisteredOwner,
    MOTExpireDate, TaxExpireDate, AnnualVEDRate, InsurancePolicyType, InsuranceExpireDate, InsurancyPolicyNumber, InsuranceCompayDetails, CurrentValue,
    ValuationDate, PurchaseType, PurchasePrice, PurchaseDate, PurchaseNotes, SalePrice, SaleDate, SaleNotes, LeaseStart, LeaseEnd, LeaseCostPCM, LeaseNotes,
    Notes, DepreciationType, DepreciationRate, LastUpdatedUser, LastUpdatedTime)
  VALUES (Registration, Status, BranchID, Type, VIN, Make, Model, Colour, EngineSize, FuelType, Emissions, YearofManufacture, RegisteredOwner, MOTExpireDate,
    TaxExpireDate, AnnualVEDRate, NULLIF(InsurancePolicyType, CHAR(0)), InsuranceExpireDate, InsurancyPolicyNumber, InsuranceCompayDetails, CurrentValue,
    ValuationDate, PurchaseType, PurchasePrice, PurchaseDate, PurchaseNotes, SalePrice, SaleDate, SaleNotes, LeaseStart, LeaseEnd, LeaseCostPCM, LeaseNotes,
    Notes, NULLIF(DepreciationType, CHAR(0)), DepreciationRate, UserID, NOW())
  ON DUPLICATE KEY UPDATE Status = VALUES(Status), BranchID = VALUES(BranchID), Type = VALUES(Type), VIN = VALUES(VIN), Make = VALUES(Make),
    Model = VALUES(Model), Colour = VALUES(Colour), EngineSize = VALUES(EngineSize), FuelType = VALUES(FuelType), Emissions = VALUES(Emissions),
    YearofManufacture = VALUES(YearofManufacture), RegisteredOwner = VALUES(RegisteredOwner), MOTExpireDate = VALUES(MOTExpireDate),
    TaxExpireDate = VALUES(TaxExpireDate), AnnualVEDRate = VALUES(AnnualVEDRate), InsurancePolicyType = VALUES(InsurancePolicyType),
    InsuranceExpireDate = VALUES(InsuranceExpireDate), InsurancyPolicyNumber = VALUES(InsurancyPolicyNumber), InsuranceCompayDetails = VALUES(InsuranceCompayDetails),
    CurrentValue = VALUES(CurrentValue), ValuationDate = VALUES(ValuationDate), PurchaseType = VALUES(PurchaseType), PurchasePrice = VALUES(PurchasePrice),
    PurchaseDate = VALUES(PurchaseDate), PurchaseNotes = VALUES(PurchaseNotes), SalePrice = VALUES(SalePrice), SaleDate = VALUES(SaleDate),
    SaleNotes = VALUES(SaleNotes), LeaseStart = VALUES(LeaseStart), LeaseEnd = VALUES(LeaseEnd), LeaseCostPCM = VALUES(LeaseCostPCM),
    LeaseNotes = VALUES(LeaseNotes), Notes = VALUES(Notes), DepreciationType = VALUES(DepreciationType), DepreciationRate = VALUES(DepreciationRate),
    LastUpdatedUser = VALUES(LastUpdatedUser), LastUpdatedTime = NOW();
END //

-- The vehicle with its maintenance history.
CREATE OR REPLACE PROCEDURE uspDeleteVehicle(IN Registration VARCHAR(10))
BEGIN
  DELETE FROM tblVehicleMaintenance WHERE tblVehicleMaintenance.Registration = Registration;
  DELETE FROM tblVehicle WHERE tblVehicle.Registration = Registration;
END //

CREATE OR REPLACE PROCEDURE uspRetrieveVehicleMaintenance(IN ID INT)
BEGIN
  SELECT m.ID, m.Registration, m.MaintenanceDate, m.Description, m.Mileage, m.Location, m.Notes, m.FileName, m.ExpenseID
  FROM tblVehicleMaintenance m WHERE m.ID = ID;
END //

-- ID 0 adds a record; ExpenseID 0 means no linked expense.
CREATE OR REPLACE PROCEDURE uspUpdateVehicleMaintenance(IN ID INT, IN Registration VARCHAR(10), IN MaintenanceDate DATETIME, IN Description VARCHAR(150),
  IN Mileage INT, IN Location VARCHAR(150), IN Notes VARCHAR(2048), IN Filename VARCHAR(250), IN ExpenseID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblVehicleMaintenance (Registration, MaintenanceDate, Description, Mileage, Location, Notes, FileName, ExpenseID)
    VALUES (Registration, MaintenanceDate, Description, Mileage, Location, Notes, Filename, NULLIF(ExpenseID, 0));
  ELSE
    UPDATE tblVehicleMaintenance m SET m.Registration = Registration, m.MaintenanceDate = MaintenanceDate, m.Description = Description, m.Mileage = Mileage,
      m.Location = Location, m.Notes = Notes, m.FileName = Filename, m.ExpenseID = NULLIF(ExpenseID, 0)
    WHERE m.ID = ID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspDeleteVehicleMaintenance(IN ID INT)
BEGIN
  DELETE FROM tblVehicleMaintenance WHERE tblVehicleMaintenance.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspRetrieveEquipment(IN ID VARCHAR(20))
BEGIN
  SELECT e.ID, e.Status, e.EquipmentType, e.Make, e.Model, e.Description, e.Notes, e.PurchaseType, e.PurchasePrice, e.PurchaseDate, e.PurchaseNotes, e.SalePrice,
    e.SaleDate, e.SaleNotes, e.CurrentValue, e.ValuationDate, e.SerialNumber, e.DateTested, e.DateTestDue, e.TestingNotes, e.Photo, e.BranchID,
    e.LastUpdatedTime, e.LastUpdatedUser, e.DepreciationType, e.DepreciationRate, e.Quantity, e.`Condition`
  FROM tblEquipment e WHERE e.ID = ID;
END //

-- Adds or updates by the caller's ID.
CREATE OR REPLACE PROCEDURE uspUpdateEquipment(IN ID VARCHAR(20), IN Status VARCHAR(10), IN BranchID INT, IN EquipmentType VARCHAR(25), IN Make VARCHAR(50),
  IN Model VARCHAR(50), IN Description VARCHAR(250), IN Notes VARCHAR(2048), IN PurchaseType VARCHAR(20), IN PurchasePrice DECIMAL(19,4), IN PurchaseDate DATETIME,
  IN PurchaseNotes VARCHAR(2048), IN SalePrice DECIMAL(19,4), IN SaleDate DATETIME, IN SaleNotes VARCHAR(2048), IN CurrentValue DECIMAL(19,4),
  IN ValuationDate DATETIME, IN SerialNumber VARCHAR(50), IN DateTested DATETIME, IN DateTestDue DATETIME, IN TestingNotes VARCHAR(2048), IN UserID VARCHAR(10),
  IN DepreciationType CHAR(1), IN DepreciationRate DECIMAL(9,4), IN Quantity INT, IN `Condition` VARCHAR(250))
BEGIN
  INSERT INTO tblEquipment (ID, Status, BranchID, EquipmentType, Make, Model, Description, Notes, PurchaseType, PurchasePrice, PurchaseDate, PurchaseNotes,
    SalePrice, SaleDate, SaleNotes, CurrentValue, ValuationDate, SerialNumber, DateTested, DateTestDue, TestingNotes, DepreciationType, DepreciationRate,
    Quantity, `Condition`, LastUpdatedUser, LastUpdatedTime)
  VALUES (ID, Status, BranchID, EquipmentType, Make, Model, Description, Notes, PurchaseType, PurchasePrice, PurchaseDate, PurchaseNotes, SalePrice, SaleDate,
    SaleNotes, CurrentValue, ValuationDate, SerialNumber, DateTested, DateTestDue, TestingNotes, NULLIF(DepreciationType, CHAR(0)), DepreciationRate, Quantity,
    `Condition`, UserID, NOW())
  ON DUPLICATE KEY UPDATE Status = VALUES(Status), BranchID = VALUES(BranchID), EquipmentType = VALUES(EquipmentType), Make = VALUES(Make), Model = VALUES(Model),
    Description = VALUES(Description), Notes = VALUES(Notes), PurchaseType = VALUES(PurchaseType), PurchasePrice = VALUES(PurchasePrice),
    PurchaseDate = VALUES(PurchaseDate), PurchaseNotes = VALUES(PurchaseNotes), SalePrice = VALUES(SalePrice), SaleDate = VALUES(SaleDate),
    SaleNotes = VALUES(SaleNotes), CurrentValue = VALUES(CurrentValue), ValuationDate = VALUES(ValuationDate), SerialNumber = VALUES(SerialNumber),
    DateTested = VALUES(DateTested), DateTestDue = VALUES(DateTestDue), TestingNotes = VALUES(TestingNotes), DepreciationType = VALUES(DepreciationType),
    DepreciationRate = VALUES(DepreciationRate), Quantity = VALUES(Quantity), `Condition` = VALUES(`Condition`), LastUpdatedUser = VALUES(LastUpdatedUser),
    LastUpdatedTime = NOW();
END //

CREATE OR REPLACE PROCEDURE uspDeleteEquipment(IN ID VARCHAR(20))
BEGIN
  DELETE FROM tblEquipment WHERE tblEquipment.ID = ID;
END //

-- Makes as the second column (the first is the make's first entry).
CREATE OR REPLACE PROCEDURE uspGetCarMakes()
BEGIN
  SELECT MIN(c.ID) AS ID, c.Make FROM tblCarModel c GROUP BY c.Make ORDER BY c.Make;
END //

CREATE OR REPLACE PROCEDURE uspGetCarModels(IN Make VARCHAR(100))
BEGIN
  SELECT c.Model FROM tblCarModel c WHERE c.Make = Make ORDER BY c.Model;
END //
DELIMITER ;
