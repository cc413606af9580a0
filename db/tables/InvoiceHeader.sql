-- Case invoices (Type one letter); sections, details and payments hang off it.
CREATE TABLE IF NOT EXISTS tblInvoiceHeader (
  ID INT AUTO_INCREMENT PRIMARY KEY, BranchID INT NULL, Type CHAR(1) NULL, Status VARCHAR(10) NULL, Ref VARCHAR(1024) NULL, ClientRef VARCHAR(1024) NULL,
  CaseID INT NULL, BillingContactID VARCHAR(10) NULL, InvoiceDate DATETIME NULL, InvoiceNumber INT NULL, InvoiceFileName VARCHAR(255) NULL, PaymentTerms INT NULL,
  VATNumber VARCHAR(15) NULL, QuotationValidDays INT NULL, Notes VARCHAR(2048) NULL, Flag TINYINT(1) NULL, ISOCurrencyCode CHAR(3) NULL, BaseISOCurrencyCode CHAR(3) NULL,
  AddedTime DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP, AddedUserID VARCHAR(50) NULL, Reconciled TINYINT(1) NOT NULL DEFAULT 0, ReconciledTime DATETIME NULL,
  ReconciledUser VARCHAR(50) NULL, Deleted TINYINT(1) NOT NULL DEFAULT 0, DeletedReason VARCHAR(250) NULL, DeletedUserID VARCHAR(50) NULL, DeletedTime DATETIME NULL,
  LockUser VARCHAR(50) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL, KEY IX_InvoiceHeader_Case (CaseID)
);
