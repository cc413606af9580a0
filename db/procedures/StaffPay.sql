DELIMITER //
CREATE OR REPLACE PROCEDURE uspGetEmployeePAYEDetails(IN EmployeeID VARCHAR(10))
BEGIN
  SELECT p.EmployeeID, p.TaxCode, p.NICode, p.WeekMonthOne, p.PaidasDirector, p.AggregatedEarnings, p.P11DRequired, p.PaymentMethod, p.AccountName,
    p.AccountNumber, p.SortCode, p.BankName, p.BankAddress
  FROM tblEmployeePAYEDetails p WHERE p.EmployeeID = EmployeeID;
END //

-- Adds or replaces the employee's PAYE and bank details.
CREATE OR REPLACE PROCEDURE uspUpdateEmployeePAYEDetails(IN EmployeeID VARCHAR(10), IN NICode CHAR(1), IN TaxCode VARCHAR(9), IN WeekMonthOne TINYINT(1),
  IN PaidasDirector TINYINT(1), IN AggregatedEarnings TINYINT(1), IN P11DRequired TINYINT(1), IN PaymentMethod CHAR(1), IN AccountName VARCHAR(100),
  IN AccountNumber VARCHAR(20), IN SortCode VARCHAR(10), IN BankName VARCHAR(100), IN BankAddress VARCHAR(250), IN UserID VARCHAR(10))
BEGIN
  INSERT INTO tblEmployeePAYEDetails (EmployeeID, TaxCode, NICode, WeekMonthOne, PaidasDirector, AggregatedEarnings, P11DRequired, PaymentMethod, AccountName,
    AccountNumber, SortCode, BankName, BankAddress, LastUpdatedTime, LastUpdatedUser)
  VALUES (EmployeeID, TaxCode, NICode, IFNULL(WeekMonthOne, 0), IFNULL(PaidasDirector, 0), IFNULL(AggregatedEarnings, 0), IFNULL(P11DRequired, 0), PaymentMethod,
    AccountName, AccountNumber, SortCode, BankName, BankAddress, NOW(), UserID)
  ON DUPLICATE KEY UPDATE TaxCode = VALUES(TaxCode), NICode = VALUES(NICode), WeekMonthOne = VALUES(WeekMonthOne), PaidasDirector = VALUES(PaidasDirector),
    AggregatedEarnings = VALUES(AggregatedEarnings), P11DRequired = VALUES(P11DRequired), PaymentMethod = VALUES(PaymentMethod), AccountName = VALUES(AccountName),
    AccountNumber = VALUES(AccountNumber), SortCode = VALUES(SortCode), BankName = VALUES(BankName), BankAddress = VALUES(BankAddress),
    LastUpdatedTime = VALUES(LastUpdatedTime), LastUpdatedUser = VALUES(LastUpdatedUser);
END //

CREATE OR REPLACE PROCEDURE uspDeleteEmployeePAYEDetails(IN EmployeeID VARCHAR(10))
BEGIN
  DELETE p FROM tblEmployeePAYEDetails p WHERE p.EmployeeID = EmployeeID;
END //

-- Each of the employee's pay rates ends the day before the next one starts; the latest stays open.
CREATE OR REPLACE PROCEDURE StaffPayRateEndDates(IN EmployeeID VARCHAR(10))
BEGIN
  UPDATE tblEmployeePayRate r JOIN (SELECT x.ID, LEAD(x.EffectiveStartDate) OVER (ORDER BY x.EffectiveStartDate, x.ID) AS NextStart
    FROM tblEmployeePayRate x WHERE x.EmployeeID = EmployeeID) n ON n.ID = r.ID
  SET r.EffectiveEndDate = n.NextStart - INTERVAL 1 DAY;
END //

-- ID 0 adds a rate, else updates it; approved by the saving user now.
CREATE OR REPLACE PROCEDURE uspUpdateEmployeePayRate(IN ID INT, IN EmployeeID VARCHAR(10), IN EffectiveStartDate DATETIME, IN AnnualSalary DECIMAL(19,4),
  IN HourlyRateStd DECIMAL(19,4), IN HourlyRateOT1 DECIMAL(19,4), IN HourlyRateOT2 DECIMAL(19,4), IN HourlyRateOT3 DECIMAL(19,4), IN HourlyRateOT4 DECIMAL(19,4),
  IN Narrative VARCHAR(1024), IN ApprovedBy VARCHAR(10), IN UserID VARCHAR(10))
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblEmployeePayRate (EmployeeID, EffectiveStartDate, AnnualSalary, HourlyRateStd, HourlyRateOT1, HourlyRateOT2, HourlyRateOT3, HourlyRateOT4, Narrative,
      ApprovedDate, ApprovedBy, LastUpdatedTime, LastUpdatedUser)
    VALUES (EmployeeID, EffectiveStartDate, AnnualSalary, HourlyRateStd, HourlyRateOT1, HourlyRateOT2, HourlyRateOT3, HourlyRateOT4, Narrative, NOW(), ApprovedBy, NOW(), UserID);
  ELSE
    UPDATE tblEmployeePayRate r SET r.EffectiveStartDate = EffectiveStartDate, r.AnnualSalary = AnnualSalary, r.HourlyRateStd = HourlyRateStd,
      r.HourlyRateOT1 = HourlyRateOT1, r.HourlyRateOT2 = HourlyRateOT2, r.HourlyRateOT3 = HourlyRateOT3, r.HourlyRateOT4 = HourlyRateOT4, r.Narrative = Narrative,
      r.ApprovedDate = NOW(), r.ApprovedBy = ApprovedBy, r.LastUpdatedTime = NOW(), r.LastUpdatedUser = UserID
    WHERE r.ID = ID AND r.EmployeeID = EmployeeID;
  END IF;
  CALL StaffPayRateEndDates(EmployeeID);
END //

CREATE OR REPLACE PROCEDURE uspDeleteEmployeePayRate(IN ID INT, IN EmployeeID VARCHAR(10), IN UserID VARCHAR(10))
BEGIN
  DELETE r FROM tblEmployeePayRate r WHERE r.ID = ID AND r.EmployeeID = EmployeeID;
  CALL StaffPayRateEndDates(EmployeeID);
END //

-- ID 0 updates the employee's payslip of the same tax year, period and reference (a re-import) or adds one; OutID gives the payslip's ID.
CREATE OR REPLACE PROCEDURE uspUpdateEmployeePayslips(IN ID INT, IN Reference VARCHAR(10), IN EmployeeID VARCHAR(10), IN PayslipDate DATETIME, IN PaymentDate DATETIME,
  IN TaxYear VARCHAR(10), IN TaxPeriod SMALLINT, IN DateFrom DATETIME, IN DateTo DATETIME, IN GrossPay DECIMAL(19,4), IN NI DECIMAL(19,4), IN Tax DECIMAL(19,4),
  IN OtherDeductions DECIMAL(19,4), IN Net DECIMAL(19,4), IN PDFFileName VARCHAR(1024), IN Status SMALLINT, IN OtherInfo VARCHAR(1024), IN UserID VARCHAR(10),
  IN ImportBatchNumber INT, OUT OutID INT)
BEGIN
  SET OutID = IF(IFNULL(ID, 0) <> 0, ID, (SELECT MIN(p.ID) FROM tblEmployeePayslip p WHERE p.EmployeeID = EmployeeID AND p.TaxYear <=> TaxYear
    AND p.TaxPeriod <=> TaxPeriod AND p.Reference <=> Reference));
  IF OutID IS NULL THEN
    INSERT INTO tblEmployeePayslip (Reference, EmployeeID, PayslipDate, PaymentDate, TaxYear, TaxPeriod, DateFrom, DateTo, GrossPay, NI, Tax, OtherDeductions, Net,
      PDFFileName, Status, OtherInfo, LastUpdatedTime, LastUpdatedUser, ImportBatchNumber)
    VALUES (Reference, EmployeeID, PayslipDate, PaymentDate, TaxYear, TaxPeriod, DateFrom, DateTo, GrossPay, NI, Tax, OtherDeductions, Net,
      PDFFileName, IFNULL(Status, 0), OtherInfo, NOW(), UserID, ImportBatchNumber);
    SET OutID = LAST_INSERT_ID();
  ELSE
    UPDATE tblEmployeePayslip p SET p.Reference = Reference, p.EmployeeID = EmployeeID, p.PayslipDate = PayslipDate, p.PaymentDate = PaymentDate, p.TaxYear = TaxYear,
      p.TaxPeriod = TaxPeriod, p.DateFrom = DateFrom, p.DateTo = DateTo, p.GrossPay = GrossPay, p.NI = NI, p.Tax = Tax, p.OtherDeductions = OtherDeductions, p.Net = Net,
      p.PDFFileName = PDFFileName, p.Status = IFNULL(Status, 0), p.OtherInfo = OtherInfo, p.LastUpdatedTime = NOW(), p.LastUpdatedUser = UserID,
      p.ImportBatchNumber = ImportBatchNumber
    WHERE p.ID = OutID;
  END IF;
END //

-- The PDF of the employee's payslip of that day, tax year and period; one waiting for its PDF (129) becomes valid (0).
CREATE OR REPLACE PROCEDURE uspUpdateEmployeePayslipFileName(IN EmployeeID VARCHAR(10), IN PayslipDate DATETIME, IN TaxYear VARCHAR(10), IN TaxPeriod SMALLINT,
  IN PDFFileName VARCHAR(1024), IN UserID VARCHAR(10))
BEGIN
  UPDATE tblEmployeePayslip p SET p.PDFFileName = PDFFileName, p.Status = IF(p.Status = 129, 0, p.Status), p.LastUpdatedTime = NOW(), p.LastUpdatedUser = UserID
  WHERE p.EmployeeID = EmployeeID AND DATE(p.PayslipDate) <=> DATE(PayslipDate) AND p.TaxYear = TaxYear AND p.TaxPeriod = TaxPeriod;
END //

CREATE OR REPLACE PROCEDURE uspGetEmployeePayslipsByID(IN ID INT)
BEGIN
  SELECT p.ID, p.Reference, p.EmployeeID, p.PayslipDate, p.PaymentDate, p.TaxYear, p.TaxPeriod, p.DateFrom, p.DateTo, p.GrossPay, p.NI, p.Tax, p.OtherDeductions,
    p.Net, p.PDFFileName, p.Status, p.OtherInfo, p.LastUpdatedTime, p.LastUpdatedUser, p.ImportBatchNumber
  FROM tblEmployeePayslip p WHERE p.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspDeleteEmployeePayslips(IN ID INT)
BEGIN
  DELETE p FROM tblEmployeePayslip p WHERE p.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspInsertWagesImport(IN ID INT, IN BranchID INT, IN EmployeeID VARCHAR(10), IN TaxYear VARCHAR(10), IN TaxMonth INT, IN TaxWeek INT,
  IN Date DATETIME, IN EmployeeName VARCHAR(100), IN GrossValue DECIMAL(19,4), IN Deductions DECIMAL(19,4), IN NetValue DECIMAL(19,4), IN LinkedExpenseID INT,
  IN Reconciled TINYINT(1), IN ReconciledDate DATETIME, IN ReconciledUser VARCHAR(10), IN ISOCurrencyCode CHAR(3), IN LastUpdatedUser VARCHAR(10), IN ImportBatchNumber INT)
BEGIN
  INSERT INTO tblWagesImport (BranchID, TaxYear, TaxMonth, TaxWeek, Date, EmployeeID, EmployeeName, GrossValue, Deductions, NetValue, ImportBatchNumber,
    LinkedExpenseID, ISOCurrencyCode, Reconciled, ReconciledUser, ReconciledDate, LastUpdatedTime, LastUpdatedUser)
  VALUES (BranchID, TaxYear, TaxMonth, TaxWeek, Date, EmployeeID, EmployeeName, GrossValue, Deductions, NetValue, ImportBatchNumber,
    LinkedExpenseID, ISOCurrencyCode, IFNULL(Reconciled, 0), ReconciledUser, ReconciledDate, NOW(), LastUpdatedUser);
END //

CREATE OR REPLACE PROCEDURE uspUpdateWagesImport(IN ID INT, IN BranchID INT, IN EmployeeID VARCHAR(10), IN TaxYear VARCHAR(10), IN TaxMonth INT, IN TaxWeek INT,
  IN Date DATETIME, IN EmployeeName VARCHAR(100), IN GrossValue DECIMAL(19,4), IN Deductions DECIMAL(19,4), IN NetValue DECIMAL(19,4), IN LinkedExpenseID INT,
  IN Reconciled TINYINT(1), IN ReconciledDate DATETIME, IN ReconciledUser VARCHAR(10), IN ISOCurrencyCode CHAR(3), IN LastUpdatedUser VARCHAR(10), IN ImportBatchNumber INT)
BEGIN
  UPDATE tblWagesImport w SET w.BranchID = BranchID, w.TaxYear = TaxYear, w.TaxMonth = TaxMonth, w.TaxWeek = TaxWeek, w.Date = Date, w.EmployeeID = EmployeeID,
    w.EmployeeName = EmployeeName, w.GrossValue = GrossValue, w.Deductions = Deductions, w.NetValue = NetValue, w.ImportBatchNumber = ImportBatchNumber,
    w.LinkedExpenseID = LinkedExpenseID, w.ISOCurrencyCode = ISOCurrencyCode, w.Reconciled = IFNULL(Reconciled, 0), w.ReconciledUser = ReconciledUser,
    w.ReconciledDate = ReconciledDate, w.LastUpdatedTime = NOW(), w.LastUpdatedUser = LastUpdatedUser
  WHERE w.ID = ID;
END //

-- Deletes an imported wages batch; ReturnCode 50000 (nothing deleted) when a line falls on or before the locked date, else 0.
CREATE OR REPLACE PROCEDURE uspDeleteAllWagesImportByBatchNumber(IN ImportBatchNumber INT, OUT ReturnCode INT)
BEGIN
  DECLARE locked DATETIME;
  CALL uspGetLockedDate(locked);
  IF locked IS NOT NULL AND EXISTS (SELECT 1 FROM tblWagesImport w WHERE w.ImportBatchNumber = ImportBatchNumber AND w.Date < DATE(locked) + INTERVAL 1 DAY) THEN
    SET ReturnCode = 50000;
  ELSE
    DELETE w FROM tblWagesImport w WHERE w.ImportBatchNumber = ImportBatchNumber;
    SET ReturnCode = 0;
  END IF;
END //
DELIMITER ;
