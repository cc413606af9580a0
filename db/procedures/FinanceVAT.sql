DELIMITER //
-- Builds a return from the confirmed income and expenses of the period (by payment date on cash schemes, else invoice date), in base currency.
-- @Identity: the new return's ID, or -1 when an entry of the period has no cost centre. A locked return over the period stops it; an unlocked
-- return of the same branch and period is replaced. Flat-rate schemes charge the rate of parameter 28 (RealValue) on gross turnover.
CREATE OR REPLACE PROCEDURE uspGenerateVATReturn(IN BranchID INT, IN StartDate DATETIME, IN EndDate DATETIME, IN VATScheme VARCHAR(50), IN UserID VARCHAR(10),
  OUT `Identity` INT)
BEGIN
  DECLARE s DATE DEFAULT CAST(StartDate AS DATE); DECLARE e DATE DEFAULT CAST(EndDate AS DATE);
  DECLARE cash TINYINT(1) DEFAULT IFNULL(VATScheme, '') IN ('Cash', 'FlatRateCashTurnover');
  DECLARE flat TINYINT(1) DEFAULT IFNULL(VATScheme, '') LIKE 'FlatRate%';
  DECLARE b INT DEFAULT IFNULL(BranchID, 0); DECLARE fr DECIMAL(19,4);
  DECLARE b1, b2, b4, b6, b7, b8, b9 DECIMAL(19,4);
  IF EXISTS (SELECT 1 FROM tblVATReturn v WHERE v.Locked = 1 AND v.StartDate <= e AND v.EndDate >= s AND (b = 0 OR IFNULL(v.BranchID, 0) IN (0, b))) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'A locked VAT return covers this period';
  END IF;
  DROP TEMPORARY TABLE IF EXISTS tmpVATEntry;
  CREATE TEMPORARY TABLE tmpVATEntry AS
    SELECT 'Income' AS RecordType, i.ID AS RecordID, i.IncomeType AS CostCentre, i.ECSupply = 'Y' AS EC, IFNULL(i.VATRate, 0) AS VATRate,
      COALESCE(i.BaseCurrencyValueNet, i.ValueNet) AS Net, COALESCE(i.BaseCurrencyValueVAT, i.ValueVAT) AS VAT, COALESCE(i.BaseCurrencyValueGross, i.ValueGross) AS Gross
    FROM tblIncome i WHERE (b = 0 OR i.BranchID = b) AND i.ConfirmedEntry = 'Y' AND IFNULL(i.NonVAT, 'N') <> 'Y'
      AND CAST(IF(cash, i.PaymentDate, i.InvoiceDate) AS DATE) BETWEEN s AND e AND (cash = 0 OR i.PaymentStatus = 'P')
    UNION ALL
    SELECT 'Expense', x.ID, x.PurchaseType, x.ECSupply = 'Y', IFNULL(x.VATRate, 0), COALESCE(x.BaseCurrencyValueNet, x.ValueNet),
      COALESCE(x.BaseCurrencyValueVAT, x.ValueVAT), COALESCE(x.BaseCurrencyValueGross, x.ValueGross)
    FROM tblExpense x WHERE (b = 0 OR x.BranchID = b) AND x.ConfirmedEntry = 'Y' AND IFNULL(x.NonVAT, 'N') <> 'Y'
      AND CAST(IF(cash, x.PaymentDate, x.InvoiceDate) AS DATE) BETWEEN s AND e AND (cash = 0 OR x.PaymentStatus = 'P');
  IF EXISTS (SELECT 1 FROM tmpVATEntry t WHERE TRIM(IFNULL(t.CostCentre, '')) = '') THEN
    SET `Identity` = -1;
  ELSE
    SELECT IFNULL(SUM(IF(t.RecordType = 'Income' AND NOT t.EC, t.VAT, 0)), 0), IFNULL(SUM(IF(t.RecordType = 'Expense' AND t.EC, ROUND(t.Net * t.VATRate / 100, 2), 0)), 0),
      IFNULL(SUM(IF(t.RecordType = 'Expense', t.VAT, 0)), 0), IFNULL(SUM(IF(t.RecordType = 'Income', IF(flat, t.Gross, t.Net), 0)), 0),
      IFNULL(SUM(IF(t.RecordType = 'Expense', t.Net, 0)), 0), IFNULL(SUM(IF(t.RecordType = 'Income' AND t.EC, t.Net, 0)), 0),
      IFNULL(SUM(IF(t.RecordType = 'Expense' AND t.EC, t.Net, 0)), 0)
    INTO b1, b2, b4, b6, b7, b8, b9 FROM tmpVATEntry t;
    IF flat THEN
      SELECT p.RealValue INTO fr FROM tblParameters p WHERE p.Code = 28 LIMIT 1;
      SET b1 = ROUND(b6 * IFNULL(fr, 0) / 100, 2), b4 = 0;
    END IF;
    DELETE r, v FROM tblVATReturn v LEFT JOIN tblVATReturnEntry r ON r.VATReturnID = v.ID
    WHERE v.Locked = 0 AND IFNULL(v.BranchID, 0) = b AND v.StartDate = s AND v.EndDate = e;
    INSERT INTO tblVATReturn (StartDate, EndDate, BranchID, VATScheme, VATDueSales, VATDueAcquisitions, TotalVATDue, VATReclaimedCurrPeriod, NetVATDue,
      TotalValueSalesExVAT, TotalValuePurchasesExVAT, TotalValueGoodsSuppliedExVAT, TotalAcquisitionsExVAT, LastUpdatedTime, LastUpdatedUser)
    VALUES (s, e, b, VATScheme, b1, b2, b1 + b2, b4 + b2, ABS(b1 + b2 - b4 - b2), TRUNCATE(b6, 0), TRUNCATE(b7, 0), TRUNCATE(b8, 0), TRUNCATE(b9, 0), NOW(), UserID);
    SET `Identity` = LAST_INSERT_ID();
    INSERT INTO tblVATReturnEntry (VATReturnID, RecordType, RecordID, ValueNet, ValueVAT) SELECT `Identity`, t.RecordType, t.RecordID, t.Net, t.VAT FROM tmpVATEntry t;
  END IF;
  DROP TEMPORARY TABLE tmpVATEntry;
END //

-- Removes the unlocked returns of the period (every branch); locked ones stay.
CREATE OR REPLACE PROCEDURE uspDeleteVATReturn(IN VATStartDate DATETIME, IN VATEndDate DATETIME)
BEGIN
  DELETE r, v FROM tblVATReturn v LEFT JOIN tblVATReturnEntry r ON r.VATReturnID = v.ID
  WHERE v.Locked = 0 AND v.StartDate = CAST(VATStartDate AS DATE) AND v.EndDate = CAST(VATEndDate AS DATE);
END //

CREATE OR REPLACE PROCEDURE uspLockVATReturn(IN VATReturnID INT, IN UserID VARCHAR(10))
BEGIN
  UPDATE tblVATReturn v SET v.Locked = 1, v.LockedTime = NOW(), v.LockedUser = UserID, v.LastUpdatedTime = NOW(), v.LastUpdatedUser = UserID WHERE v.ID = VATReturnID;
END //

CREATE OR REPLACE PROCEDURE uspUnLockVATReturn(IN VATReturnID INT, IN UserID VARCHAR(10))
BEGIN
  UPDATE tblVATReturn v SET v.Locked = 0, v.LockedTime = NULL, v.LockedUser = NULL, v.LastUpdatedTime = NOW(), v.LastUpdatedUser = UserID WHERE v.ID = VATReturnID;
END //

CREATE OR REPLACE PROCEDURE uspUpdateVATReturnPaid(IN BranchID INT, IN StartDate DATETIME, IN EndDate DATETIME, IN PaidDate DATETIME, IN UserID VARCHAR(10))
BEGIN
  UPDATE tblVATReturn v SET v.PaidDate = PaidDate, v.LastUpdatedTime = NOW(), v.LastUpdatedUser = UserID
  WHERE IFNULL(v.BranchID, 0) = IFNULL(BranchID, 0) AND v.StartDate = CAST(StartDate AS DATE) AND v.EndDate = CAST(EndDate AS DATE);
END //

-- HMRC's receipt of a submitted return: the obligation is then fulfilled (status F).
CREATE OR REPLACE PROCEDURE uspUpdateVATReturnHMRCSubmission(IN VATReturnID INT, IN ReceiptID VARCHAR(36), IN ReceiptTimestamp VARCHAR(20), IN Notes VARCHAR(2000),
  IN UserID VARCHAR(10))
BEGIN
  UPDATE tblVATReturn v SET v.ReceiptID = ReceiptID, v.ReceiptTimestamp = ReceiptTimestamp, v.Notes = Notes, v.OnlineStatus = 'F',
    v.ReceivedDate = IFNULL(v.ReceivedDate, NOW()), v.LastUpdatedTime = NOW(), v.LastUpdatedUser = UserID WHERE v.ID = VATReturnID;
END //

CREATE OR REPLACE PROCEDURE uspUpdateVATReturnNotes(IN VATReturnID INT, IN Notes VARCHAR(2000), IN UserID VARCHAR(10))
BEGIN
  UPDATE tblVATReturn v SET v.Notes = Notes, v.LastUpdatedTime = NOW(), v.LastUpdatedUser = UserID WHERE v.ID = VATReturnID;
END //

CREATE OR REPLACE PROCEDURE uspUpdateVATReturnHMRCObligation(IN VATReturnID INT, IN DueDate DATETIME, IN OnlineStatus CHAR(1), IN ReceivedDate DATETIME,
  IN PeriodKey CHAR(4), IN UserID VARCHAR(10))
BEGIN
  UPDATE tblVATReturn v SET v.DueDate = DueDate, v.OnlineStatus = OnlineStatus, v.ReceivedDate = ReceivedDate, v.PeriodKey = PeriodKey,
    v.LastUpdatedTime = NOW(), v.LastUpdatedUser = UserID WHERE v.ID = VATReturnID;
END //

CREATE OR REPLACE PROCEDURE uspGetLatestVATPeriodDates()
BEGIN
  SELECT CAST(v.StartDate AS DATETIME), CAST(v.EndDate AS DATETIME) FROM tblVATReturn v ORDER BY v.EndDate DESC, v.ID DESC LIMIT 1;
END //
DELIMITER ;
