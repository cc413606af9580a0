-- Tenancies of a property; LastPaymentRecordDate is the due date of the last rent entry the batch raised.
CREATE TABLE IF NOT EXISTS tblTenancyDetails (
  ID INT AUTO_INCREMENT PRIMARY KEY, PropertyID INT NOT NULL, Status VARCHAR(30) NULL, TenancyType VARCHAR(30) NULL, StartDate DATETIME NULL,
  EndDate DATETIME NULL, Rent DECIMAL(19,4) NOT NULL DEFAULT 0, RentRecurrenceInfo VARCHAR(1024) NULL, DepositReceived DECIMAL(19,4) NOT NULL DEFAULT 0,
  DepositNotes VARCHAR(2048) NULL, DateDepositProtected DATETIME NULL, DepositReturned DECIMAL(19,4) NOT NULL DEFAULT 0, PaymentReference VARCHAR(50) NULL,
  Notes VARCHAR(2048) NULL, LastPaymentRecordDate DATETIME NULL, TenancyRent DECIMAL(19,4) NOT NULL DEFAULT 0, TenancyRecurrenceInfo VARCHAR(1024) NULL,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL,
  KEY IX_tblTenancyDetails_Property (PropertyID)
);
