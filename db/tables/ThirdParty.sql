-- People: contacts, clients, staff (TypeOfPerson); columns in the order ThirdParty.vb reads uspReadThirdParty.
CREATE TABLE IF NOT EXISTS tblThirdParty (
  ID VARCHAR(10) NOT NULL PRIMARY KEY, TypeOfPerson VARCHAR(10) NULL, Surname VARCHAR(25) NULL, Forename VARCHAR(25) NULL, MiddleName VARCHAR(25) NULL,
  Title VARCHAR(10) NULL, Suffix VARCHAR(20) NULL, Gender CHAR(1) NULL, DateOfBirth DATETIME NULL,
  AddressLine1 VARCHAR(30) NULL, AddressLine2 VARCHAR(30) NULL, AddressLine3 VARCHAR(30) NULL, AddressLine4 VARCHAR(30) NULL, AddressLine5 VARCHAR(30) NULL,
  Postcode VARCHAR(8) NULL, HomePhone VARCHAR(30) NULL, WorkPhone VARCHAR(30) NULL, WorkExtensionNumber VARCHAR(10) NULL, Mobile VARCHAR(30) NULL, Fax VARCHAR(30) NULL,
  EmailAddress VARCHAR(250) NULL, PreferredContactMethod CHAR(1) NULL, PreferredContactTime VARCHAR(25) NULL, Notes VARCHAR(2048) NULL, Dept VARCHAR(50) NULL,
  Status VARCHAR(10) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, JobTitle VARCHAR(50) NULL, ID2 VARCHAR(20) NULL, SubType VARCHAR(25) NULL,
  NINumber CHAR(9) NULL, BranchID INT NULL, PaymentTerms INT NULL, SalesPerson VARCHAR(10) NULL, ISOCountryCode CHAR(3) NULL, ISOCurrencyCode CHAR(3) NULL,
  ISOLanguageCode CHAR(3) NULL, MultipleJobsPerInvoice TINYINT(1) NOT NULL DEFAULT 0, TemplateType CHAR(1) NULL, PaymentTermsRecurrenceInfo TEXT NULL,
  HolidayEntitlement DECIMAL(9,2) NULL, MaritalStatus CHAR(1) NULL, DateStarted DATETIME NULL, DateFinished DATETIME NULL, Department VARCHAR(50) NULL,
  LineManager VARCHAR(10) NULL, Password VARCHAR(50) NULL, RegistrationNumber VARCHAR(50) NULL, Apprentice TINYINT(1) NOT NULL DEFAULT 0,
  AllowProductRequests TINYINT(1) NOT NULL DEFAULT 0, EthnicOrigin VARCHAR(10) NULL, CriminalConviction TINYINT(1) NOT NULL DEFAULT 0,
  CriminalConvictionDetails VARCHAR(2048) NULL, ReasonForLeaving VARCHAR(100) NULL, ReEmploy TINYINT(1) NOT NULL DEFAULT 0, Nationality VARCHAR(10) NULL,
  LockUser VARCHAR(50) NULL, KEY IX_tblThirdParty_Name (Surname, Forename), KEY IX_tblThirdParty_ID2 (ID2),
  HouseID VARCHAR(35) NULL, Street1 VARCHAR(35) NULL, Street2 VARCHAR(35) NULL, District VARCHAR(35) NULL, Town VARCHAR(35) NULL, County VARCHAR(35) NULL,
  Country VARCHAR(35) NULL, SecureID VARCHAR(256) NULL, DVLADriverNumber VARCHAR(16) NULL, ReasonNoNIN VARCHAR(250) NULL, PlaceOfBirth VARCHAR(50) NULL,
  BirthSurname VARCHAR(25) NULL, Disability VARCHAR(10) NULL, VATNo VARCHAR(15) NULL, FriendID VARCHAR(10) NULL, FriendReason VARCHAR(250) NULL
);
