-- Job lines: selling and cost figures side by side (money DECIMAL(19,4)).
CREATE TABLE IF NOT EXISTS tblJobDetail (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, JobSectionID INT NOT NULL, Status VARCHAR(1) NULL, Instructions VARCHAR(2048) NULL, SourceLanguage VARCHAR(50) NULL,
  TargetLanguage VARCHAR(50) NULL, TranslatorID VARCHAR(10) NULL, DateToTranslator DATETIME NULL, DateFromTranslator DATETIME NULL, InvoiceRef VARCHAR(250) NULL,
  ValueNet DECIMAL(19,4) NULL, ValueVAT DECIMAL(19,4) NULL, ValueGross DECIMAL(19,4) NULL, CostNet DECIMAL(19,4) NULL, CostVAT DECIMAL(19,4) NULL, CostGross DECIMAL(19,4) NULL,
  CostPaymentMethod VARCHAR(1) NULL, CostPaymentRef VARCHAR(50) NULL, CostPaymentDate DATETIME NULL, CostPaymentStatus VARCHAR(1) NULL, CostInvoiceDate DATETIME NULL,
  CostInvoiceRef VARCHAR(50) NULL, InvoiceRef2 VARCHAR(250) NULL, InvoiceDate DATETIME NULL, Quantity DECIMAL(18,4) NULL, UnitPrice DECIMAL(19,4) NULL, VATRate DECIMAL(9,4) NULL,
  PrintLine TINYINT(1) NULL, PrintMonthName TINYINT(1) NULL, ProductCode VARCHAR(20) NULL, StaffID VARCHAR(10) NULL, CostVATRate DECIMAL(9,4) NULL,
  MinimumCharge DECIMAL(19,4) NULL, MinimumCost DECIMAL(19,4) NULL, CostUnitPrice DECIMAL(19,4) NULL, ISOCurrencyCode CHAR(3) NULL, CostISOCurrencyCode CHAR(3) NULL,
  BaseISOCurrencyCode CHAR(3) NULL, CategoryID VARCHAR(10) NULL, StockBranchID INT NULL, CostBankedDate DATETIME NULL, TaxIncludedInSellingPrice TINYINT(1) NULL,
  KEY IX_tblJobDetail_Section (JobSectionID)
);
