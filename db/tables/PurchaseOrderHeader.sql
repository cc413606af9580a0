-- Purchase orders; ID is the next number of parameter code 10049, LockUser the lock of uspLockRecord ('PO').
CREATE TABLE IF NOT EXISTS tblPurchaseOrderHeader (
  ID INT NOT NULL PRIMARY KEY, BranchID INT NULL, Type VARCHAR(1) NULL, Status VARCHAR(1) NULL, PurchaseType VARCHAR(50) NULL, OrgID VARCHAR(10) NULL,
  ContactID VARCHAR(10) NULL, OurReference VARCHAR(50) NULL, YourReference VARCHAR(50) NULL, Description VARCHAR(2048) NULL, TransactionDate DATETIME NULL,
  DateAdded DATETIME NULL, FOB VARCHAR(50) NULL, PaymentTerms INT NULL, RequestedBy VARCHAR(10) NULL, ApprovedBy VARCHAR(10) NULL,
  PurchaseOrderDir VARCHAR(255) NULL, Notes VARCHAR(2048) NULL, ISOCurrencyCode CHAR(3) NULL, BaseISOCurrencyCode CHAR(3) NULL,
  LinkedJobID INT NULL, LinkedExpenseID INT NULL, LockUser VARCHAR(10) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL,
  KEY IX_tblPurchaseOrderHeader_Org (OrgID)
);
