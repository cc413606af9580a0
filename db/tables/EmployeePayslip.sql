-- Payslips; Status 0 valid, 127 not valid, 129 valid but PDF not uploaded.
CREATE TABLE IF NOT EXISTS tblEmployeePayslip (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, Reference VARCHAR(10) NULL, EmployeeID VARCHAR(10) NOT NULL, PayslipDate DATETIME NULL, PaymentDate DATETIME NULL,
  TaxYear VARCHAR(10) NULL, TaxPeriod SMALLINT NULL, DateFrom DATETIME NULL, DateTo DATETIME NULL, GrossPay DECIMAL(19,4) NULL, NI DECIMAL(19,4) NULL,
  Tax DECIMAL(19,4) NULL, OtherDeductions DECIMAL(19,4) NULL, Net DECIMAL(19,4) NULL, PDFFileName VARCHAR(1024) NULL, Status SMALLINT NOT NULL DEFAULT 0,
  OtherInfo VARCHAR(1024) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, ImportBatchNumber INT NULL,
  KEY IX_tblEmployeePayslip_Employee (EmployeeID, TaxYear, TaxPeriod)
);
