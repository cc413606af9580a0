-- Jobs, sales, quotations (Q), contracts (X) and bookings (B); ID comes from parameter 10010 (last job number). Booleans NonVAT/ECSupply are 'Y'/'N'.
CREATE TABLE IF NOT EXISTS tblJobHeader (
  ID INT NOT NULL PRIMARY KEY, BranchID INT NULL, TypeOfJob VARCHAR(1) NULL, Ref VARCHAR(1024) NULL, ClientID VARCHAR(10) NULL, ClientPersonID VARCHAR(10) NULL,
  ContactID VARCHAR(10) NULL, DateAdded DATETIME NULL, DateReceived DATETIME NULL, DateCompleted DATETIME NULL, JobDir VARCHAR(2048) NULL, UserID VARCHAR(10) NULL,
  Notes VARCHAR(2048) NULL, UnitBilling VARCHAR(1) NULL, PaymentStatus VARCHAR(1) NULL, ClientJobRef VARCHAR(80) NULL, InvoiceNumber INT NULL, InvoiceDate DATETIME NULL,
  InvoiceFileName VARCHAR(250) NULL, Source VARCHAR(20) NULL, NumberOfLanguages INT NULL, WordCount INT NULL, Deadline DATETIME NULL, SubjectMatter VARCHAR(100) NULL,
  TypeOfDocument VARCHAR(100) NULL, VATNumber VARCHAR(15) NULL, VATRate DECIMAL(9,4) NULL, NonVAT VARCHAR(1) NULL, ECSupply VARCHAR(1) NULL, SaleType VARCHAR(50) NULL,
  ConfirmedEntry VARCHAR(1) NULL, AdjustmentType VARCHAR(1) NULL, Department VARCHAR(50) NULL, Flag VARCHAR(1) NULL, JobOwner VARCHAR(10) NULL, LinkedJobID INT NULL,
  PaymentTerms INT NULL, ISOCurrencyCode CHAR(3) NULL, BaseISOCurrencyCode CHAR(3) NULL, StaffID VARCHAR(10) NULL,
  LastBillingDate DATETIME NULL, NextBillingDate DATETIME NULL, LastInspectionDate DATETIME NULL, NextInspectionDate DATETIME NULL,
  ClientSectionID INT NULL, JobRef1 VARCHAR(100) NULL, JobRef2 VARCHAR(100) NULL, JobRef3 VARCHAR(100) NULL, JobRef4 VARCHAR(100) NULL, JobRef5 VARCHAR(100) NULL,
  JobRef6 VARCHAR(100) NULL, PropertyID INT NULL, Status VARCHAR(10) NULL, QuotationValidDays INT NULL,
  Deleted TINYINT(1) NOT NULL DEFAULT 0, DeletedReason VARCHAR(255) NULL, DeletedUser VARCHAR(10) NULL, DeletedTime DATETIME NULL,
  Reconciled TINYINT(1) NOT NULL DEFAULT 0, ReconciledDate DATETIME NULL, ReconciledUser VARCHAR(10) NULL,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, LockUser VARCHAR(10) NULL,
  KEY IX_tblJobHeader_Client (ClientID), KEY IX_tblJobHeader_Linked (LinkedJobID)
);
