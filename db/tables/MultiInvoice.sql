-- Invoices raised by uspCreateMultiInvoiceTables over several jobs of one client: one row per job, grouped by InvoiceNumber, kept per user for printing.
CREATE TABLE IF NOT EXISTS tblMultiInvoice (
  ID INT AUTO_INCREMENT PRIMARY KEY, UserID VARCHAR(10) NOT NULL, InvoiceNumber INT NOT NULL, InvoiceDate DATETIME NULL, BranchID INT NULL,
  ClientID VARCHAR(10) NULL, JobID INT NOT NULL, PaymentStatus VARCHAR(1) NULL, ValueNet DECIMAL(19,4) NOT NULL DEFAULT 0,
  ValueVAT DECIMAL(19,4) NOT NULL DEFAULT 0, ValueGross DECIMAL(19,4) NOT NULL DEFAULT 0, ISOCurrencyCode CHAR(3) NULL,
  KEY IX_tblMultiInvoice_User (UserID, InvoiceNumber)
);
