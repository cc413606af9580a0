DELIMITER //
CREATE OR REPLACE PROCEDURE uspInsertExpense(IN ID INT, IN BranchID INT, IN TypeOfExpense VARCHAR(1), IN PurchaseType VARCHAR(50), IN Ref VARCHAR(1024),
  IN InvoiceNumber INT, IN InvoiceDate DATETIME, IN SupplierID VARCHAR(10), IN SupplierPersonID VARCHAR(10), IN SupplierName VARCHAR(100),
  IN SupplierRef VARCHAR(50), IN Notes VARCHAR(2048), IN VATNumber VARCHAR(15), IN VATRate DECIMAL(9,4), IN NonVAT VARCHAR(1), IN ECSupply VARCHAR(1),
  IN ValueNet DECIMAL(19,4), IN ValueVAT DECIMAL(19,4), IN ValueGross DECIMAL(19,4), IN PaymentDate DATETIME, IN PaymentStatus VARCHAR(1),
  IN PaymentMethod VARCHAR(1), IN PaymentRef VARCHAR(50), IN UserID VARCHAR(10), IN AdjustmentType VARCHAR(1), IN Department VARCHAR(50),
  IN Flag VARCHAR(1), IN ISOCurrencyCode CHAR(3), IN BaseISOCurrencyCode CHAR(3), IN TillPayment TINYINT(1), IN PropertyID INT, IN BankedDate DATETIME,
  IN Filename VARCHAR(250), IN Reconciled TINYINT(1), IN ReconciledDate DATETIME, IN ReconciledUser VARCHAR(10), IN BankAccountID INT,
  IN ConfirmedEntry VARCHAR(1), OUT `Identity` INT)
BEGIN
  INSERT INTO tblExpense (TypeOfExpense, PurchaseType, Ref, InvoiceNumber, InvoiceDate, SupplierID, SupplierName, SupplierRef, Notes, VATNumber, VATRate,
    NonVAT, ECSupply, ValueNet, ValueVAT, ValueGross, PaymentDate, PaymentStatus, PaymentMethod, PaymentRef, DateAdded, UserID, AdjustmentType,
    Department, Flag, ISOCurrencyCode, BaseISOCurrencyCode, BaseCurrencyValueNet, BaseCurrencyValueVAT, BaseCurrencyValueGross, ConfirmedEntry,
    LastUpdatedTime, LastUpdatedUser, BranchID, TillPayment, PropertyID, BankedDate, SupplierPersonID, Filename, Reconciled, ReconciledDate,
    ReconciledUser, BankAccountID)
  VALUES (TypeOfExpense, PurchaseType, Ref, InvoiceNumber, InvoiceDate, SupplierID, SupplierName, SupplierRef, Notes, VATNumber, VATRate,
    NonVAT, ECSupply, IFNULL(ValueNet, 0), IFNULL(ValueVAT, 0), IFNULL(ValueGross, 0), PaymentDate, PaymentStatus, PaymentMethod, PaymentRef, NOW(),
    UserID, AdjustmentType, Department, Flag, ISOCurrencyCode, BaseISOCurrencyCode,
    LedgerBaseValue(ValueNet, ISOCurrencyCode, BaseISOCurrencyCode, IFNULL(InvoiceDate, NOW())),
    LedgerBaseValue(ValueVAT, ISOCurrencyCode, BaseISOCurrencyCode, IFNULL(InvoiceDate, NOW())),
    LedgerBaseValue(ValueGross, ISOCurrencyCode, BaseISOCurrencyCode, IFNULL(InvoiceDate, NOW())),
    IFNULL(ConfirmedEntry, 'Y'), NOW(), UserID, BranchID, TillPayment, PropertyID, BankedDate, SupplierPersonID, Filename, IFNULL(Reconciled, 0),
    ReconciledDate, ReconciledUser, BankAccountID);
  SET `Identity` = LAST_INSERT_ID();
END //

CREATE OR REPLACE PROCEDURE uspUpdateExpense(IN ID INT, IN BranchID INT, IN TypeOfExpense VARCHAR(1), IN PurchaseType VARCHAR(50), IN Ref VARCHAR(1024),
  IN InvoiceNumber INT, IN InvoiceDate DATETIME, IN SupplierID VARCHAR(10), IN SupplierPersonID VARCHAR(10), IN SupplierName VARCHAR(100),
  IN SupplierRef VARCHAR(50), IN Notes VARCHAR(2048), IN VATNumber VARCHAR(15), IN VATRate DECIMAL(9,4), IN NonVAT VARCHAR(1), IN ECSupply VARCHAR(1),
  IN ValueNet DECIMAL(19,4), IN ValueVAT DECIMAL(19,4), IN ValueGross DECIMAL(19,4), IN PaymentDate DATETIME, IN PaymentStatus VARCHAR(1),
  IN PaymentMethod VARCHAR(1), IN PaymentRef VARCHAR(50), IN UserID VARCHAR(10), IN AdjustmentType VARCHAR(1), IN Department VARCHAR(50),
  IN Flag VARCHAR(1), IN ISOCurrencyCode CHAR(3), IN BaseISOCurrencyCode CHAR(3), IN TillPayment TINYINT(1), IN PropertyID INT, IN BankedDate DATETIME,
  IN Filename VARCHAR(250), IN Reconciled TINYINT(1), IN ReconciledDate DATETIME, IN ReconciledUser VARCHAR(10), IN BankAccountID INT,
  IN ConfirmedEntry VARCHAR(1), OUT `Identity` INT)
BEGIN
  UPDATE tblExpense e SET e.BranchID = BranchID, e.TypeOfExpense = TypeOfExpense, e.PurchaseType = PurchaseType, e.Ref = Ref,
    e.InvoiceNumber = InvoiceNumber, e.InvoiceDate = InvoiceDate, e.SupplierID = SupplierID, e.SupplierPersonID = SupplierPersonID,
    e.SupplierName = SupplierName, e.SupplierRef = SupplierRef, e.Notes = Notes, e.VATNumber = VATNumber, e.VATRate = VATRate, e.NonVAT = NonVAT,
    e.ECSupply = ECSupply, e.ValueNet = IFNULL(ValueNet, 0), e.ValueVAT = IFNULL(ValueVAT, 0), e.ValueGross = IFNULL(ValueGross, 0),
    e.PaymentDate = PaymentDate, e.PaymentStatus = PaymentStatus, e.PaymentMethod = PaymentMethod, e.PaymentRef = PaymentRef,
    e.AdjustmentType = AdjustmentType, e.Department = Department, e.Flag = Flag, e.ISOCurrencyCode = ISOCurrencyCode,
    e.BaseISOCurrencyCode = BaseISOCurrencyCode,
    e.BaseCurrencyValueNet = LedgerBaseValue(ValueNet, ISOCurrencyCode, BaseISOCurrencyCode, IFNULL(InvoiceDate, e.DateAdded)),
    e.BaseCurrencyValueVAT = LedgerBaseValue(ValueVAT, ISOCurrencyCode, BaseISOCurrencyCode, IFNULL(InvoiceDate, e.DateAdded)),
    e.BaseCurrencyValueGross = LedgerBaseValue(ValueGross, ISOCurrencyCode, BaseISOCurrencyCode, IFNULL(InvoiceDate, e.DateAdded)),
    e.ConfirmedEntry = IFNULL(ConfirmedEntry, e.ConfirmedEntry), e.TillPayment = TillPayment, e.PropertyID = PropertyID, e.BankedDate = BankedDate,
    e.Filename = Filename, e.Reconciled = IFNULL(Reconciled, 0), e.ReconciledDate = ReconciledDate, e.ReconciledUser = ReconciledUser,
    e.BankAccountID = BankAccountID, e.LastUpdatedTime = NOW(), e.LastUpdatedUser = UserID
  WHERE e.ID = ID;
  SET `Identity` = ID;
END //

-- Four sets as Expense.Read reads them: the header by position, its child expenses, its product lines, the prepayment/accrual count.
CREATE OR REPLACE PROCEDURE uspReadExpense(IN ID INT)
BEGIN
  SELECT e.ID, e.TypeOfExpense, e.PurchaseType, e.Ref, e.InvoiceNumber, e.InvoiceDate, e.SupplierID, e.SupplierName, e.SupplierRef, e.Notes,
    e.VATNumber, e.VATRate, e.NonVAT, e.ECSupply, e.ValueNet, e.ValueVAT, e.ValueGross, e.PaymentDate, e.PaymentStatus, e.PaymentMethod, e.PaymentRef,
    e.DateAdded, e.UserID, e.LockUser, e.AdjustmentType, e.Department, e.Flag, e.ISOCurrencyCode, e.BaseISOCurrencyCode, e.BaseCurrencyValueNet,
    e.BaseCurrencyValueVAT, e.BaseCurrencyValueGross, e.ConfirmedEntry, e.ParentID, e.LastUpdatedTime, e.LastUpdatedUser, e.BranchID, e.TillPayment,
    e.PropertyID, e.BankedDate, e.SupplierPersonID, e.Filename, e.Reconciled, e.ReconciledDate, e.ReconciledUser, e.BankAccountID
  FROM tblExpense e WHERE e.ID = ID;
  SELECT c.ID, c.PurchaseType, c.Department, c.ValueNet, c.ValueVAT, c.ValueGross, c.Ref FROM tblExpense c WHERE c.ParentID = ID ORDER BY c.ID;
  CALL LedgerExpenseProducts(ID);
  CALL LedgerPrePayAccrualCount(ID, NULL);
END //

-- Removes the expense, its product lines and the links to it (child expenses become stand-alone, bank lines unreconciled).
CREATE OR REPLACE PROCEDURE uspDeleteExpense(IN ID INT)
BEGIN
  DELETE FROM tblExpenseProduct WHERE tblExpenseProduct.ExpenseID = ID;
  UPDATE tblBankTransaction b SET b.LinkedExpenseID = NULL, b.Reconciled = 0, b.ReconciledDate = NULL, b.ReconciledUser = NULL WHERE b.LinkedExpenseID = ID;
  UPDATE tblPurchaseOrderHeader h SET h.LinkedExpenseID = NULL WHERE h.LinkedExpenseID = ID;
  CALL uspDeleteChildExpenses(ID);
  DELETE FROM tblExpense WHERE tblExpense.ID = ID;
END //

-- Unlinks the child expenses of parent ID.
CREATE OR REPLACE PROCEDURE uspDeleteChildExpenses(IN ID INT)
BEGIN
  UPDATE tblExpense e SET e.ParentID = NULL WHERE e.ParentID = ID;
END //

CREATE OR REPLACE PROCEDURE uspInsertChildExpense(IN ID INT, IN ParentID INT)
BEGIN
  IF ID = ParentID THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'An expense can not be its own parent';
  END IF;
  UPDATE tblExpense e SET e.ParentID = ParentID WHERE e.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspGetExpenseParentID(IN ExpenseID INT, OUT ParentID INT)
BEGIN
  SELECT IFNULL(MAX(e.ParentID), 0) INTO ParentID FROM tblExpense e WHERE e.ID = ExpenseID;
END //

CREATE OR REPLACE PROCEDURE uspReconcileExpense(IN ID INT, IN UserID VARCHAR(10))
BEGIN
  UPDATE tblExpense e SET e.Reconciled = 1, e.ReconciledDate = NOW(), e.ReconciledUser = UserID, e.LastUpdatedTime = NOW(), e.LastUpdatedUser = UserID
  WHERE e.ID = ID;
END //

-- Reconciles and, for an unpaid expense, records it as paid today (payment and banked date, status P).
CREATE OR REPLACE PROCEDURE uspReconcileExpenseWithPaymentDetails(IN ID INT, IN UserID VARCHAR(10))
BEGIN
  UPDATE tblExpense e SET e.Reconciled = 1, e.ReconciledDate = NOW(), e.ReconciledUser = UserID, e.PaymentStatus = 'P',
    e.PaymentDate = IFNULL(e.PaymentDate, CURDATE()), e.BankedDate = IFNULL(e.BankedDate, IFNULL(e.PaymentDate, CURDATE())),
    e.LastUpdatedTime = NOW(), e.LastUpdatedUser = UserID
  WHERE e.ID = ID;
END //

-- Standard check: an expense of the branch and bank account with this gross paid that day, matching invoice date and ref where given.
CREATE OR REPLACE PROCEDURE uspCheckExpenseExists(IN BranchID INT, IN BankAccountID INT, IN PaymentDate DATETIME, IN ValueGross DECIMAL(19,4),
  IN InvoiceDate DATETIME, IN Ref VARCHAR(1024), IN OrgID VARCHAR(10), IN OrgName VARCHAR(100), OUT TotalRecs INT)
BEGIN
  SELECT COUNT(*) INTO TotalRecs FROM tblExpense e
  WHERE e.BranchID = BranchID AND (BankAccountID IS NULL OR e.BankAccountID = BankAccountID) AND e.ValueGross = ValueGross
    AND (PaymentDate IS NULL OR DATE(e.PaymentDate) = DATE(PaymentDate)) AND (InvoiceDate IS NULL OR DATE(e.InvoiceDate) = DATE(InvoiceDate))
    AND (Ref IS NULL OR e.Ref = Ref);
END //

-- Import check: as the standard one, matched on the supplier (ID, else name) instead of invoice date and ref.
CREATE OR REPLACE PROCEDURE uspCheckExpenseExistsImport(IN BranchID INT, IN BankAccountID INT, IN PaymentDate DATETIME, IN ValueGross DECIMAL(19,4),
  IN InvoiceDate DATETIME, IN Ref VARCHAR(1024), IN OrgID VARCHAR(10), IN OrgName VARCHAR(100), OUT TotalRecs INT)
BEGIN
  SELECT COUNT(*) INTO TotalRecs FROM tblExpense e
  WHERE e.BranchID = BranchID AND (BankAccountID IS NULL OR e.BankAccountID = BankAccountID) AND e.ValueGross = ValueGross
    AND (PaymentDate IS NULL OR DATE(e.PaymentDate) = DATE(PaymentDate))
    AND (IF(OrgID IS NULL, OrgName IS NULL OR e.SupplierName = OrgName, e.SupplierID = OrgID OR e.SupplierPersonID = OrgID));
END //

-- Unreconciled payments of a branch for a bank line's value paid within the day variance of its date (import matching).
CREATE OR REPLACE PROCEDURE uspGetExpenseForDateValue(IN BranchID INT, IN PaymentDate DATETIME, IN ValueGross DECIMAL(19,4), IN ImportDateDaysVariance INT)
BEGIN
  SELECT e.ID, e.PurchaseType, e.Ref, e.InvoiceDate, IFNULL(e.SupplierName, '') AS SupplierName, e.ValueNet, e.ValueVAT, e.ValueGross, e.PaymentMethod,
    e.PaymentRef, e.PaymentDate, e.Department, e.DateAdded, e.BankAccountID
  FROM tblExpense e
  WHERE e.BranchID = BranchID AND e.ValueGross = ValueGross AND e.Reconciled = 0
    AND DATE(IFNULL(e.PaymentDate, e.InvoiceDate)) BETWEEN DATE(PaymentDate) - INTERVAL IFNULL(ImportDateDaysVariance, 0) DAY
      AND DATE(PaymentDate) + INTERVAL IFNULL(ImportDateDaysVariance, 0) DAY
  ORDER BY ABS(DATEDIFF(IFNULL(e.PaymentDate, e.InvoiceDate), PaymentDate)), e.ID;
END //

CREATE OR REPLACE PROCEDURE uspUpdateExpenseProduct(IN ID INT, IN ExpenseID INT, IN ProductCode VARCHAR(20), IN UnitPrice DECIMAL(19,4),
  IN Quantity DECIMAL(18,4), IN ValueNET DECIMAL(19,4), IN ValueVAT DECIMAL(19,4), IN ValueGross DECIMAL(19,4), IN TaxIncludedInSellingPrice TINYINT(1),
  IN Comments VARCHAR(254), IN Location VARCHAR(100), IN VATRate DECIMAL(9,4), IN UserID VARCHAR(10), IN ProductSupplierID INT, OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblExpenseProduct (ExpenseID, ProductCode, UnitPrice, Quantity, ValueNET, ValueVAT, ValueGross, TaxIncludedInSellingPrice, Comments,
      Location, VATRate, LastUpdatedTime, LastUpdatedUser, ProductSupplierID)
    VALUES (ExpenseID, ProductCode, IFNULL(UnitPrice, 0), IFNULL(Quantity, 0), IFNULL(ValueNET, 0), IFNULL(ValueVAT, 0), IFNULL(ValueGross, 0),
      TaxIncludedInSellingPrice, Comments, Location, VATRate, NOW(), UserID, ProductSupplierID);
    SET OutID = LAST_INSERT_ID();
  ELSE
    UPDATE tblExpenseProduct p SET p.ExpenseID = ExpenseID, p.ProductCode = ProductCode, p.UnitPrice = IFNULL(UnitPrice, 0), p.Quantity = IFNULL(Quantity, 0),
      p.ValueNET = IFNULL(ValueNET, 0), p.ValueVAT = IFNULL(ValueVAT, 0), p.ValueGross = IFNULL(ValueGross, 0),
      p.TaxIncludedInSellingPrice = TaxIncludedInSellingPrice, p.Comments = Comments, p.Location = Location, p.VATRate = VATRate,
      p.LastUpdatedTime = NOW(), p.LastUpdatedUser = UserID, p.ProductSupplierID = ProductSupplierID
    WHERE p.ID = ID;
    SET OutID = ID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspGetExpenseProduct(IN ID INT)
BEGIN
  SELECT p.ID, p.ExpenseID, p.ProductCode, p.UnitPrice, p.Quantity, p.ValueNET, p.ValueVAT, p.ValueGross, p.TaxIncludedInSellingPrice, p.Comments,
    p.Location, p.VATRate, p.LastUpdatedTime, p.LastUpdatedUser, p.ProductSupplierID
  FROM tblExpenseProduct p WHERE p.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspDeleteExpenseProduct(IN ID INT)
BEGIN
  DELETE FROM tblExpenseProduct WHERE tblExpenseProduct.ID = ID;
END //
DELIMITER ;
