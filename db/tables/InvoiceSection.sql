-- A section of an invoice.
CREATE TABLE IF NOT EXISTS tblInvoiceSection (
  ID INT AUTO_INCREMENT PRIMARY KEY, InvoiceHeaderID INT NOT NULL, Description VARCHAR(255) NULL, Notes VARCHAR(2048) NULL,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL, KEY IX_InvoiceSection (InvoiceHeaderID)
);
