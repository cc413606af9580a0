-- Organisations (clients, suppliers, your own company); TypeOfOrganisation is the Entity the code reads.
CREATE TABLE IF NOT EXISTS tblOrganisation (
  ID VARCHAR(10) NOT NULL PRIMARY KEY, TypeOfOrganisation VARCHAR(10) NULL, Name VARCHAR(1000) NOT NULL,
  AddressLine1 VARCHAR(30) NULL, AddressLine2 VARCHAR(30) NULL, AddressLine3 VARCHAR(30) NULL, AddressLine4 VARCHAR(30) NULL, AddressLine5 VARCHAR(30) NULL,
  Postcode VARCHAR(8) NULL, Phone VARCHAR(40) NULL, Fax VARCHAR(40) NULL, Homepage VARCHAR(255) NULL, EmailAddress VARCHAR(255) NULL,
  VATRegistered TINYINT(1) NOT NULL DEFAULT 0, VATNo VARCHAR(15) NULL, Notes VARCHAR(2048) NULL, Status VARCHAR(10) NULL,
  Sector VARCHAR(50) NULL, SubSector VARCHAR(50) NULL, Source VARCHAR(20) NULL, AlternativeRef VARCHAR(25) NULL, OurAccountNo VARCHAR(25) NULL,
  BillingContactID VARCHAR(10) NULL, PaymentTerms INT NULL, PaymentTermsRecurrenceInfo TEXT NULL, SalesPerson VARCHAR(10) NULL,
  ISOCountryCode CHAR(3) NULL, ISOCurrencyCode CHAR(3) NULL, ISOLanguageCode CHAR(3) NULL, TemplateType CHAR(1) NULL, GroupCode VARCHAR(20) NULL,
  DiscountGroup VARCHAR(20) NULL, MultipleJobsPerInvoice TINYINT(1) NOT NULL DEFAULT 0,
  UserField1 VARCHAR(255) NULL, UserField2 VARCHAR(255) NULL, UserField3 VARCHAR(255) NULL, UserField4 VARCHAR(255) NULL, UserField5 VARCHAR(255) NULL,
  TelOptIn TINYINT(1) NOT NULL DEFAULT 0, SMSOptIn TINYINT(1) NOT NULL DEFAULT 0, EmailOptIn TINYINT(1) NOT NULL DEFAULT 0,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL, LockUser VARCHAR(50) NULL
);
