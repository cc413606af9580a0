-- Sales ledger entries; LockUser is the record lock of uspLockRecord ('Income').
CREATE TABLE IF NOT EXISTS tblIncome (
  ID INT AUTO_INCREMENT PRIMARY KEY, TypeOfIncome VARCHAR(1) NULL, IncomeType VARCHAR(50) NULL, Ref VARCHAR(2048) NULL, InvoiceNumber INT NULL,
  InvoiceDate DATETIME NULL, ClientID VARCHAR(10) NULL, ClientName VARCHAR(100) NULL, ClientRef VARCHAR(50) NULL, Notes VARCHAR(2048) NULL,
  VATNumber VARCHAR(15) NULL, VATRate DECIMAL(9,4) NULL, NonVAT VARCHAR(1) NULL, ECSupply VARCHAR(1) NULL,
  ValueNet DECIMAL(19,4) NOT NULL DEFAULT 0, ValueVAT DECIMAL(19,4) NOT NULL DEFAULT 0, ValueGross DECIMAL(19,4) NOT NULL DEFAULT 0,
  PaymentDate DATETIME NULL, PaymentStatus VARCHAR(1) NULL, PaymentMethod VARCHAR(1) NULL, PaymentRef VARCHAR(50) NULL, DateAdded DATETIME NULL,
  UserID VARCHAR(10) NULL, LockUser VARCHAR(10) NULL, AdjustmentType VARCHAR(1) NULL, Department VARCHAR(50) NULL, Flag VARCHAR(1) NULL,
  ISOCurrencyCode CHAR(3) NULL, BaseISOCurrencyCode CHAR(3) NULL, BaseCurrencyValueNet DECIMAL(19,4) NULL, BaseCurrencyValueVAT DECIMAL(19,4) NULL,
  BaseCurrencyValueGross DECIMAL(19,4) NULL, ConfirmedEntry VARCHAR(1) NOT NULL DEFAULT 'Y', JobID INT NULL,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, BranchID INT NULL, PropertyID INT NULL, BankedDate DATETIME NULL,
  Filename VARCHAR(250) NULL, Reconciled TINYINT(1) NOT NULL DEFAULT 0, ReconciledDate DATETIME NULL, ReconciledUser VARCHAR(10) NULL, BankAccountID INT NULL,
  KEY IX_tblIncome_Branch (BranchID, InvoiceDate), KEY IX_tblIncome_Client (ClientID)
);
