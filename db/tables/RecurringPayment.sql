-- Recurring sales (Type 'Sale') and purchases ('Purchase'); RecurrenceInfo is the scheduler's recurrence XML, ParentID links a child payment.
CREATE TABLE IF NOT EXISTS tblRecurringPayment (
  ID INT AUTO_INCREMENT PRIMARY KEY, RecurrenceInfo TEXT NULL, Type VARCHAR(10) NOT NULL, BranchID INT NULL, OrgID VARCHAR(10) NULL, PropertyID INT NULL,
  PaymentType VARCHAR(50) NULL, Department VARCHAR(50) NULL, Ref VARCHAR(1024) NULL, Notes VARCHAR(2048) NULL, VATNumber VARCHAR(15) NULL,
  VATRate DECIMAL(9,4) NULL, NonVAT VARCHAR(1) NULL, ECSupply VARCHAR(1) NULL, ISOCurrencyCode CHAR(3) NULL,
  ValueNET DECIMAL(19,4) NOT NULL DEFAULT 0, ValueVAT DECIMAL(19,4) NOT NULL DEFAULT 0, ValueGross DECIMAL(19,4) NOT NULL DEFAULT 0,
  BaseISOCurrencyCode CHAR(3) NULL, BaseCurrencyValueNET DECIMAL(19,4) NULL, BaseCurrencyValueVAT DECIMAL(19,4) NULL, BaseCurrencyValueGross DECIMAL(19,4) NULL,
  PaymentStatus VARCHAR(1) NULL, PaymentMethod VARCHAR(1) NULL, PaymentRef VARCHAR(50) NULL, Flag VARCHAR(1) NULL, AdjustmentType VARCHAR(1) NULL,
  LockUser VARCHAR(10) NULL, LastPaymentRecordDate DATETIME NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL,
  ParentID INT NULL, BankAccountID INT NULL,
  KEY IX_tblRecurringPayment_Branch (BranchID, Type), KEY IX_tblRecurringPayment_Parent (ParentID)
);
