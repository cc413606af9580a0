DELIMITER //
-- A new time entry; TimeStamp defaults to now. Identity returns its ID.
CREATE OR REPLACE PROCEDURE uspInsertBilling(IN CaseID INT, IN FeeEarnerID VARCHAR(50), IN StartTime DATETIME, IN EndTime DATETIME, IN ActiveTimeSeconds INT,
  IN ElapsedTimeSeconds INT, IN NoOfUnits INT, IN TypeOfEntry CHAR(1), IN Narrative VARCHAR(500), IN FileName VARCHAR(250), IN Cost DECIMAL(19,4), IN BranchID INT,
  IN Quantity DECIMAL(18,4), IN UnitCost DECIMAL(19,4), IN `TimeStamp` DATETIME, IN CaseStatusAtTime VARCHAR(50), IN SubFolder VARCHAR(50), IN FixedFeeEntry TINYINT(1),
  IN TypeOfWork VARCHAR(50), IN Category1 VARCHAR(250), IN Category2 VARCHAR(250), IN beaMail TINYINT(1), IN NonChargeable TINYINT(1), OUT Identity INT)
BEGIN
  INSERT INTO tblBilling (CaseID, FeeEarnerID, `TimeStamp`, NoOfUnits, StartTime, EndTime, Narrative, TypeOfEntry, Cost, FileName, BranchID, Quantity, UnitCost,
    CaseStatusAtTime, SubFolder, ActiveTimeSeconds, ElapsedTimeSeconds, FixedFeeEntry, TypeOfWork, Category1, Category2, beAMail, NonChargeable, LastUpdatedTime, LastUpdatedUser)
  VALUES (CaseID, FeeEarnerID, IFNULL(`TimeStamp`, NOW()), NoOfUnits, StartTime, EndTime, Narrative, TypeOfEntry, Cost, FileName, BranchID, Quantity, UnitCost,
    CaseStatusAtTime, SubFolder, ActiveTimeSeconds, ElapsedTimeSeconds, FixedFeeEntry, TypeOfWork, Category1, Category2, beaMail, NonChargeable, NOW(), FeeEarnerID);
  SET Identity = LAST_INSERT_ID();
END //

CREATE OR REPLACE PROCEDURE uspUpdateBilling(IN ID INT, IN CaseID INT, IN FeeEarnerID VARCHAR(50), IN StartTime DATETIME, IN EndTime DATETIME, IN ActiveTimeSeconds INT,
  IN ElapsedTimeSeconds INT, IN NoOfUnits INT, IN TypeOfEntry CHAR(1), IN Narrative VARCHAR(500), IN FileName VARCHAR(250), IN Cost DECIMAL(19,4), IN BranchID INT,
  IN Quantity DECIMAL(18,4), IN UnitCost DECIMAL(19,4), IN `TimeStamp` DATETIME, IN CaseStatusAtTime VARCHAR(50), IN SubFolder VARCHAR(50), IN FixedFeeEntry TINYINT(1),
  IN TypeOfWork VARCHAR(50), IN Category1 VARCHAR(250), IN Category2 VARCHAR(250), IN beaMail TINYINT(1), IN NonChargeable TINYINT(1))
BEGIN
  UPDATE tblBilling b SET b.CaseID = CaseID, b.FeeEarnerID = FeeEarnerID, b.`TimeStamp` = IFNULL(`TimeStamp`, b.`TimeStamp`), b.NoOfUnits = NoOfUnits, b.StartTime = StartTime,
    b.EndTime = EndTime, b.Narrative = Narrative, b.TypeOfEntry = TypeOfEntry, b.Cost = Cost, b.FileName = FileName, b.BranchID = BranchID, b.Quantity = Quantity,
    b.UnitCost = UnitCost, b.CaseStatusAtTime = CaseStatusAtTime, b.SubFolder = SubFolder, b.ActiveTimeSeconds = ActiveTimeSeconds, b.ElapsedTimeSeconds = ElapsedTimeSeconds,
    b.FixedFeeEntry = FixedFeeEntry, b.TypeOfWork = TypeOfWork, b.Category1 = Category1, b.Category2 = Category2, b.beAMail = beaMail, b.NonChargeable = NonChargeable,
    b.LastUpdatedTime = NOW(), b.LastUpdatedUser = FeeEarnerID
  WHERE b.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspDeleteBilling(IN ID INT)
BEGIN
  DELETE b FROM tblBilling b WHERE b.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspRetrieveBillingRecord(IN ID INT)
BEGIN
  SELECT b.ID, b.CaseID, b.FeeEarnerID, b.`TimeStamp`, b.NoOfUnits, b.StartTime, b.EndTime, b.Narrative, b.TypeOfEntry, b.Cost, b.FileName, b.BranchID, b.Quantity,
    b.UnitCost, b.CaseStatusAtTime, b.SubFolder, b.ActiveTimeSeconds, b.ElapsedTimeSeconds, b.FixedFeeEntry, b.TypeOfWork, b.Category1, b.Category2, b.beAMail,
    b.BillingStageID, b.NonChargeable FROM tblBilling b WHERE b.ID = ID;
END //

-- A case's time entries from FromTime (NULL: all), oldest first.
CREATE OR REPLACE PROCEDURE uspRetrieveBillingByCaseID(IN CaseID INT, IN FromTime DATETIME)
BEGIN
  SELECT b.ID, b.CaseID, b.FeeEarnerID, b.`TimeStamp`, b.NoOfUnits, b.StartTime, b.EndTime, b.Narrative, b.TypeOfEntry, b.Cost, b.FileName, b.BranchID, b.Quantity,
    b.UnitCost, b.CaseStatusAtTime, b.SubFolder, b.ActiveTimeSeconds, b.ElapsedTimeSeconds, b.FixedFeeEntry, b.TypeOfWork, b.Category1, b.Category2, b.beAMail,
    b.BillingStageID, b.NonChargeable
  FROM tblBilling b WHERE b.CaseID = CaseID AND (FromTime IS NULL OR b.`TimeStamp` >= FromTime) ORDER BY b.`TimeStamp`, b.ID;
END //

-- The chargeable time entries of a case (0: every case) from FromTime that no billing stage claims yet.
CREATE OR REPLACE PROCEDURE uspRetrieveBillingtoTransfer(IN CaseID INT, IN FromTime DATETIME)
BEGIN
  SELECT b.ID, b.CaseID, b.FeeEarnerID, b.`TimeStamp`, b.NoOfUnits, b.StartTime, b.EndTime, b.Narrative, b.TypeOfEntry, b.Cost, b.FileName, b.BranchID, b.Quantity,
    b.UnitCost, b.CaseStatusAtTime, b.SubFolder, b.ActiveTimeSeconds, b.ElapsedTimeSeconds, b.FixedFeeEntry, b.TypeOfWork, b.Category1, b.Category2, b.beAMail,
    b.BillingStageID, b.NonChargeable
  FROM tblBilling b WHERE (IFNULL(CaseID, 0) = 0 OR b.CaseID = CaseID) AND (FromTime IS NULL OR b.`TimeStamp` >= FromTime)
    AND b.BillingStageID IS NULL AND IFNULL(b.NonChargeable, 0) = 0
  ORDER BY b.CaseID, b.`TimeStamp`, b.ID;
END //

-- ID 0 adds a log entry for UserID; OutID returns its ID.
CREATE OR REPLACE PROCEDURE uspUpdateUserTimeLog(IN ID INT, IN Type CHAR(1), IN StartTime DATETIME, IN EndTime DATETIME, IN UserID VARCHAR(50), OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblUserTimeLog (UserID, Type, StartTime, EndTime, LastUpdatedTime, LastUpdatedUser) VALUES (UserID, Type, StartTime, EndTime, NOW(), UserID);
    SET OutID = LAST_INSERT_ID();
  ELSE
    UPDATE tblUserTimeLog t SET t.Type = Type, t.StartTime = StartTime, t.EndTime = EndTime, t.LastUpdatedTime = NOW(), t.LastUpdatedUser = UserID WHERE t.ID = ID;
    SET OutID = ID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspGetUserTimeLog(IN ID INT)
BEGIN
  SELECT t.ID, t.UserID, t.Type, t.StartTime, t.EndTime, t.LastUpdatedTime, t.LastUpdatedUser FROM tblUserTimeLog t WHERE t.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspDeleteUserTimeLog(IN ID INT)
BEGIN
  DELETE t FROM tblUserTimeLog t WHERE t.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspUpdateInvoiceHeader(IN ID INT, IN BranchID INT, IN Type CHAR(1), IN Status VARCHAR(10), IN Ref VARCHAR(1024), IN ClientRef VARCHAR(1024),
  IN CaseID INT, IN BillingContactID VARCHAR(10), IN InvoiceDate DATETIME, IN InvoiceNumber INT, IN InvoiceFileName VARCHAR(255), IN PaymentTerms INT,
  IN VATNumber VARCHAR(15), IN QuotationValidDays INT, IN Notes VARCHAR(2048), IN Flag TINYINT(1), IN ISOCurrencyCode CHAR(3), IN BaseISOCurrencyCode CHAR(3),
  IN UserID VARCHAR(50), OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblInvoiceHeader (AddedTime, AddedUserID) VALUES (NOW(), UserID);
    SET OutID = LAST_INSERT_ID();
  ELSE
    SET OutID = ID;
  END IF;
  UPDATE tblInvoiceHeader h SET h.BranchID = BranchID, h.Type = Type, h.Status = Status, h.Ref = Ref, h.ClientRef = ClientRef, h.CaseID = CaseID,
    h.BillingContactID = BillingContactID, h.InvoiceDate = InvoiceDate, h.InvoiceNumber = InvoiceNumber, h.InvoiceFileName = InvoiceFileName, h.PaymentTerms = PaymentTerms,
    h.VATNumber = VATNumber, h.QuotationValidDays = QuotationValidDays, h.Notes = Notes, h.Flag = Flag, h.ISOCurrencyCode = ISOCurrencyCode,
    h.BaseISOCurrencyCode = BaseISOCurrencyCode, h.LastUpdatedTime = NOW(), h.LastUpdatedUser = UserID
  WHERE h.ID = OutID;
END //

CREATE OR REPLACE PROCEDURE uspGetInvoiceHeaderV2(IN ID INT)
BEGIN
  SELECT h.ID, h.BranchID, h.Type, h.Status, h.Ref, h.ClientRef, h.CaseID, h.BillingContactID, h.InvoiceDate, h.InvoiceNumber, h.InvoiceFileName, h.PaymentTerms,
    h.VATNumber, h.QuotationValidDays, h.Notes, h.Flag, h.ISOCurrencyCode, h.BaseISOCurrencyCode, h.AddedTime, h.AddedUserID, h.Reconciled, h.ReconciledTime,
    h.ReconciledUser, h.Deleted, h.DeletedReason, h.DeletedUserID, h.DeletedTime, h.LockUser, h.LastUpdatedTime, h.LastUpdatedUser
  FROM tblInvoiceHeader h WHERE h.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspUpdateInvoiceStatus(IN ID INT, IN Status VARCHAR(10), IN UserID VARCHAR(50))
BEGIN
  UPDATE tblInvoiceHeader h SET h.Status = Status, h.LastUpdatedTime = NOW(), h.LastUpdatedUser = UserID WHERE h.ID = ID;
END //

-- The invoice goes with its sections, their lines and its payments.
CREATE OR REPLACE PROCEDURE uspDeleteInvoiceHeader(IN ID INT)
BEGIN
  DELETE d FROM tblInvoiceDetail d JOIN tblInvoiceSection s ON s.ID = d.InvoiceSectionID WHERE s.InvoiceHeaderID = ID;
  DELETE s FROM tblInvoiceSection s WHERE s.InvoiceHeaderID = ID;
  DELETE p FROM tblInvoicePayment p WHERE p.InvoiceHeaderID = ID;
  DELETE h FROM tblInvoiceHeader h WHERE h.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspUpdateInvoiceSection(IN ID INT, IN InvoiceHeaderID INT, IN Description VARCHAR(255), IN Notes VARCHAR(2048), IN UserID VARCHAR(50), OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblInvoiceSection (InvoiceHeaderID, Description, Notes, LastUpdatedTime, LastUpdatedUser) VALUES (InvoiceHeaderID, Description, Notes, NOW(), UserID);
    SET OutID = LAST_INSERT_ID();
  ELSE
    UPDATE tblInvoiceSection s SET s.InvoiceHeaderID = InvoiceHeaderID, s.Description = Description, s.Notes = Notes, s.LastUpdatedTime = NOW(), s.LastUpdatedUser = UserID
    WHERE s.ID = ID;
    SET OutID = ID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspDeleteInvoiceSection(IN ID INT)
BEGIN
  DELETE d FROM tblInvoiceDetail d WHERE d.InvoiceSectionID = ID;
  DELETE s FROM tblInvoiceSection s WHERE s.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspGetInvoiceSections(IN InvoiceHeaderID INT)
BEGIN
  SELECT s.ID, s.InvoiceHeaderID, s.Description, s.Notes, s.LastUpdatedTime, s.LastUpdatedUser FROM tblInvoiceSection s WHERE s.InvoiceHeaderID = InvoiceHeaderID ORDER BY s.ID;
END //

-- Values left NULL are worked out from unit price, quantity and VAT rate (gross when tax is in the unit price); base-currency values NULL in the invoice's own currency copy them.
CREATE OR REPLACE PROCEDURE uspUpdateInvoiceDetail(IN ID INT, IN InvoiceSectionID INT, IN TransactionDate DATETIME, IN Description1 VARCHAR(255), IN Description2 VARCHAR(255),
  IN UnitPrice DECIMAL(19,4), IN Quantity DECIMAL(18,4), IN VATRate DECIMAL(9,4), IN ValueNet DECIMAL(19,4), IN ValueVAT DECIMAL(19,4), IN ValueGross DECIMAL(19,4),
  IN BaseCurrencyValueNet DECIMAL(19,4), IN BaseCurrencyValueVAT DECIMAL(19,4), IN BaseCurrencyValueGross DECIMAL(19,4), IN ISOCurrencyCode CHAR(3),
  IN BaseISOCurrencyCode CHAR(3), IN TaxIncludedInUnitPrice TINYINT(1), IN LinkedTransactionID INT, IN UserID VARCHAR(50), IN InvoiceNumber INT, IN InvoiceDate DATETIME, OUT OutID INT)
BEGIN
  DECLARE amt DECIMAL(19,4) DEFAULT ROUND(IFNULL(UnitPrice, 0) * IFNULL(Quantity, 0), 2);
  DECLARE rate DECIMAL(9,4) DEFAULT IFNULL(VATRate, 0);
  IF ValueNet IS NULL AND ValueVAT IS NULL AND ValueGross IS NULL THEN
    IF IFNULL(TaxIncludedInUnitPrice, 0) = 1 THEN
      SET ValueGross = amt, ValueNet = ROUND(amt * 100 / (100 + rate), 2), ValueVAT = amt - ValueNet;
    ELSE
      SET ValueNet = amt, ValueVAT = ROUND(amt * rate / 100, 2), ValueGross = amt + ValueVAT;
    END IF;
  END IF;
  IF BaseCurrencyValueNet IS NULL AND BaseCurrencyValueVAT IS NULL AND BaseCurrencyValueGross IS NULL AND IFNULL(BaseISOCurrencyCode, ISOCurrencyCode) <=> ISOCurrencyCode THEN
    SET BaseCurrencyValueNet = ValueNet, BaseCurrencyValueVAT = ValueVAT, BaseCurrencyValueGross = ValueGross;
  END IF;
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblInvoiceDetail (InvoiceSectionID) VALUES (InvoiceSectionID);
    SET OutID = LAST_INSERT_ID();
  ELSE
    SET OutID = ID;
  END IF;
  UPDATE tblInvoiceDetail d SET d.InvoiceSectionID = InvoiceSectionID, d.TransactionDate = TransactionDate, d.Description1 = Description1, d.Description2 = Description2,
    d.UnitPrice = UnitPrice, d.Quantity = Quantity, d.VATRate = VATRate, d.ValueNet = ValueNet, d.ValueVAT = ValueVAT, d.ValueGross = ValueGross,
    d.BaseCurrencyValueNet = BaseCurrencyValueNet, d.BaseCurrencyValueVAT = BaseCurrencyValueVAT, d.BaseCurrencyValueGross = BaseCurrencyValueGross,
    d.TaxIncludedInUnitPrice = TaxIncludedInUnitPrice, d.ISOCurrencyCode = ISOCurrencyCode, d.BaseISOCurrencyCode = BaseISOCurrencyCode,
    d.LinkedTransactionID = LinkedTransactionID, d.InvoiceNumber = InvoiceNumber, d.InvoiceDate = InvoiceDate, d.LastUpdatedTime = NOW(), d.LastUpdatedUser = UserID
  WHERE d.ID = OutID;
END //

CREATE OR REPLACE PROCEDURE uspDeleteInvoiceDetail(IN ID INT)
BEGIN
  DELETE d FROM tblInvoiceDetail d WHERE d.ID = ID;
END //

-- The caller (InvoiceSection.GetInvoiceDetails) passes the section's ID as InvoiceHeaderID.
CREATE OR REPLACE PROCEDURE uspGetInvoiceDetails(IN InvoiceHeaderID INT)
BEGIN
  SELECT d.ID, d.InvoiceSectionID, d.TransactionDate, d.Description1, d.Description2, d.UnitPrice, d.Quantity, d.VATRate, d.ValueNet, d.ValueVAT, d.ValueGross,
    d.BaseCurrencyValueNet, d.BaseCurrencyValueVAT, d.BaseCurrencyValueGross, d.TaxIncludedInUnitPrice, d.LastUpdatedTime, d.LastUpdatedUser
  FROM tblInvoiceDetail d WHERE d.InvoiceSectionID = InvoiceHeaderID ORDER BY d.TransactionDate, d.ID;
END //

-- A payment with the ledger coding it is posted with (branch, case, client, invoice number, account, transaction type and categories).
CREATE OR REPLACE PROCEDURE uspUpdateInvoicePayment(IN ID INT, IN InvoiceHeaderID INT, IN TransactionID INT, IN PaymentDate DATETIME, IN PaymentStatus CHAR(1),
  IN PaymentMethod CHAR(1), IN PaymentRef VARCHAR(255), IN ValueNet DECIMAL(19,4), IN ValueVAT DECIMAL(19,4), IN ValueGross DECIMAL(19,4), IN ISOCurrencyCode CHAR(3),
  IN BaseISOCurrencyCode CHAR(3), IN BaseCurrencyPaymentValue DECIMAL(19,4), IN BaseCurrencyValueNet DECIMAL(19,4), IN BaseCurrencyValueVAT DECIMAL(19,4),
  IN BaseCurrencyValueGross DECIMAL(19,4), IN BranchID INT, IN CaseID INT, IN ClientID VARCHAR(10), IN InvoiceNumber INT, IN AccountNumber INT, IN TransactionTypeID INT,
  IN PaymentTransactionCategory1Code VARCHAR(10), IN PaymentTransactionCategory2Code VARCHAR(10), IN UserID VARCHAR(50), OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblInvoicePayment (InvoiceHeaderID) VALUES (InvoiceHeaderID);
    SET OutID = LAST_INSERT_ID();
  ELSE
    SET OutID = ID;
  END IF;
  UPDATE tblInvoicePayment p SET p.InvoiceHeaderID = InvoiceHeaderID, p.TransactionID = TransactionID, p.PaymentDate = PaymentDate, p.PaymentStatus = PaymentStatus,
    p.PaymentMethod = PaymentMethod, p.PaymentRef = PaymentRef, p.ValueNet = ValueNet, p.ValueVAT = ValueVAT, p.ValueGross = ValueGross, p.ISOCurrencyCode = ISOCurrencyCode,
    p.BaseISOCurrencyCode = BaseISOCurrencyCode, p.BaseCurrencyPaymentValue = BaseCurrencyPaymentValue, p.BaseCurrencyValueNet = BaseCurrencyValueNet,
    p.BaseCurrencyValueVAT = BaseCurrencyValueVAT, p.BaseCurrencyValueGross = BaseCurrencyValueGross, p.BranchID = BranchID, p.CaseID = CaseID, p.ClientID = ClientID,
    p.InvoiceNumber = InvoiceNumber, p.AccountNumber = AccountNumber, p.TransactionTypeID = TransactionTypeID,
    p.PaymentTransactionCategory1Code = PaymentTransactionCategory1Code, p.PaymentTransactionCategory2Code = PaymentTransactionCategory2Code,
    p.LastUpdatedTime = NOW(), p.LastUpdatedUser = UserID
  WHERE p.ID = OutID;
END //

CREATE OR REPLACE PROCEDURE uspDeleteInvoicePayment(IN ID INT)
BEGIN
  DELETE p FROM tblInvoicePayment p WHERE p.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspGetInvoicePayments(IN InvoiceHeaderID INT)
BEGIN
  SELECT p.ID, p.InvoiceHeaderID, p.TransactionID, p.PaymentDate, p.PaymentStatus, p.PaymentMethod, p.PaymentRef, p.ValueNet, p.ValueVAT, p.ValueGross,
    p.ISOCurrencyCode, p.BaseISOCurrencyCode, p.BaseCurrencyPaymentValue, p.BaseCurrencyValueNet, p.BaseCurrencyValueVAT, p.BaseCurrencyValueGross,
    p.LastUpdatedTime, p.LastUpdatedUser
  FROM tblInvoicePayment p WHERE p.InvoiceHeaderID = InvoiceHeaderID ORDER BY p.PaymentDate, p.ID;
END //

CREATE OR REPLACE PROCEDURE uspUpdatePrePayAccrual(IN ID INT, IN Type CHAR(1), IN ExpenseID INT, IN IncomeId INT, IN JobID INT, IN TransactionDate DATETIME,
  IN TransactionValue DECIMAL(19,4), IN ServiceStartDate DATETIME, IN ServiceEndDate DATETIME, IN FinYearStart DATETIME, IN NoOfDays INT, IN Value DECIMAL(19,4),
  IN UserID VARCHAR(50), OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblPrePayAccrual (Type) VALUES (Type);
    SET OutID = LAST_INSERT_ID();
  ELSE
    SET OutID = ID;
  END IF;
  UPDATE tblPrePayAccrual a SET a.Type = Type, a.ExpenseID = IFNULL(ExpenseID, 0), a.IncomeID = IFNULL(IncomeId, 0), a.JobID = IFNULL(JobID, 0),
    a.TransactionDate = TransactionDate, a.TransactionValue = TransactionValue, a.ServiceStartDate = ServiceStartDate, a.ServiceEndDate = ServiceEndDate,
    a.FinYearStart = FinYearStart, a.NoOfDays = NoOfDays, a.Value = Value, a.LastUpdatedTime = NOW(), a.LastUpdatedUser = UserID
  WHERE a.ID = OutID;
END //

CREATE OR REPLACE PROCEDURE uspGetPrePayAccrual(IN ID INT)
BEGIN
  SELECT a.ID, a.Type, a.ExpenseID, a.IncomeID, a.JobID, a.TransactionDate, a.TransactionValue, a.ServiceStartDate, a.ServiceEndDate, a.FinYearStart, a.NoOfDays,
    a.Value, a.LastUpdatedTime, a.LastUpdatedUser FROM tblPrePayAccrual a WHERE a.ID = ID;
END //

-- Those of one expense, income or job (the others 0), by financial year.
CREATE OR REPLACE PROCEDURE uspGetPrePayAccrualsByID(IN ExpenseID INT, IN IncomeID INT, IN JobID INT)
BEGIN
  SELECT a.ID, a.Type, a.ExpenseID, a.IncomeID, a.JobID, a.TransactionDate, a.TransactionValue, a.ServiceStartDate, a.ServiceEndDate, a.FinYearStart, a.NoOfDays,
    a.Value, a.LastUpdatedTime, a.LastUpdatedUser FROM tblPrePayAccrual a
  WHERE a.ExpenseID = IFNULL(ExpenseID, 0) AND a.IncomeID = IFNULL(IncomeID, 0) AND a.JobID = IFNULL(JobID, 0) ORDER BY a.FinYearStart, a.ID;
END //

CREATE OR REPLACE PROCEDURE uspDeletePrePayAccrual(IN ID INT)
BEGIN
  DELETE a FROM tblPrePayAccrual a WHERE a.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspDeletePrePayAccrualsByID(IN ExpenseID INT, IN IncomeID INT, IN JobID INT)
BEGIN
  DELETE a FROM tblPrePayAccrual a WHERE a.ExpenseID = IFNULL(ExpenseID, 0) AND a.IncomeID = IFNULL(IncomeID, 0) AND a.JobID = IFNULL(JobID, 0);
END //
DELIMITER ;
