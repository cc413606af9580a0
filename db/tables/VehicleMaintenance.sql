-- Maintenance history of a vehicle, optionally linked to the expense that paid for it.
CREATE TABLE IF NOT EXISTS tblVehicleMaintenance (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, Registration VARCHAR(10) NOT NULL, MaintenanceDate DATETIME NULL, Description VARCHAR(150) NULL,
  Mileage INT NULL, Location VARCHAR(150) NULL, Notes VARCHAR(2048) NULL, FileName VARCHAR(250) NULL, ExpenseID INT NULL,
  KEY IX_tblVehicleMaintenance (Registration, MaintenanceDate)
);
