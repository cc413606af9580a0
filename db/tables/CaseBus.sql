-- Bus involved in a case's accident, one per case.
CREATE TABLE IF NOT EXISTS tblCaseBus (
  CaseID INT NOT NULL PRIMARY KEY, DriverName VARCHAR(100) NULL, DriverID VARCHAR(20) NULL, DriverDesc TEXT NULL, VehicleDesc TEXT NULL,
  NumPassengers INT NULL, EvidenceAvailable CHAR(1) NULL, EvidenceWhyNot TEXT NULL, LastUpdatedTime DATETIME NULL
);
