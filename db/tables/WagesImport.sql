-- Payroll lines imported from a wages file (ImportBatchNumber); LinkedExpenseID is the wages expense they were posted to.
CREATE TABLE IF NOT EXISTS tblWagesImport (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, BranchID INT NULL, TaxYear VARCHAR(10) NULL, TaxMonth INT NULL, TaxWeek INT NULL, Date DATETIME NULL,
  EmployeeID VARCHAR(10) NULL, EmployeeName VARCHAR(100) NULL, GrossValue DECIMAL(19,4) NULL, Deductions DECIMAL(19,4) NULL, NetValue DECIMAL(19,4) NULL,
  ImportBatchNumber INT NULL, LinkedExpenseID INT NULL, ISOCurrencyCode CHAR(3) NULL, Reconciled TINYINT(1) NOT NULL DEFAULT 0, ReconciledUser VARCHAR(10) NULL,
  ReconciledDate DATETIME NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL,
  KEY IX_tblWagesImport_Batch (ImportBatchNumber), KEY IX_tblWagesImport_Branch (BranchID, Date)
);
