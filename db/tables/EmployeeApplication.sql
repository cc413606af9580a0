-- Job applications made through the portal under a TemporaryID; ID is the person (tblThirdParty) the application became.
CREATE TABLE IF NOT EXISTS tblEmployeeApplication (
  TemporaryID VARCHAR(10) NOT NULL PRIMARY KEY, ID VARCHAR(10) NULL, Title VARCHAR(10) NULL, Forename VARCHAR(25) NULL, Surname VARCHAR(25) NULL,
  DateOfBirth DATETIME NULL, EmailAddress VARCHAR(250) NULL, Mobile VARCHAR(30) NULL, TypeOfPerson VARCHAR(10) NULL, AddressLine1 VARCHAR(30) NULL,
  AddressLine2 VARCHAR(30) NULL, AddressLine3 VARCHAR(30) NULL, AddressLine4 VARCHAR(30) NULL, AddressLine5 VARCHAR(30) NULL, Postcode VARCHAR(8) NULL,
  Notes VARCHAR(2048) NULL, Status CHAR(1) NULL, NINumber CHAR(9) NULL, BranchID INT NULL, ISOCountryCode CHAR(3) NULL, ISOCurrencyCode CHAR(3) NULL,
  ISOLanguageCode CHAR(3) NULL, TemplateType CHAR(1) NULL, Apprentice TINYINT(1) NOT NULL DEFAULT 0, AllowProductRequests TINYINT(1) NOT NULL DEFAULT 0,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, KEY IX_tblEmployeeApplication_ID (ID)
);
