DELIMITER //
-- Takes the next number of a "last number" parameter (10010 jobs, 10049 purchase orders, 10078 ...), adding the row at 1 when missing.
CREATE OR REPLACE PROCEDURE uspGetNextNumber(IN ParameterCode INT, OUT NextNumber INT)
BEGIN
  UPDATE tblParameters p SET p.IntValue = LAST_INSERT_ID(IFNULL(p.IntValue, 0) + 1), p.LastUpdatedTime = NOW() WHERE p.Code = ParameterCode LIMIT 1;
  IF ROW_COUNT() = 0 THEN
    INSERT INTO tblParameters (Code, ID, IntValue, LastUpdatedTime, LastUpdatedUser) VALUES (ParameterCode, '1', 1, NOW(), 'SYSTEM');
    SET NextNumber = 1;
  ELSE
    SET NextNumber = LAST_INSERT_ID();
  END IF;
END //

-- Invoice numbers follow parameter 10008 (last invoice number) and never fall back below a number already on a job; returned as the status.
CREATE OR REPLACE PROCEDURE uspGetNextInvoiceNumber(OUT ReturnValue INT)
BEGIN
  DECLARE n INT;
  CALL uspGetNextNumber(10008, n);
  SELECT GREATEST(n, IFNULL(MAX(h.InvoiceNumber), 0) + 1) INTO n FROM tblJobHeader h;
  UPDATE tblParameters p SET p.IntValue = n WHERE p.Code = 10008 LIMIT 1;
  SET ReturnValue = n;
END //

-- Credit note numbers follow parameter 10009; Mode 'R' reads the next number without taking it.
CREATE OR REPLACE PROCEDURE uspGetNextCreditNoteNumber(IN `Mode` VARCHAR(1), OUT NextCreditNoteNumber INT)
BEGIN
  DECLARE n INT;
  IF `Mode` = 'R' THEN
    SELECT IFNULL(MAX(p.IntValue), 0) + 1 INTO n FROM tblParameters p WHERE p.Code = 10009;
  ELSE
    CALL uspGetNextNumber(10009, n);
  END IF;
  SELECT GREATEST(n, IFNULL(MAX(c.ID), 0) + 1) INTO n FROM tblCreditNote c;
  IF `Mode` IS NULL OR `Mode` <> 'R' THEN UPDATE tblParameters p SET p.IntValue = n WHERE p.Code = 10009 LIMIT 1; END IF;
  SET NextCreditNoteNumber = n;
END //

CREATE OR REPLACE PROCEDURE uspGetNextChequeNumber(IN BranchID INT, OUT NextNumber INT)
BEGIN
  SELECT IFNULL(MAX(c.NextNumber), 1) INTO NextNumber FROM tblChequeNumber c WHERE c.BranchID = BranchID;
END //

CREATE OR REPLACE PROCEDURE uspUpdateNextChequeNumber(IN BranchID INT, IN NextNumber INT)
BEGIN
  INSERT INTO tblChequeNumber (BranchID, NextNumber) VALUES (BranchID, NextNumber) ON DUPLICATE KEY UPDATE NextNumber = VALUES(NextNumber);
END //

-- The insert comes last: Job.Add treats a row count below 1 as a failure.
CREATE OR REPLACE PROCEDURE uspInsertJobHeader(IN ID INT, IN BranchID INT, IN Ref VARCHAR(1024), IN TypeOfJob VARCHAR(1), IN JobDir VARCHAR(2048), IN UserID VARCHAR(10),
  IN Notes VARCHAR(2048), IN UnitBilling VARCHAR(1), IN PaymentStatus VARCHAR(1), IN ClientJobRef VARCHAR(80), IN ClientID VARCHAR(10), IN ClientPersonID VARCHAR(10),
  IN ContactID VARCHAR(10), IN DateReceived DATETIME, IN DateCompleted DATETIME, IN InvoiceNumber INT, IN Source VARCHAR(20), IN NumberOfLanguages INT, IN WordCount INT,
  IN Deadline DATETIME, IN SubjectMatter VARCHAR(100), IN TypeOfDocument VARCHAR(100), IN VATNumber VARCHAR(15), IN VATRate DECIMAL(9,4), IN NonVAT VARCHAR(1),
  IN ECSupply VARCHAR(1), IN SaleType VARCHAR(50), IN InvoiceDate DATETIME, IN ConfirmedEntry VARCHAR(1), IN AdjustmentType VARCHAR(1), IN Department VARCHAR(50),
  IN Flag VARCHAR(1), IN JobOwner VARCHAR(10), IN LinkedJobID INT, IN PaymentTerms INT, IN ISOCurrencyCode CHAR(3), IN BaseISOCurrencyCode CHAR(3), IN StaffID VARCHAR(10),
  IN LastBillingDate DATETIME, IN NextBillingDate DATETIME, IN LastInspectionDate DATETIME, IN NextInspectionDate DATETIME, IN ClientSectionID INT,
  IN JobRef1 VARCHAR(100), IN JobRef2 VARCHAR(100), IN JobRef3 VARCHAR(100), IN JobRef4 VARCHAR(100), IN JobRef5 VARCHAR(100), IN JobRef6 VARCHAR(100),
  IN PropertyID INT, IN Status VARCHAR(10), IN QuotationValidDays INT)
BEGIN
  INSERT INTO tblJobHeader (ID, BranchID, Ref, TypeOfJob, JobDir, UserID, Notes, UnitBilling, PaymentStatus, ClientJobRef, ClientID, ClientPersonID, ContactID,
    DateAdded, DateReceived, DateCompleted, InvoiceNumber, Source, NumberOfLanguages, WordCount, Deadline, SubjectMatter, TypeOfDocument, VATNumber, VATRate, NonVAT,
    ECSupply, SaleType, InvoiceDate, ConfirmedEntry, AdjustmentType, Department, Flag, JobOwner, LinkedJobID, PaymentTerms, ISOCurrencyCode, BaseISOCurrencyCode,
    StaffID, LastBillingDate, NextBillingDate, LastInspectionDate, NextInspectionDate, ClientSectionID, JobRef1, JobRef2, JobRef3, JobRef4, JobRef5, JobRef6,
    PropertyID, Status, QuotationValidDays, LastUpdatedTime, LastUpdatedUser)
  VALUES (ID, BranchID, Ref, TypeOfJob, JobDir, UserID, Notes, UnitBilling, PaymentStatus, ClientJobRef, ClientID, ClientPersonID, ContactID,
    NOW(), DateReceived, DateCompleted, NULLIF(InvoiceNumber, 0), Source, NumberOfLanguages, WordCount, Deadline, SubjectMatter, TypeOfDocument, VATNumber, VATRate, NonVAT,
    ECSupply, SaleType, InvoiceDate, IFNULL(ConfirmedEntry, 'Y'), AdjustmentType, Department, Flag, JobOwner, LinkedJobID, PaymentTerms, ISOCurrencyCode, BaseISOCurrencyCode,
    StaffID, LastBillingDate, NextBillingDate, LastInspectionDate, NextInspectionDate, ClientSectionID, JobRef1, JobRef2, JobRef3, JobRef4, JobRef5, JobRef6,
    PropertyID, IFNULL(Status, 'Active'), QuotationValidDays, NOW(), UserID);
END //

-- The invoice number is not changed here (uspUpdateJobWithInvoiceNumber sets it).
CREATE OR REPLACE PROCEDURE uspUpdateJobHeader(IN ID INT, IN BranchID INT, IN Ref VARCHAR(1024), IN TypeOfJob VARCHAR(1), IN JobDir VARCHAR(2048), IN UserID VARCHAR(10),
  IN Notes VARCHAR(2048), IN UnitBilling VARCHAR(1), IN PaymentStatus VARCHAR(1), IN ClientJobRef VARCHAR(80), IN ClientID VARCHAR(10), IN ClientPersonID VARCHAR(10),
  IN ContactID VARCHAR(10), IN DateReceived DATETIME, IN DateCompleted DATETIME, IN Source VARCHAR(20), IN NumberOfLanguages INT, IN WordCount INT,
  IN Deadline DATETIME, IN SubjectMatter VARCHAR(100), IN TypeOfDocument VARCHAR(100), IN VATNumber VARCHAR(15), IN VATRate DECIMAL(9,4), IN NonVAT VARCHAR(1),
  IN ECSupply VARCHAR(1), IN SaleType VARCHAR(50), IN InvoiceDate DATETIME, IN AdjustmentType VARCHAR(1), IN Department VARCHAR(50),
  IN Flag VARCHAR(1), IN JobOwner VARCHAR(10), IN LinkedJobID INT, IN PaymentTerms INT, IN ISOCurrencyCode CHAR(3), IN BaseISOCurrencyCode CHAR(3), IN StaffID VARCHAR(10),
  IN LastBillingDate DATETIME, IN NextBillingDate DATETIME, IN LastInspectionDate DATETIME, IN NextInspectionDate DATETIME, IN ClientSectionID INT,
  IN JobRef1 VARCHAR(100), IN JobRef2 VARCHAR(100), IN JobRef3 VARCHAR(100), IN JobRef4 VARCHAR(100), IN JobRef5 VARCHAR(100), IN JobRef6 VARCHAR(100),
  IN PropertyID INT, IN InvoiceFileName VARCHAR(250), IN Status VARCHAR(10), IN QuotationValidDays INT)
BEGIN
  UPDATE tblJobHeader h SET h.BranchID = BranchID, h.Ref = Ref, h.TypeOfJob = TypeOfJob, h.JobDir = JobDir, h.Notes = Notes, h.UnitBilling = UnitBilling,
    h.PaymentStatus = PaymentStatus, h.ClientJobRef = ClientJobRef, h.ClientID = ClientID, h.ClientPersonID = ClientPersonID, h.ContactID = ContactID,
    h.DateReceived = DateReceived, h.DateCompleted = DateCompleted, h.Source = Source, h.NumberOfLanguages = NumberOfLanguages, h.WordCount = WordCount,
    h.Deadline = Deadline, h.SubjectMatter = SubjectMatter, h.TypeOfDocument = TypeOfDocument, h.VATNumber = VATNumber, h.VATRate = VATRate, h.NonVAT = NonVAT,
    h.ECSupply = ECSupply, h.SaleType = SaleType, h.InvoiceDate = InvoiceDate, h.AdjustmentType = AdjustmentType, h.Department = Department, h.Flag = Flag,
    h.JobOwner = JobOwner, h.LinkedJobID = LinkedJobID, h.PaymentTerms = PaymentTerms, h.ISOCurrencyCode = ISOCurrencyCode, h.BaseISOCurrencyCode = BaseISOCurrencyCode,
    h.StaffID = StaffID, h.LastBillingDate = LastBillingDate, h.NextBillingDate = NextBillingDate, h.LastInspectionDate = LastInspectionDate,
    h.NextInspectionDate = NextInspectionDate, h.ClientSectionID = ClientSectionID, h.JobRef1 = JobRef1, h.JobRef2 = JobRef2, h.JobRef3 = JobRef3, h.JobRef4 = JobRef4,
    h.JobRef5 = JobRef5, h.JobRef6 = JobRef6, h.PropertyID = PropertyID, h.InvoiceFileName = InvoiceFileName, h.Status = Status,
    h.QuotationValidDays = QuotationValidDays, h.LastUpdatedTime = NOW(), h.LastUpdatedUser = UserID
  WHERE h.ID = ID;
END //

-- Columns in the order Job.Read reads them (0..56); the second result counts the job's prepayments and accruals.
CREATE OR REPLACE PROCEDURE uspReadJob(IN ID INT)
BEGIN
  DECLARE n INT;
  SELECT h.TypeOfJob, h.Ref, h.ClientID, h.ContactID, h.DateAdded, h.DateReceived, h.DateCompleted, h.ClientPersonID, h.JobDir, h.UserID, h.Notes, h.UnitBilling,
    h.LastBillingDate, h.NextBillingDate, h.StaffID, h.ConfirmedEntry, h.InvoiceFileName, h.PaymentStatus, h.ClientJobRef, h.InvoiceNumber, h.Source,
    h.NumberOfLanguages, h.WordCount, h.Deadline, h.SubjectMatter, h.TypeOfDocument, h.VATNumber, h.VATRate, h.NonVAT, h.ECSupply, h.SaleType, h.InvoiceDate,
    h.AdjustmentType, h.Department, h.Flag, h.JobOwner, h.LinkedJobID, h.PaymentTerms, h.ISOCurrencyCode, h.BaseISOCurrencyCode, h.BranchID, h.Deleted,
    h.DeletedReason, h.DeletedUser, h.DeletedTime, h.ClientSectionID, h.JobRef1, h.JobRef2, h.JobRef3, h.JobRef4, h.JobRef5, h.JobRef6, h.PropertyID, h.Status,
    h.QuotationValidDays, h.LastInspectionDate, h.NextInspectionDate
  FROM tblJobHeader h WHERE h.ID = ID;
  SELECT COUNT(*) INTO n FROM tblPrePayAccrual a WHERE a.JobID = ID;
  SELECT n AS PrePayAccruals;
END //

-- RemoveFromDatabase deletes the job with its lines, payments and files; otherwise the job is marked deleted.
CREATE OR REPLACE PROCEDURE uspDeleteJob(IN ID INT, IN RemoveFromDatabase TINYINT(1), IN UserID VARCHAR(10), IN DeletedReason VARCHAR(255))
BEGIN
  IF RemoveFromDatabase = 1 THEN
    DELETE f FROM tblJobFiles f JOIN tblJobDetail d ON f.JobDetailID = d.ID JOIN tblJobSection s ON d.JobSectionID = s.ID WHERE s.JobHeaderID = ID;
    DELETE d FROM tblJobDetail d JOIN tblJobSection s ON d.JobSectionID = s.ID WHERE s.JobHeaderID = ID;
    DELETE sd FROM tblJobSectionSpecDetail sd JOIN tblJobSectionSpecHeader sh ON sd.SpecHeaderID = sh.ID JOIN tblJobSection s ON sh.JobSectionID = s.ID WHERE s.JobHeaderID = ID;
    DELETE sh FROM tblJobSectionSpecHeader sh JOIN tblJobSection s ON sh.JobSectionID = s.ID WHERE s.JobHeaderID = ID;
    DELETE FROM tblJobSection WHERE JobHeaderID = ID;
    DELETE FROM tblJobPayment WHERE JobHeaderID = ID;
    DELETE FROM tblJobFiles WHERE JobHeaderID = ID;
    DELETE h FROM tblJobHeader h WHERE h.ID = ID;
  ELSE
    UPDATE tblJobHeader h SET h.Deleted = 1, h.DeletedReason = DeletedReason, h.DeletedUser = UserID, h.DeletedTime = NOW(), h.LockUser = NULL WHERE h.ID = ID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspReconcileJob(IN ID INT, IN UserID VARCHAR(10))
BEGIN
  UPDATE tblJobHeader h SET h.Reconciled = 1, h.ReconciledDate = NOW(), h.ReconciledUser = UserID WHERE h.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspUpdateJobBillingDates(IN ID INT, IN LastBillingDate DATETIME, IN NextBillingDate DATETIME)
BEGIN
  UPDATE tblJobHeader h SET h.LastBillingDate = LastBillingDate, h.NextBillingDate = NextBillingDate, h.LastUpdatedTime = NOW() WHERE h.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspUpdateJobInspectionDates(IN ID INT, IN LastInspectionDate DATETIME, IN NextInspectionDate DATETIME)
BEGIN
  UPDATE tblJobHeader h SET h.LastInspectionDate = LastInspectionDate, h.NextInspectionDate = NextInspectionDate, h.LastUpdatedTime = NOW() WHERE h.ID = ID;
END //

-- Jobs raised from a contract that are not invoiced yet take the contract's next billing date.
CREATE OR REPLACE PROCEDURE uspUpdateLinkedJobsNextBillingDate(IN JobID INT, IN NextBillingDate DATETIME)
BEGIN
  UPDATE tblJobHeader h SET h.NextBillingDate = NextBillingDate, h.LastUpdatedTime = NOW()
  WHERE h.LinkedJobID = JobID AND h.Deleted = 0 AND IFNULL(h.InvoiceNumber, 0) = 0;
END //

CREATE OR REPLACE PROCEDURE uspUpdateJobInvoiceFileName(IN ID INT, IN InvoiceFileName VARCHAR(250))
BEGIN
  UPDATE tblJobHeader h SET h.InvoiceFileName = InvoiceFileName WHERE h.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspUpdateJobWithInvoiceNumber(IN JobID INT, IN InvoiceNumber INT, IN InvoiceDate DATETIME)
BEGIN
  UPDATE tblJobHeader h SET h.InvoiceNumber = InvoiceNumber, h.InvoiceDate = InvoiceDate, h.LastUpdatedTime = NOW() WHERE h.ID = JobID;
END //

-- The newest job raised from the contract for this branch, client and section that is not invoiced yet; 0 when there is none.
CREATE OR REPLACE PROCEDURE uspGetActiveInvoiceJobNumber(IN BranchID INT, IN OrgID VARCHAR(10), IN ClientPersonID VARCHAR(10), IN ContractID INT,
  IN ClientSectionID INT, OUT ActiveJobNumber INT)
BEGIN
  SELECT IFNULL(MAX(h.ID), 0) INTO ActiveJobNumber FROM tblJobHeader h
  WHERE h.BranchID = BranchID AND h.Deleted = 0 AND IFNULL(h.InvoiceNumber, 0) = 0 AND h.TypeOfJob NOT IN ('Q', 'X')
    AND (OrgID IS NULL OR h.ClientID = OrgID) AND (ClientPersonID IS NULL OR h.ClientPersonID = ClientPersonID)
    AND (ContractID IS NULL OR h.LinkedJobID = ContractID) AND (ClientSectionID IS NULL OR h.ClientSectionID = ClientSectionID);
END //

-- A section without a client section of its own belongs to the job's (ParentID); NewClientSectionID returns the one stored.
CREATE OR REPLACE PROCEDURE uspInsertJobSection(IN OrgID VARCHAR(10), IN PersonID VARCHAR(10), IN JobHeaderID INT, IN Narrative VARCHAR(250), IN ClientSectionID INT,
  IN Notes VARCHAR(2048), IN Number1 DECIMAL(11,4), IN Number2 DECIMAL(11,4), IN Number3 DECIMAL(11,4), IN Number4 DECIMAL(11,4), IN Number5 DECIMAL(11,4),
  IN Number6 DECIMAL(11,4), IN ParentID INT, IN EnableMeasurements TINYINT(1), IN UserID VARCHAR(2048), OUT NewClientSectionID INT, OUT `Identity` INT)
BEGIN
  SET NewClientSectionID = IFNULL(ClientSectionID, ParentID);
  INSERT INTO tblJobSection (JobHeaderID, Narrative, ClientSectionID, Notes, Number1, Number2, Number3, Number4, Number5, Number6, OrgID, PersonID, ParentID,
    LastUpdatedTime, LastUpdatedUser)
  VALUES (JobHeaderID, Narrative, NewClientSectionID, Notes, IF(EnableMeasurements = 0, NULL, Number1), IF(EnableMeasurements = 0, NULL, Number2),
    IF(EnableMeasurements = 0, NULL, Number3), IF(EnableMeasurements = 0, NULL, Number4), IF(EnableMeasurements = 0, NULL, Number5),
    IF(EnableMeasurements = 0, NULL, Number6), OrgID, PersonID, ParentID, NOW(), LEFT(UserID, 10));
  SET `Identity` = LAST_INSERT_ID();
END //

CREATE OR REPLACE PROCEDURE uspUpdateJobSection(IN ID INT, IN OrgID VARCHAR(10), IN PersonID VARCHAR(10), IN JobHeaderID INT, IN Narrative VARCHAR(250),
  IN ClientSectionID INT, IN Notes VARCHAR(2048), IN Number1 DECIMAL(11,4), IN Number2 DECIMAL(11,4), IN Number3 DECIMAL(11,4), IN Number4 DECIMAL(11,4),
  IN Number5 DECIMAL(11,4), IN Number6 DECIMAL(11,4))
BEGIN
  UPDATE tblJobSection s SET s.OrgID = OrgID, s.PersonID = PersonID, s.JobHeaderID = JobHeaderID, s.Narrative = Narrative, s.ClientSectionID = ClientSectionID,
    s.Notes = Notes, s.Number1 = Number1, s.Number2 = Number2, s.Number3 = Number3, s.Number4 = Number4, s.Number5 = Number5, s.Number6 = Number6,
    s.LastUpdatedTime = NOW()
  WHERE s.ID = ID;
END //

-- Column 1 (JobHeaderID) is not read by ReadJobSections.
CREATE OR REPLACE PROCEDURE uspReadJobSections(IN JobHeaderID INT)
BEGIN
  SELECT s.ID, s.JobHeaderID, s.Narrative, s.ClientSectionID, s.Notes, s.Number1, s.Number2, s.Number3, s.Number4, s.Number5, s.Number6
  FROM tblJobSection s WHERE s.JobHeaderID = JobHeaderID ORDER BY s.ID;
END //

CREATE OR REPLACE PROCEDURE uspInsertJobDetail(IN JobSectionID INT, IN Status VARCHAR(1), IN Instructions VARCHAR(2048), IN SourceLanguage VARCHAR(50),
  IN TargetLanguage VARCHAR(50), IN InvoiceRef VARCHAR(250), IN ValueNet DECIMAL(19,4), IN ValueVAT DECIMAL(19,4), IN ValueGross DECIMAL(19,4), IN CostNet DECIMAL(19,4),
  IN CostVATRate DECIMAL(9,4), IN CostVAT DECIMAL(19,4), IN CostGross DECIMAL(19,4), IN CostPaymentMethod VARCHAR(1), IN CostPaymentRef VARCHAR(50),
  IN CostPaymentStatus VARCHAR(1), IN CostInvoiceRef VARCHAR(50), OUT `Identity` INT, IN TranslatorID VARCHAR(10), IN CostPaymentDate DATETIME,
  IN CostBankedDate DATETIME, IN DateToTranslator DATETIME, IN DateFromTranslator DATETIME, IN CostInvoiceDate DATETIME, IN InvoiceRef2 VARCHAR(250),
  IN InvoiceDate DATETIME, IN Quantity DECIMAL(18,4), IN UnitPrice DECIMAL(19,4), IN VATRate DECIMAL(9,4), IN PrintLine TINYINT(1), IN PrintMonthName TINYINT(1),
  IN ProductCode VARCHAR(20), IN StaffID VARCHAR(10), IN MinimumCharge DECIMAL(19,4), IN MinimumCost DECIMAL(19,4), IN CostUnitPrice DECIMAL(19,4),
  IN ISOCurrencyCode CHAR(3), IN CostISOCurrencyCode CHAR(3), IN BaseISOCurrencyCode CHAR(3), IN CategoryID VARCHAR(10), IN StockBranchID INT,
  IN TaxIncludedInSellingPrice TINYINT(1))
BEGIN
  INSERT INTO tblJobDetail (JobSectionID, Status, Instructions, SourceLanguage, TargetLanguage, TranslatorID, DateToTranslator, DateFromTranslator, InvoiceRef,
    ValueNet, ValueVAT, ValueGross, CostNet, CostVAT, CostGross, CostPaymentMethod, CostPaymentRef, CostPaymentDate, CostPaymentStatus, CostInvoiceDate,
    CostInvoiceRef, InvoiceRef2, InvoiceDate, Quantity, UnitPrice, VATRate, PrintLine, PrintMonthName, ProductCode, StaffID, CostVATRate, MinimumCharge,
    MinimumCost, CostUnitPrice, ISOCurrencyCode, CostISOCurrencyCode, BaseISOCurrencyCode, CategoryID, StockBranchID, CostBankedDate, TaxIncludedInSellingPrice)
  VALUES (JobSectionID, Status, Instructions, SourceLanguage, TargetLanguage, TranslatorID, DateToTranslator, DateFromTranslator, InvoiceRef,
    ValueNet, ValueVAT, ValueGross, CostNet, CostVAT, CostGross, CostPaymentMethod, CostPaymentRef, CostPaymentDate, CostPaymentStatus, CostInvoiceDate,
    CostInvoiceRef, InvoiceRef2, InvoiceDate, Quantity, UnitPrice, VATRate, PrintLine, PrintMonthName, ProductCode, StaffID, CostVATRate, MinimumCharge,
    MinimumCost, CostUnitPrice, ISOCurrencyCode, CostISOCurrencyCode, BaseISOCurrencyCode, CategoryID, StockBranchID, CostBankedDate, TaxIncludedInSellingPrice);
  SET `Identity` = LAST_INSERT_ID();
END //

CREATE OR REPLACE PROCEDURE uspUpdateJobDetail(IN ID INT, IN JobSectionID INT, IN Status VARCHAR(1), IN Instructions VARCHAR(2048), IN SourceLanguage VARCHAR(50),
  IN TargetLanguage VARCHAR(50), IN InvoiceRef VARCHAR(250), IN ValueNet DECIMAL(19,4), IN ValueVAT DECIMAL(19,4), IN ValueGross DECIMAL(19,4),
  IN CostVATRate DECIMAL(9,4), IN CostNet DECIMAL(19,4), IN CostVAT DECIMAL(19,4), IN CostGross DECIMAL(19,4), IN CostPaymentMethod VARCHAR(1),
  IN CostPaymentRef VARCHAR(50), IN CostPaymentStatus VARCHAR(1), IN CostInvoiceRef VARCHAR(50), IN TranslatorID VARCHAR(10), IN DateToTranslator DATETIME,
  IN DateFromTranslator DATETIME, IN CostPaymentDate DATETIME, IN CostBankedDate DATETIME, IN CostInvoiceDate DATETIME, IN InvoiceRef2 VARCHAR(250),
  IN InvoiceDate DATETIME, IN Quantity DECIMAL(18,4), IN UnitPrice DECIMAL(19,4), IN VATRate DECIMAL(9,4), IN PrintLine TINYINT(1), IN PrintMonthName TINYINT(1),
  IN ProductCode VARCHAR(20), IN StaffID VARCHAR(10), IN MinimumCharge DECIMAL(19,4), IN MinimumCost DECIMAL(19,4), IN CostUnitPrice DECIMAL(19,4),
  IN ISOCurrencyCode CHAR(3), IN CostISOCurrencyCode CHAR(3), IN BaseISOCurrencyCode CHAR(3), IN CategoryID VARCHAR(10), IN StockBranchID INT,
  IN TaxIncludedInSellingPrice TINYINT(1))
BEGIN
  UPDATE tblJobDetail d SET d.JobSectionID = JobSectionID, d.Status = Status, d.Instructions = Instructions, d.SourceLanguage = SourceLanguage,
    d.TargetLanguage = TargetLanguage, d.TranslatorID = TranslatorID, d.DateToTranslator = DateToTranslator, d.DateFromTranslator = DateFromTranslator,
    d.InvoiceRef = InvoiceRef, d.ValueNet = ValueNet, d.ValueVAT = ValueVAT, d.ValueGross = ValueGross, d.CostNet = CostNet, d.CostVAT = CostVAT,
    d.CostGross = CostGross, d.CostPaymentMethod = CostPaymentMethod, d.CostPaymentRef = CostPaymentRef, d.CostPaymentDate = CostPaymentDate,
    d.CostPaymentStatus = CostPaymentStatus, d.CostInvoiceDate = CostInvoiceDate, d.CostInvoiceRef = CostInvoiceRef, d.InvoiceRef2 = InvoiceRef2,
    d.InvoiceDate = InvoiceDate, d.Quantity = Quantity, d.UnitPrice = UnitPrice, d.VATRate = VATRate, d.PrintLine = PrintLine, d.PrintMonthName = PrintMonthName,
    d.ProductCode = ProductCode, d.StaffID = StaffID, d.CostVATRate = CostVATRate, d.MinimumCharge = MinimumCharge, d.MinimumCost = MinimumCost,
    d.CostUnitPrice = CostUnitPrice, d.ISOCurrencyCode = ISOCurrencyCode, d.CostISOCurrencyCode = CostISOCurrencyCode, d.BaseISOCurrencyCode = BaseISOCurrencyCode,
    d.CategoryID = CategoryID, d.StockBranchID = StockBranchID, d.CostBankedDate = CostBankedDate, d.TaxIncludedInSellingPrice = TaxIncludedInSellingPrice
  WHERE d.ID = ID;
END //

-- Columns in the order ReadJobDetails reads them (ID at 1); StockItem comes from the product.
CREATE OR REPLACE PROCEDURE uspReadJobDetails(IN JobSectionID INT)
BEGIN
  SELECT d.JobSectionID, d.ID, d.Status, d.Instructions, d.SourceLanguage, d.TargetLanguage, d.TranslatorID, d.DateToTranslator, d.DateFromTranslator, d.InvoiceRef,
    d.ValueNet, d.ValueVAT, d.ValueGross, d.CostNet, d.CostVAT, d.CostGross, d.CostPaymentMethod, d.CostPaymentRef, d.CostPaymentDate, d.CostPaymentStatus,
    d.CostInvoiceDate, d.CostInvoiceRef, d.InvoiceRef2, d.InvoiceDate, d.Quantity, d.UnitPrice, d.VATRate, d.PrintLine, d.PrintMonthName, d.ProductCode, d.StaffID,
    p.StockItem, d.CostVATRate, d.MinimumCharge, d.MinimumCost, d.CostUnitPrice, d.CostISOCurrencyCode, d.CategoryID, d.StockBranchID, d.CostBankedDate,
    d.TaxIncludedInSellingPrice
  FROM tblJobDetail d LEFT JOIN tblProduct p ON p.ProductCode = d.ProductCode
  WHERE d.JobSectionID = JobSectionID ORDER BY d.ID;
END //

-- ID 0 adds the payment (Identity returns its ID); base values convert at the latest exchange rate (units per base unit) on the payment date.
CREATE OR REPLACE PROCEDURE uspUpdateJobPayment(IN JobHeaderID INT, IN ID INT, IN PaymentDate DATETIME, IN ValueNet DECIMAL(19,4), IN ValueVAT DECIMAL(19,4),
  IN ValueGross DECIMAL(19,4), IN PaymentMethod VARCHAR(1), IN PaymentStatus VARCHAR(1), IN PaymentRef VARCHAR(50), IN ISOCurrencyCode CHAR(3),
  IN BaseISOCurrencyCode CHAR(3), IN BankedDate DATETIME, IN BankAccountID INT, OUT `Identity` INT)
BEGIN
  DECLARE r DECIMAL(19,4) DEFAULT IF(IFNULL(BaseISOCurrencyCode, ISOCurrencyCode) <=> ISOCurrencyCode, 1, NULL);
  IF r IS NULL THEN
    SELECT x.Rate INTO r FROM tblExchangeRate x WHERE x.BaseISOCurrencyCode = BaseISOCurrencyCode AND x.ISOCurrencyCode = ISOCurrencyCode
      AND x.EffectiveDate <= IFNULL(PaymentDate, NOW()) AND x.Rate <> 0 ORDER BY x.EffectiveDate DESC LIMIT 1;
  END IF;
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblJobPayment (JobHeaderID, PaymentDate, PaymentStatus, PaymentMethod, PaymentRef, ISOCurrencyCode, ValueNet, ValueVAT, ValueGross,
      BaseISOCurrencyCode, BaseValueNet, BaseValueVAT, BaseValueGross, BankedDate, BankAccountID)
    VALUES (JobHeaderID, PaymentDate, PaymentStatus, PaymentMethod, PaymentRef, ISOCurrencyCode, ValueNet, ValueVAT, ValueGross, BaseISOCurrencyCode,
      ValueNet / r, ValueVAT / r, ValueGross / r, BankedDate, NULLIF(BankAccountID, 0));
    SET `Identity` = LAST_INSERT_ID();
  ELSE
    SET `Identity` = ID;
    UPDATE tblJobPayment p SET p.PaymentDate = PaymentDate, p.PaymentStatus = PaymentStatus, p.PaymentMethod = PaymentMethod, p.PaymentRef = PaymentRef,
      p.ISOCurrencyCode = ISOCurrencyCode, p.ValueNet = ValueNet, p.ValueVAT = ValueVAT, p.ValueGross = ValueGross, p.BaseISOCurrencyCode = BaseISOCurrencyCode,
      p.BaseValueNet = ValueNet / r, p.BaseValueVAT = ValueVAT / r, p.BaseValueGross = ValueGross / r, p.BankedDate = BankedDate,
      p.BankAccountID = NULLIF(BankAccountID, 0)
    WHERE p.ID = ID AND p.JobHeaderID = JobHeaderID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspReadJobPayments(IN JobHeaderID INT)
BEGIN
  SELECT p.ID, p.PaymentDate, p.PaymentStatus, p.PaymentMethod, p.PaymentRef, p.ISOCurrencyCode, p.ValueNet, p.ValueVAT, p.ValueGross, p.BaseISOCurrencyCode,
    p.BaseValueNet, p.BaseValueVAT, p.BaseValueGross, p.BankedDate, p.BankAccountID
  FROM tblJobPayment p WHERE p.JobHeaderID = JobHeaderID ORDER BY p.PaymentDate, p.ID;
END //

CREATE OR REPLACE PROCEDURE uspInsertJobFile(IN FileType VARCHAR(10), IN JobHeaderID INT, IN JobDetailID INT, IN FileName VARCHAR(100), IN FullFilePath VARCHAR(255))
BEGIN
  INSERT INTO tblJobFiles (JobHeaderID, JobDetailID, FileType, FileName, FullFilePath) VALUES (JobHeaderID, JobDetailID, FileType, FileName, FullFilePath);
END //

-- The files of a job header or of a job line (the other key NULL).
CREATE OR REPLACE PROCEDURE uspReadJobFiles(IN JobHeaderID INT, IN JobDetailID INT)
BEGIN
  SELECT f.ID, f.FileType, f.FileName, f.FullFilePath FROM tblJobFiles f
  WHERE (JobHeaderID IS NOT NULL OR JobDetailID IS NOT NULL) AND f.JobHeaderID <=> JobHeaderID AND f.JobDetailID <=> JobDetailID ORDER BY f.ID;
END //

CREATE OR REPLACE PROCEDURE uspDeleteJobFiles(IN JobHeaderID INT, IN JobDetailID INT)
BEGIN
  DELETE f FROM tblJobFiles f WHERE (JobHeaderID IS NOT NULL OR JobDetailID IS NOT NULL) AND f.JobHeaderID <=> JobHeaderID AND f.JobDetailID <=> JobDetailID;
END //

-- Adds (ID 0) or updates a spec header; OutID returns its ID.
CREATE OR REPLACE PROCEDURE uspUpdateJobSectionSpecHeader(IN ID INT, IN JobSectionID INT, IN Narrative VARCHAR(250), IN Notes VARCHAR(2048), IN UserID VARCHAR(10),
  OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblJobSectionSpecHeader (JobSectionID, Narrative, Notes, LastUpdatedTime, LastUpdatedUser) VALUES (JobSectionID, Narrative, Notes, NOW(), UserID);
    SET OutID = LAST_INSERT_ID();
  ELSE
    UPDATE tblJobSectionSpecHeader h SET h.JobSectionID = JobSectionID, h.Narrative = Narrative, h.Notes = Notes, h.LastUpdatedTime = NOW(), h.LastUpdatedUser = UserID
    WHERE h.ID = ID;
    SET OutID = ID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspReadJobSectionSpecHeaders(IN JobSectionID INT)
BEGIN
  SELECT h.ID, h.Narrative, h.Notes FROM tblJobSectionSpecHeader h WHERE h.JobSectionID = JobSectionID ORDER BY h.ID;
END //

CREATE OR REPLACE PROCEDURE uspDeleteJobSectionSpecHeader(IN ID INT)
BEGIN
  DELETE FROM tblJobSectionSpecDetail WHERE SpecHeaderID = ID;
  DELETE h FROM tblJobSectionSpecHeader h WHERE h.ID = ID;
END //

-- Adds (ID NULL) or updates a spec line; OutID returns its ID.
CREATE OR REPLACE PROCEDURE uspUpdateJobSectionSpecDetail(IN ID INT, IN SpecHeaderID INT, IN `Group` VARCHAR(50), IN Frequency VARCHAR(1), IN ItemID INT,
  IN Details VARCHAR(250), IN UserID VARCHAR(10), OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblJobSectionSpecDetail (SpecHeaderID, GroupName, Frequency, ItemID, Details, LastUpdatedTime, LastUpdatedUser)
    VALUES (SpecHeaderID, `Group`, Frequency, ItemID, Details, NOW(), UserID);
    SET OutID = LAST_INSERT_ID();
  ELSE
    UPDATE tblJobSectionSpecDetail d SET d.SpecHeaderID = SpecHeaderID, d.GroupName = `Group`, d.Frequency = Frequency, d.ItemID = ItemID, d.Details = Details,
      d.LastUpdatedTime = NOW(), d.LastUpdatedUser = UserID
    WHERE d.ID = ID;
    SET OutID = ID;
  END IF;
END //

-- A line that names an item of the job spec list (parameter 10035) shows the item's text.
CREATE OR REPLACE PROCEDURE uspReadJobSectionSpecDetail(IN SpecHeaderID INT)
BEGIN
  SELECT d.ID, d.GroupName, d.Frequency, d.ItemID, IFNULL(d.Details, p.CharValue) AS Details
  FROM tblJobSectionSpecDetail d LEFT JOIN tblParameters p ON p.Code = 10035 AND d.ItemID IS NOT NULL AND p.ID = CAST(d.ItemID AS CHAR)
  WHERE d.SpecHeaderID = SpecHeaderID ORDER BY d.GroupName, d.ID;
END //

-- One line by ID, or every line of a spec header.
CREATE OR REPLACE PROCEDURE uspDeleteJobSectionSpecDetail(IN ID INT, IN SpecHeaderID INT)
BEGIN
  DELETE d FROM tblJobSectionSpecDetail d WHERE (ID IS NOT NULL OR SpecHeaderID IS NOT NULL) AND (ID IS NULL OR d.ID = ID)
    AND (SpecHeaderID IS NULL OR d.SpecHeaderID = SpecHeaderID);
END //
DELIMITER ;
DELIMITER //
-- Calendar entries of a linked record (004 and 005 Appointment); a NULL branch, type or sub type matches any.
CREATE OR REPLACE PROCEDURE uspGetAppointment(IN Custom_BranchID INT, IN Custom_LinkedID VARCHAR(20), IN Custom_AppointmentType VARCHAR(10), IN Custom_SubType VARCHAR(10))
BEGIN
  SELECT a.UniqueID, a.Type, a.StartDate, a.EndDate, a.AllDay, a.Subject, a.Location, a.Description, a.Status, a.Label, a.ResourceID, a.ReminderInfo,
    a.RecurrenceInfo, a.OutLookEntryID, a.Custom_AppointmentType, a.Custom_SubType, a.Custom_LinkedID, a.Custom_BranchID
  FROM tblAppointments a
  WHERE a.Custom_LinkedID = Custom_LinkedID AND (Custom_BranchID IS NULL OR a.Custom_BranchID = Custom_BranchID)
    AND (Custom_AppointmentType IS NULL OR a.Custom_AppointmentType = Custom_AppointmentType) AND (Custom_SubType IS NULL OR a.Custom_SubType = Custom_SubType)
  ORDER BY a.UniqueID;
END //

-- Entries of one type (and sub type) for a branch; branch 0 or NULL means every branch.
CREATE OR REPLACE PROCEDURE uspReadAppointments(IN Custom_BranchID INT, IN Custom_SubType VARCHAR(10), IN Custom_AppointmentType VARCHAR(10))
BEGIN
  SELECT a.UniqueID, a.Type, a.StartDate, a.EndDate, a.AllDay, a.Subject, a.Location, a.Description, a.Status, a.Label, a.ResourceID, a.ReminderInfo,
    a.RecurrenceInfo, a.OutLookEntryID, a.Custom_AppointmentType, a.Custom_SubType, a.Custom_LinkedID, a.Custom_BranchID
  FROM tblAppointments a
  WHERE (IFNULL(Custom_BranchID, 0) = 0 OR a.Custom_BranchID = Custom_BranchID) AND (Custom_SubType IS NULL OR a.Custom_SubType = Custom_SubType)
    AND (Custom_AppointmentType IS NULL OR a.Custom_AppointmentType = Custom_AppointmentType)
  ORDER BY a.StartDate, a.UniqueID;
END //

-- UniqueID 0 adds the entry; Identity returns its ID.
CREATE OR REPLACE PROCEDURE uspUpdateAppointment(IN UniqueID INT, IN Type INT, IN StartDate DATETIME, IN EndDate DATETIME, IN AllDay TINYINT(1), IN Subject VARCHAR(256),
  IN Location VARCHAR(256), IN Description VARCHAR(2048), IN Status INT, IN Label INT, IN ResourceID VARCHAR(1000), IN ReminderInfo TEXT, IN RecurrenceInfo TEXT,
  IN OutLookEntryID VARCHAR(255), IN Custom_AppointmentType VARCHAR(10), IN Custom_SubType VARCHAR(10), IN Custom_LinkedID VARCHAR(20), IN Custom_BranchID INT,
  OUT `Identity` INT)
BEGIN
  IF IFNULL(UniqueID, 0) = 0 THEN
    INSERT INTO tblAppointments (Type, StartDate, EndDate, AllDay, Subject, Location, Description, Status, Label, ResourceID, ReminderInfo, RecurrenceInfo,
      OutLookEntryID, Custom_AppointmentType, Custom_SubType, Custom_LinkedID, Custom_BranchID)
    VALUES (Type, StartDate, EndDate, IFNULL(AllDay, 0), Subject, Location, Description, Status, Label, ResourceID, ReminderInfo, RecurrenceInfo,
      OutLookEntryID, Custom_AppointmentType, Custom_SubType, Custom_LinkedID, Custom_BranchID);
    SET `Identity` = LAST_INSERT_ID();
  ELSE
    UPDATE tblAppointments a SET a.Type = Type, a.StartDate = StartDate, a.EndDate = EndDate, a.AllDay = IFNULL(AllDay, 0), a.Subject = Subject,
      a.Location = Location, a.Description = Description, a.Status = Status, a.Label = Label, a.ResourceID = ResourceID, a.ReminderInfo = ReminderInfo,
      a.RecurrenceInfo = RecurrenceInfo, a.OutLookEntryID = OutLookEntryID, a.Custom_AppointmentType = Custom_AppointmentType, a.Custom_SubType = Custom_SubType,
      a.Custom_LinkedID = Custom_LinkedID, a.Custom_BranchID = Custom_BranchID
    WHERE a.UniqueID = UniqueID;
    SET `Identity` = UniqueID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspDeleteAppointment(IN Custom_AppointmentType VARCHAR(10), IN Custom_SubType VARCHAR(10), IN Custom_BranchID INT, IN Custom_LinkedID VARCHAR(20))
BEGIN
  DELETE a FROM tblAppointments a
  WHERE a.Custom_AppointmentType = Custom_AppointmentType AND a.Custom_LinkedID = Custom_LinkedID
    AND (Custom_SubType IS NULL OR a.Custom_SubType = Custom_SubType) AND (Custom_BranchID IS NULL OR a.Custom_BranchID = Custom_BranchID);
END //

-- Active quotations whose validity (from the quote date, DefaultQuotationValidDays when unset) ends within 7 days; those already past it are marked Expired.
CREATE OR REPLACE PROCEDURE uspExpireQuotations()
BEGIN
  DECLARE d INT;
  SELECT IFNULL(MAX(s.IntValue), 30) INTO d FROM tblSettings s WHERE s.SettingName = 'DefaultQuotationValidDays';
  CREATE OR REPLACE TEMPORARY TABLE tmpExpiringQuotes AS
    SELECT h.ID, h.ClientID, DATE(IFNULL(h.DateReceived, h.DateAdded)) + INTERVAL IF(IFNULL(h.QuotationValidDays, 0) > 0, h.QuotationValidDays, d) DAY AS ExpiryDate
    FROM tblJobHeader h WHERE h.TypeOfJob = 'Q' AND h.Deleted = 0 AND h.Status = 'Active';
  DELETE FROM tmpExpiringQuotes WHERE ExpiryDate > CURDATE() + INTERVAL 7 DAY;
  UPDATE tblJobHeader h JOIN tmpExpiringQuotes q ON q.ID = h.ID SET h.Status = 'Expired', h.LastUpdatedTime = NOW() WHERE q.ExpiryDate < CURDATE();
  SELECT q.ID, q.ClientID, CAST(q.ExpiryDate AS DATETIME) AS ExpiryDate FROM tmpExpiringQuotes q ORDER BY q.ExpiryDate, q.ID;
  DROP TEMPORARY TABLE tmpExpiringQuotes;
END //
DELIMITER ;
