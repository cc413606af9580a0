-- Purchase ledger entries; ParentID links a child expense to its parent, LockUser is the lock of uspLockRecord ('Expenses').
CREATE TABLE IF NOT EXISTS tblExpense (
  ID INT AUTO_INCREMENT PRIMARY KEY, TypeOfExpense VARCHAR(1) NULL, PurchaseType VARCHAR(50) NULL, Ref VARCHAR(1024) NULL, InvoiceNumber INT NULL,
  InvoiceDate DATETIME NULL, SupplierID VARCHAR(10) NULL, SupplierName VARCHAR(100) NULL, SupplierRef VARCHAR(50) NULL, Notes VARCHAR(2048) NULL,
  VATNumber VARCHAR(15) NULL, VATRate DECIMAL(9,4) NULL, NonVAT VARCHAR(1) NULL, ECSupply VARCHAR(1) NULL,
  ValueNet DECIMAL(19,4) NOT NULL DEFAULT 0, ValueVAT DECIMAL(19,4) NOT NULL DEFAULT 0, ValueGross DECIMAL(19,4) NOT NULL DEFAULT 0,
  PaymentDate DATETIME NULL, PaymentStatus VARCHAR(1) NULL, PaymentMethod VARCHAR(1) NULL, PaymentRef VARCHAR(50) NULL, DateAdded DATETIME NULL,
  UserID VARCHAR(10) NULL, LockUser VARCHAR(10) NULL, AdjustmentType VARCHAR(1) NULL, Department VARCHAR(50) NULL, Flag VARCHAR(1) NULL,
  ISOCurrencyCode CHAR(3) NULL, BaseISOCurrencyCode CHAR(3) NULL, BaseCurrencyValueNet DECIMAL(19,4) NULL, BaseCurrencyValueVAT DECIMAL(19,4) NULL,
  BaseCurrencyValueGross DECIMAL(19,4) NULL, ConfirmedEntry VARCHAR(1) NOT NULL DEFAULT 'Y', ParentID INT NULL,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, BranchID INT NULL, TillPayment TINYINT(1) NULL, PropertyID INT NULL,
  BankedDate DATETIME NULL, SupplierPersonID VARCHAR(10) NULL, Filename VARCHAR(250) NULL, Reconciled TINYINT(1) NOT NULL DEFAULT 0,
  ReconciledDate DATETIME NULL, ReconciledUser VARCHAR(10) NULL, BankAccountID INT NULL,
  KEY IX_tblExpense_Branch (BranchID, InvoiceDate), KEY IX_tblExpense_Supplier (SupplierID), KEY IX_tblExpense_Parent (ParentID)
);
