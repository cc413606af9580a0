DELIMITER //
CREATE OR REPLACE PROCEDURE uspInsertIncome(IN BranchID INT, IN TypeOfIncome VARCHAR(1), IN IncomeType VARCHAR(50), IN Ref VARCHAR(2048), IN InvoiceNumber INT,
  IN InvoiceDate DATETIME, IN ClientID VARCHAR(10), IN ClientName VARCHAR(100), IN ClientRef VARCHAR(50), IN Notes VARCHAR(2048), IN VATNumber VARCHAR(15),
  IN VATRate DECIMAL(9,4), IN NonVAT VARCHAR(1), IN ECSupply VARCHAR(1), IN ValueNet DECIMAL(19,4), IN ValueVAT DECIMAL(19,4), IN ValueGross DECIMAL(19,4),
  IN PaymentDate DATETIME, IN PaymentStatus VARCHAR(1), IN PaymentMethod VARCHAR(1), IN PaymentRef VARCHAR(50), IN UserID VARCHAR(10),
  IN ConfirmedEntry VARCHAR(1), IN AdjustmentType VARCHAR(1), IN Department VARCHAR(50), IN Flag VARCHAR(1), IN ISOCurrencyCode CHAR(3),
  IN BaseISOCurrencyCode CHAR(3), IN PropertyID INT, IN BankedDate DATETIME, IN Filename VARCHAR(250), IN Reconciled TINYINT(1),
  IN ReconciledDate DATETIME, IN ReconciledUser VARCHAR(10), IN BankAccountID INT, OUT `Identity` INT)
BEGIN
  INSERT INTO tblIncome (TypeOfIncome, IncomeType, Ref, InvoiceNumber, InvoiceDate, ClientID, ClientName, ClientRef, Notes, VATNumber, VATRate, NonVAT,
    ECSupply, ValueNet, ValueVAT, ValueGross, PaymentDate, PaymentStatus, PaymentMethod, PaymentRef, DateAdded, UserID, AdjustmentType, Department, Flag,
    ISOCurrencyCode, BaseISOCurrencyCode, BaseCurrencyValueNet, BaseCurrencyValueVAT, BaseCurrencyValueGross, ConfirmedEntry, LastUpdatedTime,
    LastUpdatedUser, BranchID, PropertyID, BankedDate, Filename, Reconciled, ReconciledDate, ReconciledUser, BankAccountID)
  VALUES (TypeOfIncome, IncomeType, Ref, InvoiceNumber, InvoiceDate, ClientID, ClientName, ClientRef, Notes, VATNumber, VATRate, NonVAT,
    ECSupply, IFNULL(ValueNet, 0), IFNULL(ValueVAT, 0), IFNULL(ValueGross, 0), PaymentDate, PaymentStatus, PaymentMethod, PaymentRef, NOW(), UserID,
    AdjustmentType, Department, Flag, ISOCurrencyCode, BaseISOCurrencyCode,
    LedgerBaseValue(ValueNet, ISOCurrencyCode, BaseISOCurrencyCode, IFNULL(InvoiceDate, NOW())),
    LedgerBaseValue(ValueVAT, ISOCurrencyCode, BaseISOCurrencyCode, IFNULL(InvoiceDate, NOW())),
    LedgerBaseValue(ValueGross, ISOCurrencyCode, BaseISOCurrencyCode, IFNULL(InvoiceDate, NOW())),
    IFNULL(ConfirmedEntry, 'Y'), NOW(), UserID, BranchID, PropertyID, BankedDate, Filename, IFNULL(Reconciled, 0), ReconciledDate, ReconciledUser, BankAccountID);
  SET `Identity` = LAST_INSERT_ID();
END //

CREATE OR REPLACE PROCEDURE uspUpdateIncome(IN ID INT, IN BranchID INT, IN BankAccountID INT, IN TypeOfIncome VARCHAR(1), IN IncomeType VARCHAR(50),
  IN Ref VARCHAR(2048), IN InvoiceNumber INT, IN InvoiceDate DATETIME, IN ClientID VARCHAR(10), IN ClientName VARCHAR(100), IN ClientRef VARCHAR(50),
  IN Notes VARCHAR(2048), IN VATNumber VARCHAR(15), IN VATRate DECIMAL(9,4), IN NonVAT VARCHAR(1), IN ECSupply VARCHAR(1), IN ValueNet DECIMAL(19,4),
  IN ValueVAT DECIMAL(19,4), IN ValueGross DECIMAL(19,4), IN PaymentDate DATETIME, IN PaymentStatus VARCHAR(1), IN PaymentMethod VARCHAR(1),
  IN PaymentRef VARCHAR(50), IN UserID VARCHAR(10), IN AdjustmentType VARCHAR(1), IN Department VARCHAR(50), IN Flag VARCHAR(1), IN ISOCurrencyCode CHAR(3),
  IN BaseISOCurrencyCode CHAR(3), IN PropertyID INT, IN BankedDate DATETIME, IN Filename VARCHAR(250), IN Reconciled TINYINT(1),
  IN ReconciledDate DATETIME, IN ReconciledUser VARCHAR(10))
BEGIN
  UPDATE tblIncome i SET i.BranchID = BranchID, i.BankAccountID = BankAccountID, i.TypeOfIncome = TypeOfIncome, i.IncomeType = IncomeType, i.Ref = Ref,
    i.InvoiceNumber = InvoiceNumber, i.InvoiceDate = InvoiceDate, i.ClientID = ClientID, i.ClientName = ClientName, i.ClientRef = ClientRef, i.Notes = Notes,
    i.VATNumber = VATNumber, i.VATRate = VATRate, i.NonVAT = NonVAT, i.ECSupply = ECSupply, i.ValueNet = IFNULL(ValueNet, 0),
    i.ValueVAT = IFNULL(ValueVAT, 0), i.ValueGross = IFNULL(ValueGross, 0), i.PaymentDate = PaymentDate, i.PaymentStatus = PaymentStatus,
    i.PaymentMethod = PaymentMethod, i.PaymentRef = PaymentRef, i.AdjustmentType = AdjustmentType, i.Department = Department, i.Flag = Flag,
    i.ISOCurrencyCode = ISOCurrencyCode, i.BaseISOCurrencyCode = BaseISOCurrencyCode,
    i.BaseCurrencyValueNet = LedgerBaseValue(ValueNet, ISOCurrencyCode, BaseISOCurrencyCode, IFNULL(InvoiceDate, i.DateAdded)),
    i.BaseCurrencyValueVAT = LedgerBaseValue(ValueVAT, ISOCurrencyCode, BaseISOCurrencyCode, IFNULL(InvoiceDate, i.DateAdded)),
    i.BaseCurrencyValueGross = LedgerBaseValue(ValueGross, ISOCurrencyCode, BaseISOCurrencyCode, IFNULL(InvoiceDate, i.DateAdded)),
    i.PropertyID = PropertyID, i.BankedDate = BankedDate, i.Filename = Filename, i.Reconciled = IFNULL(Reconciled, 0), i.ReconciledDate = ReconciledDate,
    i.ReconciledUser = ReconciledUser, i.LastUpdatedTime = NOW(), i.LastUpdatedUser = UserID
  WHERE i.ID = ID;
END //

-- Columns by the positions Income.Read reads; the second set counts the prepayments/accruals spread from this entry.
CREATE OR REPLACE PROCEDURE uspReadIncome(IN ID INT)
BEGIN
  SELECT i.ID, i.TypeOfIncome, i.IncomeType, i.Ref, i.InvoiceNumber, i.InvoiceDate, i.ClientID, i.ClientName, i.ClientRef, i.Notes, i.VATNumber,
    i.VATRate, i.NonVAT, i.ECSupply, i.ValueNet, i.ValueVAT, i.ValueGross, i.PaymentDate, i.PaymentStatus, i.PaymentMethod, i.PaymentRef, i.DateAdded,
    i.UserID, i.LockUser, i.AdjustmentType, i.Department, i.Flag, i.ISOCurrencyCode, i.BaseISOCurrencyCode, i.BaseCurrencyValueNet,
    i.BaseCurrencyValueVAT, i.BaseCurrencyValueGross, i.ConfirmedEntry, i.JobID, i.LastUpdatedTime, i.LastUpdatedUser, i.BranchID, i.PropertyID,
    i.BankedDate, i.Filename, i.Reconciled, i.ReconciledDate, i.ReconciledUser, i.BankAccountID
  FROM tblIncome i WHERE i.ID = ID;
  CALL LedgerPrePayAccrualCount(NULL, ID);
END //

CREATE OR REPLACE PROCEDURE uspDeleteIncome(IN ID INT)
BEGIN
  UPDATE tblBankTransaction b SET b.LinkedIncomeID = NULL, b.Reconciled = 0, b.ReconciledDate = NULL, b.ReconciledUser = NULL WHERE b.LinkedIncomeID = ID;
  DELETE FROM tblIncome WHERE tblIncome.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspReconcileIncome(IN ID INT, IN UserID VARCHAR(10))
BEGIN
  UPDATE tblIncome i SET i.Reconciled = 1, i.ReconciledDate = NOW(), i.ReconciledUser = UserID, i.LastUpdatedTime = NOW(), i.LastUpdatedUser = UserID
  WHERE i.ID = ID;
END //

-- The income entries of a branch for one client, department and invoice day (in Income.Populate's column positions).
CREATE OR REPLACE PROCEDURE uspGetDeptIncomeByDate(IN BranchID INT, IN ClientName VARCHAR(100), IN InvoiceDate DATETIME, IN Department VARCHAR(50))
BEGIN
  SELECT i.ID, i.TypeOfIncome, i.IncomeType, i.Ref, i.InvoiceNumber, i.InvoiceDate, i.ClientID, i.ClientName, i.ClientRef, i.Notes, i.VATNumber,
    i.VATRate, i.NonVAT, i.ECSupply, i.ValueNet, i.ValueVAT, i.ValueGross, i.PaymentDate, i.PaymentStatus, i.PaymentMethod, i.PaymentRef, i.DateAdded,
    i.UserID, i.LockUser, i.AdjustmentType, i.Department, i.Flag, i.ISOCurrencyCode, i.BaseISOCurrencyCode, i.BaseCurrencyValueNet,
    i.BaseCurrencyValueVAT, i.BaseCurrencyValueGross, i.ConfirmedEntry, i.JobID, i.LastUpdatedTime, i.LastUpdatedUser, i.BranchID
  FROM tblIncome i
  WHERE i.BranchID = BranchID AND i.ClientName = ClientName AND i.Department = Department AND DATE(i.InvoiceDate) = DATE(InvoiceDate)
  ORDER BY i.ID;
END //

-- Unreconciled receipts of a branch for a bank line's value paid within the day variance of its date (import matching).
CREATE OR REPLACE PROCEDURE uspGetIncomeForDateValue(IN BranchID INT, IN PaymentDate DATETIME, IN ValueGross DECIMAL(19,4), IN ImportDateDaysVariance INT)
BEGIN
  SELECT i.ID, i.IncomeType, i.Ref, i.InvoiceDate, IFNULL(i.ClientName, '') AS ClientName, i.ValueNet, i.ValueVAT, i.ValueGross, i.PaymentMethod,
    i.PaymentRef, i.PaymentDate, i.Department, i.DateAdded, i.BankAccountID
  FROM tblIncome i
  WHERE i.BranchID = BranchID AND i.ValueGross = ValueGross AND i.Reconciled = 0
    AND DATE(IFNULL(i.PaymentDate, i.InvoiceDate)) BETWEEN DATE(PaymentDate) - INTERVAL IFNULL(ImportDateDaysVariance, 0) DAY
      AND DATE(PaymentDate) + INTERVAL IFNULL(ImportDateDaysVariance, 0) DAY
  ORDER BY ABS(DATEDIFF(IFNULL(i.PaymentDate, i.InvoiceDate), PaymentDate)), i.ID;
END //
DELIMITER ;
