-- Imported bank statement lines, linked to the expense, income or job they reconcile.
CREATE TABLE IF NOT EXISTS tblBankTransaction (
  ID INT AUTO_INCREMENT PRIMARY KEY, BranchID INT NULL, BankAccountID INT NULL, AccountNumber VARCHAR(20) NULL, TransactionDate DATETIME NULL,
  TransactionSequence INT NULL, TransactionType VARCHAR(20) NULL, Narrative1 VARCHAR(100) NULL, Narrative2 VARCHAR(50) NULL, Narrative3 VARCHAR(50) NULL,
  Narrative4 VARCHAR(50) NULL, Narrative5 VARCHAR(50) NULL, TransactionValue DECIMAL(19,4) NOT NULL DEFAULT 0, LinkedExpenseID INT NULL,
  LinkedIncomeID INT NULL, LinkedJobID INT NULL, ISOCurrencyCode CHAR(3) NULL, ImportBatchNumber INT NULL, OrgID VARCHAR(10) NULL,
  Reconciled TINYINT(1) NOT NULL DEFAULT 0, ReconciledDate DATETIME NULL, ReconciledUser VARCHAR(10) NULL,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL,
  KEY IX_tblBankTransaction_Account (BankAccountID, TransactionDate), KEY IX_tblBankTransaction_Batch (ImportBatchNumber)
);
