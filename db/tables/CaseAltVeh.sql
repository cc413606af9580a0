-- Alternative (hire) vehicle of a case, one per case.
CREATE TABLE IF NOT EXISTS tblCaseAltVeh (
  CaseID INT NOT NULL PRIMARY KEY, AltVehRequired CHAR(1) NULL, AltVehProvided CHAR(1) NULL, HireOngoing CHAR(1) NULL, ProviderID VARCHAR(10) NULL,
  ProviderContactID VARCHAR(10) NULL, ProviderRef VARCHAR(50) NULL, StartDate DATETIME NULL, EndDate DATETIME NULL, VRN VARCHAR(10) NULL, Make VARCHAR(50) NULL,
  Model VARCHAR(50) NULL, Colour VARCHAR(50) NULL, EngineSize INT NULL, DefInsProvideAltVeh CHAR(1) NULL, VehicleType VARCHAR(50) NULL,
  ContactName VARCHAR(50) NULL, ContactPhone VARCHAR(50) NULL, VehicleRepairWanted TINYINT(1) NULL, NoRepairWantedReason CHAR(1) NULL,
  NoHireCarReason CHAR(1) NULL, NoHireCarOtherComments VARCHAR(500) NULL, LastUpdatedTime DATETIME NULL
);
