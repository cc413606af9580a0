-- Letting terms of a property (one row per property).
CREATE TABLE IF NOT EXISTS tblTenancyRequirements (
  PropertyID INT NOT NULL PRIMARY KEY, FurnishedStatus VARCHAR(30) NULL, Rent DECIMAL(19,4) NOT NULL DEFAULT 0, RentRecurrenceInfo VARCHAR(1024) NULL,
  Deposit DECIMAL(19,4) NOT NULL DEFAULT 0, DepositNotes VARCHAR(2048) NULL, PetsAllowed TINYINT(1) NOT NULL DEFAULT 0, PetsAllowedNotes VARCHAR(2048) NULL,
  BenefitsAllowed TINYINT(1) NOT NULL DEFAULT 0, SmokingAllowed TINYINT(1) NOT NULL DEFAULT 0, AvailableFrom DATETIME NULL, Notes VARCHAR(2048) NULL,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL
);
