-- An invoice line of a section; LinkedTransactionID is the time entry (tblBilling) it bills.
CREATE TABLE IF NOT EXISTS tblInvoiceDetail (
  ID INT AUTO_INCREMENT PRIMARY KEY, InvoiceSectionID INT NOT NULL, TransactionDate DATETIME NULL, Description1 VARCHAR(255) NULL, Description2 VARCHAR(255) NULL,
  UnitPrice DECIMAL(19,4) NULL, Quantity DECIMAL(18,4) NULL, VATRate DECIMAL(9,4) NULL, ValueNet DECIMAL(19,4) NULL, ValueVAT DECIMAL(19,4) NULL,
  ValueGross DECIMAL(19,4) NULL, BaseCurrencyValueNet DECIMAL(19,4) NULL, BaseCurrencyValueVAT DECIMAL(19,4) NULL, BaseCurrencyValueGross DECIMAL(19,4) NULL,
  TaxIncludedInUnitPrice TINYINT(1) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL, ISOCurrencyCode CHAR(3) NULL,
  BaseISOCurrencyCode CHAR(3) NULL, LinkedTransactionID INT NULL, InvoiceNumber INT NULL, InvoiceDate DATETIME NULL, KEY IX_InvoiceDetail (InvoiceSectionID)
);
