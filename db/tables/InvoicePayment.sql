-- A payment against an invoice with the ledger coding it was posted with.
CREATE TABLE IF NOT EXISTS tblInvoicePayment (
  ID INT AUTO_INCREMENT PRIMARY KEY, InvoiceHeaderID INT NOT NULL, TransactionID INT NULL, PaymentDate DATETIME NULL, PaymentStatus CHAR(1) NULL,
  PaymentMethod CHAR(1) NULL, PaymentRef VARCHAR(255) NULL, ValueNet DECIMAL(19,4) NULL, ValueVAT DECIMAL(19,4) NULL, ValueGross DECIMAL(19,4) NULL,
  ISOCurrencyCode CHAR(3) NULL, BaseISOCurrencyCode CHAR(3) NULL, BaseCurrencyPaymentValue DECIMAL(19,4) NULL, BaseCurrencyValueNet DECIMAL(19,4) NULL,
  BaseCurrencyValueVAT DECIMAL(19,4) NULL, BaseCurrencyValueGross DECIMAL(19,4) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL,
  BranchID INT NULL, CaseID INT NULL, ClientID VARCHAR(10) NULL, InvoiceNumber INT NULL, AccountNumber INT NULL, TransactionTypeID INT NULL,
  PaymentTransactionCategory1Code VARCHAR(10) NULL, PaymentTransactionCategory2Code VARCHAR(10) NULL, KEY IX_InvoicePayment (InvoiceHeaderID)
);
