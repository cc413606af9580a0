DELIMITER //
CREATE OR REPLACE PROCEDURE uspInsertBankTransaction(IN ID INT, IN BranchID INT, IN BankAccountID INT, IN AccountNumber VARCHAR(20),
  IN TransactionDate DATETIME, IN TransactionSequence INT, IN TransactionType VARCHAR(20), IN Narrative1 VARCHAR(100), IN Narrative2 VARCHAR(50),
  IN Narrative3 VARCHAR(50), IN Narrative4 VARCHAR(50), IN Narrative5 VARCHAR(50), IN TransactionValue DECIMAL(19,4), IN LinkedExpenseID INT,
  IN LinkedIncomeID INT, IN ISOCurrencyCode CHAR(3), IN LastUpdatedUser VARCHAR(10), IN ImportBatchNumber INT, IN OrgID VARCHAR(10),
  IN Reconciled TINYINT(1), IN ReconciledDate DATETIME, IN ReconciledUser VARCHAR(10))
BEGIN
  INSERT INTO tblBankTransaction (BranchID, BankAccountID, AccountNumber, TransactionDate, TransactionSequence, TransactionType, Narrative1, Narrative2,
    Narrative3, Narrative4, Narrative5, TransactionValue, LinkedExpenseID, LinkedIncomeID, ISOCurrencyCode, ImportBatchNumber, OrgID, Reconciled,
    ReconciledDate, ReconciledUser, LastUpdatedTime, LastUpdatedUser)
  VALUES (BranchID, BankAccountID, AccountNumber, TransactionDate, TransactionSequence, TransactionType, Narrative1, Narrative2, Narrative3,
    Narrative4, Narrative5, IFNULL(TransactionValue, 0), LinkedExpenseID, LinkedIncomeID, ISOCurrencyCode, ImportBatchNumber, OrgID,
    IFNULL(Reconciled, 0), ReconciledDate, ReconciledUser, NOW(), LastUpdatedUser);
END //

CREATE OR REPLACE PROCEDURE uspUpdateBankTransaction(IN ID INT, IN BranchID INT, IN BankAccountID INT, IN AccountNumber VARCHAR(20),
  IN TransactionDate DATETIME, IN TransactionSequence INT, IN TransactionType VARCHAR(20), IN Narrative1 VARCHAR(100), IN Narrative2 VARCHAR(50),
  IN Narrative3 VARCHAR(50), IN Narrative4 VARCHAR(50), IN Narrative5 VARCHAR(50), IN TransactionValue DECIMAL(19,4), IN LinkedExpenseID INT,
  IN LinkedIncomeID INT, IN ISOCurrencyCode CHAR(3), IN LastUpdatedUser VARCHAR(10), IN ImportBatchNumber INT, IN OrgID VARCHAR(10),
  IN Reconciled TINYINT(1), IN ReconciledDate DATETIME, IN ReconciledUser VARCHAR(10))
BEGIN
  UPDATE tblBankTransaction b SET b.BranchID = BranchID, b.BankAccountID = BankAccountID, b.AccountNumber = AccountNumber,
    b.TransactionDate = TransactionDate, b.TransactionSequence = TransactionSequence, b.TransactionType = TransactionType, b.Narrative1 = Narrative1,
    b.Narrative2 = Narrative2, b.Narrative3 = Narrative3, b.Narrative4 = Narrative4, b.Narrative5 = Narrative5,
    b.TransactionValue = IFNULL(TransactionValue, 0), b.LinkedExpenseID = LinkedExpenseID, b.LinkedIncomeID = LinkedIncomeID,
    b.ISOCurrencyCode = ISOCurrencyCode, b.ImportBatchNumber = ImportBatchNumber, b.OrgID = OrgID, b.Reconciled = IFNULL(Reconciled, 0),
    b.ReconciledDate = ReconciledDate, b.ReconciledUser = ReconciledUser, b.LastUpdatedTime = NOW(), b.LastUpdatedUser = LastUpdatedUser
  WHERE b.ID = ID;
END //

-- Deletes an imported statement; ReturnCode 50000 (nothing deleted) when a line falls on or before the locked date, else 0.
CREATE OR REPLACE PROCEDURE uspDeleteAllBankTransactionsByBatchNumber(IN ImportBatchNumber INT, OUT ReturnCode INT)
BEGIN
  DECLARE locked DATETIME;
  CALL uspGetLockedDate(locked);
  IF locked IS NOT NULL AND EXISTS (SELECT 1 FROM tblBankTransaction b WHERE b.ImportBatchNumber = ImportBatchNumber AND b.TransactionDate <= locked) THEN
    SET ReturnCode = 50000;
  ELSE
    DELETE FROM tblBankTransaction WHERE tblBankTransaction.ImportBatchNumber = ImportBatchNumber;
    SET ReturnCode = 0;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspCheckBankTransactionsInDateRange(IN BankAccountID INT, IN StartDate DATETIME, IN EndDate DATETIME, OUT TotalRecs INT)
BEGIN
  SELECT COUNT(*) INTO TotalRecs FROM tblBankTransaction b
  WHERE b.BankAccountID = BankAccountID AND (StartDate IS NULL OR b.TransactionDate >= StartDate)
    AND (EndDate IS NULL OR b.TransactionDate < EndDate + INTERVAL 1 DAY);
END //

CREATE OR REPLACE PROCEDURE uspCheckBankTransactionExists(IN BankAccountID INT, IN TransactionDate DATETIME, IN Narrative1 VARCHAR(100),
  IN TransactionValue DECIMAL(19,4), OUT TotalRecs INT)
BEGIN
  SELECT COUNT(*) INTO TotalRecs FROM tblBankTransaction b
  WHERE b.BankAccountID = BankAccountID AND b.TransactionValue = TransactionValue AND IFNULL(b.Narrative1, '') = IFNULL(Narrative1, '')
    AND (TransactionDate IS NULL OR DATE(b.TransactionDate) = DATE(TransactionDate));
END //

CREATE OR REPLACE PROCEDURE uspReconcileBankTransaction(IN ID INT, IN UserID VARCHAR(10))
BEGIN
  UPDATE tblBankTransaction b SET b.Reconciled = 1, b.ReconciledDate = NOW(), b.ReconciledUser = UserID, b.LastUpdatedTime = NOW(), b.LastUpdatedUser = UserID
  WHERE b.ID = ID;
END //

-- Links the line to an income entry and reconciles both; a NULL IncomeID undoes the link and the line's reconciliation.
CREATE OR REPLACE PROCEDURE uspReconcileBankTransactionIncome(IN ID INT, IN IncomeID INT, IN UserID VARCHAR(10))
BEGIN
  UPDATE tblIncome i JOIN tblBankTransaction b ON b.LinkedIncomeID = i.ID AND b.ID = ID
  SET i.Reconciled = 0, i.ReconciledDate = NULL, i.ReconciledUser = NULL WHERE IncomeID IS NULL;
  UPDATE tblBankTransaction b SET b.LinkedIncomeID = IncomeID, b.Reconciled = IncomeID IS NOT NULL, b.ReconciledDate = IF(IncomeID IS NULL, NULL, NOW()),
    b.ReconciledUser = IF(IncomeID IS NULL, NULL, UserID), b.LastUpdatedTime = NOW(), b.LastUpdatedUser = UserID
  WHERE b.ID = ID;
  UPDATE tblIncome i SET i.Reconciled = 1, i.ReconciledDate = NOW(), i.ReconciledUser = UserID WHERE i.ID = IncomeID;
END //

CREATE OR REPLACE PROCEDURE uspReconcileBankTransactionExpense(IN ID INT, IN ExpenseID INT, IN UserID VARCHAR(10))
BEGIN
  UPDATE tblExpense e JOIN tblBankTransaction b ON b.LinkedExpenseID = e.ID AND b.ID = ID
  SET e.Reconciled = 0, e.ReconciledDate = NULL, e.ReconciledUser = NULL WHERE ExpenseID IS NULL;
  UPDATE tblBankTransaction b SET b.LinkedExpenseID = ExpenseID, b.Reconciled = ExpenseID IS NOT NULL,
    b.ReconciledDate = IF(ExpenseID IS NULL, NULL, NOW()), b.ReconciledUser = IF(ExpenseID IS NULL, NULL, UserID), b.LastUpdatedTime = NOW(),
    b.LastUpdatedUser = UserID
  WHERE b.ID = ID;
  UPDATE tblExpense e SET e.Reconciled = 1, e.ReconciledDate = NOW(), e.ReconciledUser = UserID WHERE e.ID = ExpenseID;
END //

CREATE OR REPLACE PROCEDURE uspReconcileBankTransactionJob(IN ID INT, IN JobID INT, IN UserID VARCHAR(10))
BEGIN
  UPDATE tblJobHeader j JOIN tblBankTransaction b ON b.LinkedJobID = j.ID AND b.ID = ID
  SET j.Reconciled = 0, j.ReconciledDate = NULL, j.ReconciledUser = NULL WHERE JobID IS NULL;
  UPDATE tblBankTransaction b SET b.LinkedJobID = JobID, b.Reconciled = JobID IS NOT NULL, b.ReconciledDate = IF(JobID IS NULL, NULL, NOW()),
    b.ReconciledUser = IF(JobID IS NULL, NULL, UserID), b.LastUpdatedTime = NOW(), b.LastUpdatedUser = UserID
  WHERE b.ID = ID;
  UPDATE tblJobHeader j SET j.Reconciled = 1, j.ReconciledDate = NOW(), j.ReconciledUser = UserID WHERE j.ID = JobID;
END //

-- Reconciles each unreconciled cheque line of the account with the one unreconciled expense of the branch paid by that cheque:
-- its payment ref (the cheque number) is in the line's narrative or sequence and its gross is the line's value.
CREATE OR REPLACE PROCEDURE uspAutoReconcileCheques(IN BranchID INT, IN BankAccountID INT)
BEGIN
  CREATE OR REPLACE TEMPORARY TABLE LedgerChequeMatch AS
    SELECT b.ID AS LineID, MIN(e.ID) AS ExpenseID FROM tblBankTransaction b
    JOIN tblExpense e ON e.BranchID = BranchID AND e.Reconciled = 0 AND TRIM(IFNULL(e.PaymentRef, '')) REGEXP '^[0-9]+$'
      AND e.ValueGross = ABS(b.TransactionValue)
      AND (b.TransactionSequence = CAST(TRIM(e.PaymentRef) AS INT) OR CONCAT(' ', IFNULL(b.Narrative1, ''), ' ', IFNULL(b.Narrative2, ''), ' ')
        REGEXP CONCAT('[^0-9]0*', CAST(TRIM(e.PaymentRef) AS INT), '[^0-9]'))
    WHERE b.BankAccountID = BankAccountID AND b.Reconciled = 0 AND b.LinkedExpenseID IS NULL
      AND CONCAT(IFNULL(b.TransactionType, ''), ' ', IFNULL(b.Narrative1, '')) REGEXP 'CHQ|CHEQUE'
    GROUP BY b.ID HAVING COUNT(*) = 1;
  UPDATE tblBankTransaction b JOIN LedgerChequeMatch m ON m.LineID = b.ID
  SET b.LinkedExpenseID = m.ExpenseID, b.Reconciled = 1, b.ReconciledDate = NOW(), b.ReconciledUser = 'AUTO', b.LastUpdatedTime = NOW();
  UPDATE tblExpense e JOIN LedgerChequeMatch m ON m.ExpenseID = e.ID
  SET e.Reconciled = 1, e.ReconciledDate = NOW(), e.ReconciledUser = 'AUTO', e.BankAccountID = IFNULL(e.BankAccountID, BankAccountID);
  DROP TEMPORARY TABLE LedgerChequeMatch;
END //
DELIMITER ;
