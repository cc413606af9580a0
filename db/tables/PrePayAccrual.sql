-- Prepayment or accrual (Type) of an expense, income or job (IDs 0 when not linked) for a financial year.
CREATE TABLE IF NOT EXISTS tblPrePayAccrual (
  ID INT AUTO_INCREMENT PRIMARY KEY, Type CHAR(1) NULL, ExpenseID INT NOT NULL DEFAULT 0, IncomeID INT NOT NULL DEFAULT 0, JobID INT NOT NULL DEFAULT 0,
  TransactionDate DATETIME NULL, TransactionValue DECIMAL(19,4) NULL, ServiceStartDate DATETIME NULL, ServiceEndDate DATETIME NULL, FinYearStart DATETIME NULL,
  NoOfDays INT NULL, Value DECIMAL(19,4) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL, KEY IX_PrePayAccrual (ExpenseID, IncomeID, JobID)
);
