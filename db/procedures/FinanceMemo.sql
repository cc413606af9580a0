DELIMITER //
-- Memo entries of a branch by type and day; the weekly summaries read and write them through FinanceMemoDays and FinanceSaveMemos.
CREATE OR REPLACE PROCEDURE uspGetMemoEntry(IN ID INT, IN BranchID INT, IN TypeOfEntry VARCHAR(10), IN EntryDate DATETIME)
BEGIN
  SELECT m.ID, m.BranchID, m.TypeOfEntry, CAST(m.EntryDate AS DATETIME) AS EntryDate, m.NetAmount, m.VATAmount, m.GrossAmount, m.Description, m.LastUpdated,
    m.UserID, m.ISOCurrencyCode, m.BaseISOCurrencyCode, m.BaseCurrencyNetAmount, m.BaseCurrencyVATAmount, m.BaseCurrencyGrossAmount, m.OrgID, m.DebitTransaction
  FROM tblMemoEntry m WHERE (ID IS NOT NULL AND m.ID = ID)
    OR (ID IS NULL AND m.BranchID = BranchID AND m.TypeOfEntry = TypeOfEntry AND m.EntryDate = CAST(EntryDate AS DATE));
END //

CREATE OR REPLACE PROCEDURE uspGetMemoEntryByDate(IN ID INT, IN BranchID INT, IN TypeOfEntry VARCHAR(10), IN EntryDate DATETIME)
BEGIN
  CALL uspGetMemoEntry(NULL, BranchID, TypeOfEntry, EntryDate);
END //

-- Memo entries of a branch and type in a date range, under the name CommonFormsubs.GetDetailsByDateRange calls.
CREATE OR REPLACE PROCEDURE `BWHITE  0`(IN BranchID INT, IN TypeOfEntry VARCHAR(10), IN StartDate DATETIME, IN EndDate DATETIME)
BEGIN
  SELECT m.ID, m.BranchID, m.TypeOfEntry, CAST(m.EntryDate AS DATETIME) AS EntryDate, m.NetAmount, m.VATAmount, m.GrossAmount, m.Description, m.LastUpdated,
    m.UserID, m.ISOCurrencyCode, m.BaseISOCurrencyCode, m.BaseCurrencyNetAmount, m.BaseCurrencyVATAmount, m.BaseCurrencyGrossAmount, m.OrgID, m.DebitTransaction
  FROM tblMemoEntry m WHERE m.BranchID = BranchID AND m.TypeOfEntry = TypeOfEntry AND m.EntryDate BETWEEN CAST(StartDate AS DATE) AND CAST(EndDate AS DATE)
  ORDER BY m.EntryDate;
END //

-- Entries dated up to the locked date (the latest locked VAT return) are closed: neither saved nor deleted.
CREATE OR REPLACE PROCEDURE FinanceCheckOpen(IN pDate DATETIME)
BEGIN
  DECLARE l DATETIME;
  CALL uspGetLockedDate(l);
  IF l IS NOT NULL AND pDate <= l THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'The entry date falls in a locked VAT period';
  END IF;
END //

-- Saves by ID, or without one by branch, type and day (replacing that day's entry).
CREATE OR REPLACE PROCEDURE uspUpdateMemoEntry(IN ID INT, IN BranchID INT, IN TypeOfEntry VARCHAR(10), IN EntryDate DATETIME, IN NetAmount DECIMAL(19,4),
  IN VATAmount DECIMAL(19,4), IN GrossAmount DECIMAL(19,4), IN Description VARCHAR(255), IN UserID VARCHAR(10), IN ISOCurrencyCode CHAR(3),
  IN BaseISOCurrencyCode CHAR(3), IN OrgID VARCHAR(10), IN DebitTransaction TINYINT(1))
BEGIN
  CALL FinanceCheckOpen(EntryDate);
  IF ID IS NULL THEN
    INSERT INTO tblMemoEntry (BranchID, TypeOfEntry, EntryDate, NetAmount, VATAmount, GrossAmount, Description, LastUpdated, UserID, ISOCurrencyCode,
      BaseISOCurrencyCode, BaseCurrencyNetAmount, BaseCurrencyVATAmount, BaseCurrencyGrossAmount, OrgID, DebitTransaction)
    VALUES (BranchID, TypeOfEntry, EntryDate, IFNULL(NetAmount, 0), IFNULL(VATAmount, 0), IFNULL(GrossAmount, 0), Description, NOW(), UserID, ISOCurrencyCode,
      BaseISOCurrencyCode, LedgerBaseValue(NetAmount, ISOCurrencyCode, BaseISOCurrencyCode, EntryDate), LedgerBaseValue(VATAmount, ISOCurrencyCode, BaseISOCurrencyCode, EntryDate),
      LedgerBaseValue(GrossAmount, ISOCurrencyCode, BaseISOCurrencyCode, EntryDate), OrgID, IFNULL(DebitTransaction, 0))
    ON DUPLICATE KEY UPDATE NetAmount = VALUES(NetAmount), VATAmount = VALUES(VATAmount), GrossAmount = VALUES(GrossAmount), Description = VALUES(Description),
      LastUpdated = NOW(), UserID = VALUES(UserID), ISOCurrencyCode = VALUES(ISOCurrencyCode), BaseISOCurrencyCode = VALUES(BaseISOCurrencyCode),
      BaseCurrencyNetAmount = VALUES(BaseCurrencyNetAmount), BaseCurrencyVATAmount = VALUES(BaseCurrencyVATAmount),
      BaseCurrencyGrossAmount = VALUES(BaseCurrencyGrossAmount), OrgID = VALUES(OrgID), DebitTransaction = VALUES(DebitTransaction);
  ELSE
    UPDATE tblMemoEntry m SET m.BranchID = BranchID, m.TypeOfEntry = TypeOfEntry, m.EntryDate = EntryDate, m.NetAmount = IFNULL(NetAmount, 0),
      m.VATAmount = IFNULL(VATAmount, 0), m.GrossAmount = IFNULL(GrossAmount, 0), m.Description = Description, m.LastUpdated = NOW(), m.UserID = UserID,
      m.ISOCurrencyCode = ISOCurrencyCode, m.BaseISOCurrencyCode = BaseISOCurrencyCode,
      m.BaseCurrencyNetAmount = LedgerBaseValue(NetAmount, ISOCurrencyCode, BaseISOCurrencyCode, EntryDate),
      m.BaseCurrencyVATAmount = LedgerBaseValue(VATAmount, ISOCurrencyCode, BaseISOCurrencyCode, EntryDate),
      m.BaseCurrencyGrossAmount = LedgerBaseValue(GrossAmount, ISOCurrencyCode, BaseISOCurrencyCode, EntryDate), m.OrgID = OrgID,
      m.DebitTransaction = IFNULL(DebitTransaction, 0)
    WHERE m.ID = ID;
  END IF;
END //

-- ReturnCode 1 when deleted, 0 when there is no such entry, -1 when its date is locked.
CREATE OR REPLACE PROCEDURE uspDeleteMemoEntry(IN ID INT, OUT ReturnCode INT)
BEGIN
  DECLARE d DATE; DECLARE l DATETIME;
  SELECT m.EntryDate INTO d FROM tblMemoEntry m WHERE m.ID = ID;
  CALL uspGetLockedDate(l);
  IF d IS NULL THEN SET ReturnCode = 0;
  ELSEIF l IS NOT NULL AND d <= l THEN SET ReturnCode = -1;
  ELSE DELETE FROM tblMemoEntry WHERE tblMemoEntry.ID = ID; SET ReturnCode = 1;
  END IF;
END //

-- One row per day from pStart to pEnd with that day's memo entry of type pType (NULL amounts where there is none).
CREATE OR REPLACE PROCEDURE FinanceMemoDays(IN pBranch INT, IN pType VARCHAR(10), IN pStart DATETIME, IN pEnd DATETIME)
BEGIN
  WITH RECURSIVE d AS (SELECT CAST(pStart AS DATE) AS dt UNION ALL SELECT dt + INTERVAL 1 DAY FROM d WHERE dt < CAST(pEnd AS DATE))
  SELECT m.NetAmount, m.VATAmount, m.GrossAmount, m.Description, m.LastUpdated, m.UserID, m.ISOCurrencyCode, CAST(d.dt AS DATETIME) AS EntryDate
  FROM d LEFT JOIN tblMemoEntry m ON m.BranchID = pBranch AND m.TypeOfEntry = pType AND m.EntryDate = d.dt ORDER BY d.dt;
END //

-- Upserts the rows of tmpFinanceMemo (type, day, net, gross, description) for a branch; rows without a day or an amount are skipped.
CREATE OR REPLACE PROCEDURE FinanceSaveMemos(IN pBranch INT, IN pUser VARCHAR(10), IN pISO CHAR(3), IN pBase CHAR(3))
BEGIN
  DECLARE l DATETIME;
  CALL uspGetLockedDate(l);
  IF EXISTS (SELECT 1 FROM tmpFinanceMemo t WHERE t.d IS NOT NULL AND t.n IS NOT NULL AND t.d <= l) THEN
    DROP TEMPORARY TABLE tmpFinanceMemo;
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'The entry date falls in a locked VAT period';
  END IF;
  INSERT INTO tblMemoEntry (BranchID, TypeOfEntry, EntryDate, NetAmount, VATAmount, GrossAmount, Description, LastUpdated, UserID, ISOCurrencyCode,
    BaseISOCurrencyCode, BaseCurrencyNetAmount, BaseCurrencyVATAmount, BaseCurrencyGrossAmount)
  SELECT pBranch, t.t, t.d, t.n, 0, IFNULL(t.g, t.n), IFNULL(t.s, ELT(FIELD(t.t, 'Payout', 'CashInHand', 'Cheque', 'Account', 'AccPymtRcd', 'Coupon', 'CashSale',
    'CardSale', 'NetSales'), 'Payouts', 'Cash In Hand', 'Cheque Sales', 'Account Sales', 'Account Payments Received', 'Coupon Sales', 'Cash Sales', 'Card Sales',
    'Net Sales')), NOW(), pUser, pISO, pBase, LedgerBaseValue(t.n, pISO, pBase, t.d), 0,
    LedgerBaseValue(IFNULL(t.g, t.n), pISO, pBase, t.d)
  FROM tmpFinanceMemo t WHERE t.d IS NOT NULL AND t.n IS NOT NULL
  ON DUPLICATE KEY UPDATE NetAmount = VALUES(NetAmount), VATAmount = 0, GrossAmount = VALUES(GrossAmount),
    Description = IFNULL(VALUES(Description), tblMemoEntry.Description), LastUpdated = NOW(), UserID = pUser, ISOCurrencyCode = pISO,
    BaseISOCurrencyCode = pBase, BaseCurrencyNetAmount = VALUES(BaseCurrencyNetAmount), BaseCurrencyVATAmount = 0,
    BaseCurrencyGrossAmount = VALUES(BaseCurrencyGrossAmount);
  DROP TEMPORARY TABLE tmpFinanceMemo;
END //

CREATE OR REPLACE PROCEDURE FinanceNewMemos()
BEGIN
  DROP TEMPORARY TABLE IF EXISTS tmpFinanceMemo;
  CREATE TEMPORARY TABLE tmpFinanceMemo (t VARCHAR(10), d DATE, n DECIMAL(19,4), g DECIMAL(19,4), s VARCHAR(255));
END //

-- Result sets in the reader's order: ten daily lists, seven week totals (dated the week's end), department sales, sales income, cash invoices, cash PAYE, notes and lock.
CREATE OR REPLACE PROCEDURE uspGetWeeklySalesSummaryData(IN BranchID INT, IN StartDate DATETIME, IN EndDate DATETIME, IN UserID VARCHAR(10),
  IN TypeOfIncome CHAR(1), IN ConfirmedEntry CHAR(1), IN ViewAdjustments TINYINT(1))
BEGIN
  DECLARE s DATE DEFAULT CAST(StartDate AS DATE); DECLARE e DATE DEFAULT CAST(EndDate AS DATE);
  CALL FinanceMemoDays(BranchID, 'Payout', s, e); CALL FinanceMemoDays(BranchID, 'Cheque', s, e); CALL FinanceMemoDays(BranchID, 'Account', s, e);
  CALL FinanceMemoDays(BranchID, 'Coupon', s, e); CALL FinanceMemoDays(BranchID, 'CashInHand', s, e); CALL FinanceMemoDays(BranchID, 'CashSale', s, e);
  CALL FinanceMemoDays(BranchID, 'CardSale', s, e);
  WITH RECURSIVE d AS (SELECT s AS dt UNION ALL SELECT dt + INTERVAL 1 DAY FROM d WHERE dt < e)
  SELECT CAST(SUM(i.ValueNet) AS DECIMAL(19,4)), CAST(SUM(i.ValueVAT) AS DECIMAL(19,4)), CAST(SUM(i.ValueGross) AS DECIMAL(19,4)), 'Cash Invoices',
    MAX(i.LastUpdatedTime), MAX(i.UserID), MAX(i.ISOCurrencyCode), CAST(d.dt AS DATETIME)
  FROM d LEFT JOIN tblIncome i ON i.BranchID = BranchID AND i.PaymentMethod = 'C' AND i.PaymentStatus = 'P' AND CAST(i.PaymentDate AS DATE) = d.dt
  GROUP BY d.dt ORDER BY d.dt;
  CALL FinanceMemoDays(BranchID, 'AccPymtRcd', s, e); CALL FinanceMemoDays(BranchID, 'NetSales', s, e);
  CALL uspGetMemoEntryDay(BranchID, 'TotalSale', e); CALL uspGetMemoEntryDay(BranchID, 'CustomerAc', e); CALL uspGetMemoEntryDay(BranchID, 'Banked', e);
  CALL uspGetMemoEntryDay(BranchID, 'ActCheques', e); CALL uspGetMemoEntryDay(BranchID, 'ActAccount', e); CALL uspGetMemoEntryDay(BranchID, 'ActCoupon', e);
  CALL uspGetMemoEntryDay(BranchID, 'WEPayouts', e);
  CALL FinanceDeptSales(BranchID, s, e);
  SELECT CAST(IFNULL(SUM(i.ValueNet), 0) AS DECIMAL(19,4)), CAST(IFNULL(SUM(i.ValueVAT), 0) AS DECIMAL(19,4)), CAST(IFNULL(SUM(i.ValueGross), 0) AS DECIMAL(19,4))
  FROM tblIncome i WHERE i.BranchID = BranchID AND CAST(i.InvoiceDate AS DATE) BETWEEN s AND e
    AND (TypeOfIncome IS NULL OR TRIM(TypeOfIncome) = '' OR i.TypeOfIncome = TypeOfIncome) AND (ConfirmedEntry IS NULL OR i.ConfirmedEntry = ConfirmedEntry)
    AND (IFNULL(ViewAdjustments, 0) = 1 OR TRIM(IFNULL(i.AdjustmentType, '')) = '');
  CALL FinanceCashTotals(BranchID, s, e);
  SELECT w.WeekNotes, w.WeekLocked FROM tblWeeklySalesSummary w WHERE w.BranchID = BranchID AND w.WeekEndDate = e;
END //

CREATE OR REPLACE PROCEDURE uspGetMemoEntryDay(IN pBranch INT, IN pType VARCHAR(10), IN pDate DATE)
BEGIN
  SELECT m.NetAmount, m.VATAmount, m.GrossAmount, m.Description, m.LastUpdated, m.UserID, m.ISOCurrencyCode, CAST(m.EntryDate AS DATETIME)
  FROM tblMemoEntry m WHERE m.BranchID = pBranch AND m.TypeOfEntry = pType AND m.EntryDate = pDate;
END //

CREATE OR REPLACE PROCEDURE FinanceDeptSales(IN pBranch INT, IN pStart DATE, IN pEnd DATE)
BEGIN
  SELECT CAST(d.SaleDate AS DATETIME), d.DeptName, d.ValueNet, d.ValueVAT, d.ValueGross, d.Adjustment, d.ISOCurrencyCode
  FROM tblDeptSale d WHERE d.BranchID = pBranch AND d.SaleDate BETWEEN pStart AND pEnd ORDER BY d.SaleDate, d.ID;
END //

-- Cash invoices: income paid in cash; cash PAYE: wages (PAYE) paid out of the till.
CREATE OR REPLACE PROCEDURE FinanceCashTotals(IN pBranch INT, IN pStart DATE, IN pEnd DATE)
BEGIN
  SELECT CAST(IFNULL(SUM(i.ValueGross), 0) AS DECIMAL(19,4)) FROM tblIncome i
  WHERE i.BranchID = pBranch AND i.PaymentMethod = 'C' AND i.PaymentStatus = 'P' AND CAST(i.PaymentDate AS DATE) BETWEEN pStart AND pEnd;
  SELECT CAST(IFNULL(SUM(x.ValueGross), 0) AS DECIMAL(19,4)) FROM tblExpense x
  WHERE x.BranchID = pBranch AND x.TillPayment = 1 AND x.PurchaseType LIKE '%PAYE%' AND CAST(IFNULL(x.PaymentDate, x.InvoiceDate) AS DATE) BETWEEN pStart AND pEnd;
END //

-- A locked week is refused unless the same call unlocks it.
CREATE OR REPLACE PROCEDURE FinanceCheckWeek(IN pBranch INT, IN pEnd DATETIME, IN pLock TINYINT(1))
BEGIN
  IF IFNULL(pLock, 1) = 1 AND EXISTS (SELECT 1 FROM tblWeeklySalesSummary w WHERE w.BranchID = pBranch AND w.WeekEndDate = CAST(pEnd AS DATE) AND w.WeekLocked = 1) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'The week is locked';
  END IF;
END //

-- The week's daily takings, totals, five department values (dated the week's end), notes and lock; an EPOS-only save leaves out the rest (NULL).
CREATE OR REPLACE PROCEDURE uspUpdateWeeklySalesSummaryData(IN BranchID INT, IN WeekEndDate DATETIME, IN UserID VARCHAR(10), IN ISOCurrencyCode CHAR(3), IN BaseISOCurrencyCode CHAR(3),
  IN PayoutEntryDate1 DATETIME, IN PayoutValue1 DECIMAL(19,4), IN PayoutEntryDate2 DATETIME, IN PayoutValue2 DECIMAL(19,4),
  IN PayoutEntryDate3 DATETIME, IN PayoutValue3 DECIMAL(19,4), IN PayoutEntryDate4 DATETIME, IN PayoutValue4 DECIMAL(19,4),
  IN PayoutEntryDate5 DATETIME, IN PayoutValue5 DECIMAL(19,4), IN PayoutEntryDate6 DATETIME, IN PayoutValue6 DECIMAL(19,4),
  IN PayoutEntryDate7 DATETIME, IN PayoutValue7 DECIMAL(19,4), IN CashInHandEntryDate1 DATETIME, IN CashInHandValue1 DECIMAL(19,4),
  IN CashInHandEntryDate2 DATETIME, IN CashInHandValue2 DECIMAL(19,4), IN CashInHandEntryDate3 DATETIME, IN CashInHandValue3 DECIMAL(19,4),
  IN CashInHandEntryDate4 DATETIME, IN CashInHandValue4 DECIMAL(19,4), IN CashInHandEntryDate5 DATETIME, IN CashInHandValue5 DECIMAL(19,4),
  IN CashInHandEntryDate6 DATETIME, IN CashInHandValue6 DECIMAL(19,4), IN CashInHandEntryDate7 DATETIME, IN CashInHandValue7 DECIMAL(19,4),
  IN ChequeEntryDate1 DATETIME, IN ChequeValue1 DECIMAL(19,4), IN ChequeEntryDate2 DATETIME, IN ChequeValue2 DECIMAL(19,4),
  IN ChequeEntryDate3 DATETIME, IN ChequeValue3 DECIMAL(19,4), IN ChequeEntryDate4 DATETIME, IN ChequeValue4 DECIMAL(19,4),
  IN ChequeEntryDate5 DATETIME, IN ChequeValue5 DECIMAL(19,4), IN ChequeEntryDate6 DATETIME, IN ChequeValue6 DECIMAL(19,4),
  IN ChequeEntryDate7 DATETIME, IN ChequeValue7 DECIMAL(19,4), IN AccountEntryDate1 DATETIME, IN AccountValue1 DECIMAL(19,4),
  IN AccountEntryDate2 DATETIME, IN AccountValue2 DECIMAL(19,4), IN AccountEntryDate3 DATETIME, IN AccountValue3 DECIMAL(19,4),
  IN AccountEntryDate4 DATETIME, IN AccountValue4 DECIMAL(19,4), IN AccountEntryDate5 DATETIME, IN AccountValue5 DECIMAL(19,4),
  IN AccountEntryDate6 DATETIME, IN AccountValue6 DECIMAL(19,4), IN AccountEntryDate7 DATETIME, IN AccountValue7 DECIMAL(19,4),
  IN AccountPaymentEntryDate1 DATETIME, IN AccountPaymentValue1 DECIMAL(19,4), IN AccountPaymentEntryDate2 DATETIME,
  IN AccountPaymentValue2 DECIMAL(19,4), IN AccountPaymentEntryDate3 DATETIME, IN AccountPaymentValue3 DECIMAL(19,4),
  IN AccountPaymentEntryDate4 DATETIME, IN AccountPaymentValue4 DECIMAL(19,4), IN AccountPaymentEntryDate5 DATETIME,
  IN AccountPaymentValue5 DECIMAL(19,4), IN AccountPaymentEntryDate6 DATETIME, IN AccountPaymentValue6 DECIMAL(19,4),
  IN AccountPaymentEntryDate7 DATETIME, IN AccountPaymentValue7 DECIMAL(19,4), IN CouponEntryDate1 DATETIME, IN CouponValue1 DECIMAL(19,4),
  IN CouponEntryDate2 DATETIME, IN CouponValue2 DECIMAL(19,4), IN CouponEntryDate3 DATETIME, IN CouponValue3 DECIMAL(19,4),
  IN CouponEntryDate4 DATETIME, IN CouponValue4 DECIMAL(19,4), IN CouponEntryDate5 DATETIME, IN CouponValue5 DECIMAL(19,4),
  IN CouponEntryDate6 DATETIME, IN CouponValue6 DECIMAL(19,4), IN CouponEntryDate7 DATETIME, IN CouponValue7 DECIMAL(19,4),
  IN CashSaleEntryDate1 DATETIME, IN CashSaleValue1 DECIMAL(19,4), IN CashSaleEntryDate2 DATETIME, IN CashSaleValue2 DECIMAL(19,4),
  IN CashSaleEntryDate3 DATETIME, IN CashSaleValue3 DECIMAL(19,4), IN CashSaleEntryDate4 DATETIME, IN CashSaleValue4 DECIMAL(19,4),
  IN CashSaleEntryDate5 DATETIME, IN CashSaleValue5 DECIMAL(19,4), IN CashSaleEntryDate6 DATETIME, IN CashSaleValue6 DECIMAL(19,4),
  IN CashSaleEntryDate7 DATETIME, IN CashSaleValue7 DECIMAL(19,4), IN CardSaleEntryDate1 DATETIME, IN CardSaleValue1 DECIMAL(19,4),
  IN CardSaleEntryDate2 DATETIME, IN CardSaleValue2 DECIMAL(19,4), IN CardSaleEntryDate3 DATETIME, IN CardSaleValue3 DECIMAL(19,4),
  IN CardSaleEntryDate4 DATETIME, IN CardSaleValue4 DECIMAL(19,4), IN CardSaleEntryDate5 DATETIME, IN CardSaleValue5 DECIMAL(19,4),
  IN CardSaleEntryDate6 DATETIME, IN CardSaleValue6 DECIMAL(19,4), IN CardSaleEntryDate7 DATETIME, IN CardSaleValue7 DECIMAL(19,4),
  IN NetSalesEntryDate1 DATETIME, IN NetSalesValue1 DECIMAL(19,4), IN NetSalesEntryDate2 DATETIME, IN NetSalesValue2 DECIMAL(19,4),
  IN NetSalesEntryDate3 DATETIME, IN NetSalesValue3 DECIMAL(19,4), IN NetSalesEntryDate4 DATETIME, IN NetSalesValue4 DECIMAL(19,4),
  IN NetSalesEntryDate5 DATETIME, IN NetSalesValue5 DECIMAL(19,4), IN NetSalesEntryDate6 DATETIME, IN NetSalesValue6 DECIMAL(19,4),
  IN NetSalesEntryDate7 DATETIME, IN NetSalesValue7 DECIMAL(19,4), IN CustomerAc DECIMAL(19,4), IN Banked DECIMAL(19,4), IN ActCheques DECIMAL(19,4),
  IN ActAccount DECIMAL(19,4), IN ActCoupon DECIMAL(19,4), IN WEPayouts DECIMAL(19,4), IN TotalSale DECIMAL(19,4), IN DeptName1 VARCHAR(50),
  IN DeptValue1 DECIMAL(19,4), IN DeptAdjustment1 DECIMAL(19,4), IN DeptName2 VARCHAR(50), IN DeptValue2 DECIMAL(19,4),
  IN DeptAdjustment2 DECIMAL(19,4), IN DeptName3 VARCHAR(50), IN DeptValue3 DECIMAL(19,4), IN DeptAdjustment3 DECIMAL(19,4),
  IN DeptName4 VARCHAR(50), IN DeptValue4 DECIMAL(19,4), IN DeptAdjustment4 DECIMAL(19,4), IN DeptName5 VARCHAR(50), IN DeptValue5 DECIMAL(19,4),
  IN DeptAdjustment5 DECIMAL(19,4), IN WeekNotes VARCHAR(1024), IN WeekLocked TINYINT(1), IN EPOSImportedValuesonly TINYINT(1))
BEGIN
  CALL FinanceCheckWeek(BranchID, WeekEndDate, IF(IFNULL(EPOSImportedValuesonly, 0) = 1, 1, WeekLocked));
  CALL FinanceNewMemos();
  INSERT INTO tmpFinanceMemo VALUES
    ('Payout', PayoutEntryDate1, PayoutValue1, NULL, NULL), ('Payout', PayoutEntryDate2, PayoutValue2, NULL, NULL),
    ('Payout', PayoutEntryDate3, PayoutValue3, NULL, NULL), ('Payout', PayoutEntryDate4, PayoutValue4, NULL, NULL),
    ('Payout', PayoutEntryDate5, PayoutValue5, NULL, NULL), ('Payout', PayoutEntryDate6, PayoutValue6, NULL, NULL),
    ('Payout', PayoutEntryDate7, PayoutValue7, NULL, NULL), ('CashInHand', CashInHandEntryDate1, CashInHandValue1, NULL, NULL),
    ('CashInHand', CashInHandEntryDate2, CashInHandValue2, NULL, NULL), ('CashInHand', CashInHandEntryDate3, CashInHandValue3, NULL, NULL),
    ('CashInHand', CashInHandEntryDate4, CashInHandValue4, NULL, NULL), ('CashInHand', CashInHandEntryDate5, CashInHandValue5, NULL, NULL),
    ('CashInHand', CashInHandEntryDate6, CashInHandValue6, NULL, NULL), ('CashInHand', CashInHandEntryDate7, CashInHandValue7, NULL, NULL),
    ('Cheque', ChequeEntryDate1, ChequeValue1, NULL, NULL), ('Cheque', ChequeEntryDate2, ChequeValue2, NULL, NULL),
    ('Cheque', ChequeEntryDate3, ChequeValue3, NULL, NULL), ('Cheque', ChequeEntryDate4, ChequeValue4, NULL, NULL),
    ('Cheque', ChequeEntryDate5, ChequeValue5, NULL, NULL), ('Cheque', ChequeEntryDate6, ChequeValue6, NULL, NULL),
    ('Cheque', ChequeEntryDate7, ChequeValue7, NULL, NULL), ('Account', AccountEntryDate1, AccountValue1, NULL, NULL),
    ('Account', AccountEntryDate2, AccountValue2, NULL, NULL), ('Account', AccountEntryDate3, AccountValue3, NULL, NULL),
    ('Account', AccountEntryDate4, AccountValue4, NULL, NULL), ('Account', AccountEntryDate5, AccountValue5, NULL, NULL),
    ('Account', AccountEntryDate6, AccountValue6, NULL, NULL), ('Account', AccountEntryDate7, AccountValue7, NULL, NULL),
    ('AccPymtRcd', AccountPaymentEntryDate1, AccountPaymentValue1, NULL, NULL),
    ('AccPymtRcd', AccountPaymentEntryDate2, AccountPaymentValue2, NULL, NULL),
    ('AccPymtRcd', AccountPaymentEntryDate3, AccountPaymentValue3, NULL, NULL),
    ('AccPymtRcd', AccountPaymentEntryDate4, AccountPaymentValue4, NULL, NULL),
    ('AccPymtRcd', AccountPaymentEntryDate5, AccountPaymentValue5, NULL, NULL),
    ('AccPymtRcd', AccountPaymentEntryDate6, AccountPaymentValue6, NULL, NULL),
    ('AccPymtRcd', AccountPaymentEntryDate7, AccountPaymentValue7, NULL, NULL), ('Coupon', CouponEntryDate1, CouponValue1, NULL, NULL),
    ('Coupon', CouponEntryDate2, CouponValue2, NULL, NULL), ('Coupon', CouponEntryDate3, CouponValue3, NULL, NULL),
    ('Coupon', CouponEntryDate4, CouponValue4, NULL, NULL), ('Coupon', CouponEntryDate5, CouponValue5, NULL, NULL),
    ('Coupon', CouponEntryDate6, CouponValue6, NULL, NULL), ('Coupon', CouponEntryDate7, CouponValue7, NULL, NULL),
    ('CashSale', CashSaleEntryDate1, CashSaleValue1, NULL, NULL), ('CashSale', CashSaleEntryDate2, CashSaleValue2, NULL, NULL),
    ('CashSale', CashSaleEntryDate3, CashSaleValue3, NULL, NULL), ('CashSale', CashSaleEntryDate4, CashSaleValue4, NULL, NULL),
    ('CashSale', CashSaleEntryDate5, CashSaleValue5, NULL, NULL), ('CashSale', CashSaleEntryDate6, CashSaleValue6, NULL, NULL),
    ('CashSale', CashSaleEntryDate7, CashSaleValue7, NULL, NULL), ('CardSale', CardSaleEntryDate1, CardSaleValue1, NULL, NULL),
    ('CardSale', CardSaleEntryDate2, CardSaleValue2, NULL, NULL), ('CardSale', CardSaleEntryDate3, CardSaleValue3, NULL, NULL),
    ('CardSale', CardSaleEntryDate4, CardSaleValue4, NULL, NULL), ('CardSale', CardSaleEntryDate5, CardSaleValue5, NULL, NULL),
    ('CardSale', CardSaleEntryDate6, CardSaleValue6, NULL, NULL), ('CardSale', CardSaleEntryDate7, CardSaleValue7, NULL, NULL),
    ('NetSales', NetSalesEntryDate1, NetSalesValue1, NULL, NULL), ('NetSales', NetSalesEntryDate2, NetSalesValue2, NULL, NULL),
    ('NetSales', NetSalesEntryDate3, NetSalesValue3, NULL, NULL), ('NetSales', NetSalesEntryDate4, NetSalesValue4, NULL, NULL),
    ('NetSales', NetSalesEntryDate5, NetSalesValue5, NULL, NULL), ('NetSales', NetSalesEntryDate6, NetSalesValue6, NULL, NULL),
    ('NetSales', NetSalesEntryDate7, NetSalesValue7, NULL, NULL), ('CustomerAc', WeekEndDate, CustomerAc, NULL, NULL),
    ('Banked', WeekEndDate, Banked, NULL, NULL), ('ActCheques', WeekEndDate, ActCheques, NULL, NULL),
    ('ActAccount', WeekEndDate, ActAccount, NULL, NULL), ('ActCoupon', WeekEndDate, ActCoupon, NULL, NULL),
    ('WEPayouts', WeekEndDate, WEPayouts, NULL, NULL), ('TotalSale', WeekEndDate, TotalSale, NULL, NULL);
  CALL FinanceSaveMemos(BranchID, UserID, ISOCurrencyCode, BaseISOCurrencyCode);
  INSERT INTO tblDeptSale (BranchID, SaleDate, DeptName, ValueNet, ValueGross, Adjustment, ISOCurrencyCode, LastUpdatedTime)
  SELECT BranchID, WeekEndDate, x.n, IFNULL(x.v, 0), IFNULL(x.v, 0), IFNULL(x.a, 0), ISOCurrencyCode, NOW() FROM (
    SELECT DeptName1 AS n, DeptValue1 AS v, DeptAdjustment1 AS a UNION ALL SELECT DeptName2, DeptValue2, DeptAdjustment2 UNION ALL
    SELECT DeptName3, DeptValue3, DeptAdjustment3 UNION ALL SELECT DeptName4, DeptValue4, DeptAdjustment4 UNION ALL SELECT DeptName5, DeptValue5, DeptAdjustment5) x
  WHERE x.n IS NOT NULL
  ON DUPLICATE KEY UPDATE ValueNet = VALUES(ValueNet), ValueGross = VALUES(ValueGross), Adjustment = VALUES(Adjustment), LastUpdatedTime = NOW();
  IF IFNULL(EPOSImportedValuesonly, 0) = 0 THEN
    INSERT INTO tblWeeklySalesSummary (BranchID, WeekEndDate, WeekNotes, WeekLocked, LastUpdatedTime, LastUpdatedUser)
    VALUES (BranchID, WeekEndDate, WeekNotes, IFNULL(WeekLocked, 0), NOW(), UserID)
    ON DUPLICATE KEY UPDATE WeekNotes = VALUES(WeekNotes), WeekLocked = VALUES(WeekLocked), LastUpdatedTime = NOW(), LastUpdatedUser = UserID;
  END IF;
END //

-- Daily till figures (memo entries of the daily sales summary) and collections, then paid prescriptions (Rx income by payment day), cash invoices and cash PAYE.
CREATE OR REPLACE PROCEDURE uspGetWeeklySalesSummary2Data(IN BranchID INT, IN StartDate DATETIME, IN EndDate DATETIME, IN UserID VARCHAR(10),
  IN TypeOfIncome CHAR(1), IN ConfirmedEntry CHAR(1), IN ViewAdjustments TINYINT(1))
BEGIN
  DECLARE s DATE DEFAULT CAST(StartDate AS DATE); DECLARE e DATE DEFAULT CAST(EndDate AS DATE);
  CALL FinanceMemoDays(BranchID, 'StartFloat', s, e); CALL FinanceMemoDays(BranchID, 'CashPayout', s, e); CALL FinanceMemoDays(BranchID, 'CashSale', s, e);
  CALL FinanceMemoDays(BranchID, 'CouponSale', s, e); CALL FinanceMemoDays(BranchID, 'CardSale', s, e); CALL FinanceMemoDays(BranchID, 'CashInHand', s, e);
  CALL FinanceMemoDays(BranchID, 'EndFloat', s, e); CALL FinanceMemoDays(BranchID, 'Collected', s, e);
  SELECT CAST(SUM(i.ValueNet) AS DECIMAL(19,4)), CAST(SUM(i.ValueGross) AS DECIMAL(19,4)), CAST(CAST(i.PaymentDate AS DATE) AS DATETIME)
  FROM tblIncome i WHERE i.BranchID = BranchID AND i.TypeOfIncome = 'R' AND i.PaymentStatus = 'P' AND CAST(i.PaymentDate AS DATE) BETWEEN s AND e
    AND (ConfirmedEntry IS NULL OR i.ConfirmedEntry = ConfirmedEntry) AND (IFNULL(ViewAdjustments, 0) = 1 OR TRIM(IFNULL(i.AdjustmentType, '')) = '')
  GROUP BY CAST(i.PaymentDate AS DATE) ORDER BY 3;
  CALL FinanceCashTotals(BranchID, s, e);
END //


CREATE OR REPLACE PROCEDURE uspUpdateWeeklySalesSummary2Data(IN BranchID INT, IN WeekEndDate DATETIME, IN UserID VARCHAR(10), IN ISOCurrencyCode CHAR(3), IN BaseISOCurrencyCode CHAR(3),
  IN CollectedEntryDate1 DATETIME, IN CollectedValue1 DECIMAL(19,4), IN CollectedNotes1 VARCHAR(255), IN CollectedEntryDate2 DATETIME,
  IN CollectedValue2 DECIMAL(19,4), IN CollectedNotes2 VARCHAR(255), IN CollectedEntryDate3 DATETIME, IN CollectedValue3 DECIMAL(19,4),
  IN CollectedNotes3 VARCHAR(255), IN CollectedEntryDate4 DATETIME, IN CollectedValue4 DECIMAL(19,4), IN CollectedNotes4 VARCHAR(255),
  IN CollectedEntryDate5 DATETIME, IN CollectedValue5 DECIMAL(19,4), IN CollectedNotes5 VARCHAR(255), IN CollectedEntryDate6 DATETIME,
  IN CollectedValue6 DECIMAL(19,4), IN CollectedNotes6 VARCHAR(255), IN CollectedEntryDate7 DATETIME, IN CollectedValue7 DECIMAL(19,4),
  IN CollectedNotes7 VARCHAR(255))
BEGIN
  CALL FinanceNewMemos();
  INSERT INTO tmpFinanceMemo VALUES
    ('Collected', CollectedEntryDate1, CollectedValue1, NULL, CollectedNotes1),
    ('Collected', CollectedEntryDate2, CollectedValue2, NULL, CollectedNotes2),
    ('Collected', CollectedEntryDate3, CollectedValue3, NULL, CollectedNotes3),
    ('Collected', CollectedEntryDate4, CollectedValue4, NULL, CollectedNotes4),
    ('Collected', CollectedEntryDate5, CollectedValue5, NULL, CollectedNotes5),
    ('Collected', CollectedEntryDate6, CollectedValue6, NULL, CollectedNotes6),
    ('Collected', CollectedEntryDate7, CollectedValue7, NULL, CollectedNotes7);
  CALL FinanceSaveMemos(BranchID, UserID, ISOCurrencyCode, BaseISOCurrencyCode);
END //

-- Dispensing counts per day: the number of forms as the net amount (none for no-charge items) and the items as the gross amount.
CREATE OR REPLACE PROCEDURE uspGetWeeklyDispensingSummaryData(IN BranchID INT, IN StartDate DATETIME, IN EndDate DATETIME, IN UserID VARCHAR(10))
BEGIN
  CALL FinanceMemoDays(BranchID, 'ExPaper', StartDate, EndDate); CALL FinanceMemoDays(BranchID, 'ExEPS2', StartDate, EndDate);
  CALL FinanceMemoDays(BranchID, 'PdPaper', StartDate, EndDate); CALL FinanceMemoDays(BranchID, 'PdEPS2', StartDate, EndDate);
  CALL FinanceMemoDays(BranchID, 'NoCharge', StartDate, EndDate);
END //

CREATE OR REPLACE PROCEDURE uspUpdateWeeklyDispensingSummaryData(IN BranchID INT, IN WeekEndDate DATETIME, IN UserID VARCHAR(10), IN ISOCurrencyCode CHAR(3), IN BaseISOCurrencyCode CHAR(3),
  IN ExemptPaperEntryDate1 DATETIME, IN ExemptPaperNumber1 INT, IN ExemptPaperItems1 INT, IN ExemptPaperEntryDate2 DATETIME,
  IN ExemptPaperNumber2 INT, IN ExemptPaperItems2 INT, IN ExemptPaperEntryDate3 DATETIME, IN ExemptPaperNumber3 INT, IN ExemptPaperItems3 INT,
  IN ExemptPaperEntryDate4 DATETIME, IN ExemptPaperNumber4 INT, IN ExemptPaperItems4 INT, IN ExemptPaperEntryDate5 DATETIME,
  IN ExemptPaperNumber5 INT, IN ExemptPaperItems5 INT, IN ExemptPaperEntryDate6 DATETIME, IN ExemptPaperNumber6 INT, IN ExemptPaperItems6 INT,
  IN ExemptPaperEntryDate7 DATETIME, IN ExemptPaperNumber7 INT, IN ExemptPaperItems7 INT, IN ExemptEPS2EntryDate1 DATETIME, IN ExemptEPS2Number1 INT,
  IN ExemptEPS2Items1 INT, IN ExemptEPS2EntryDate2 DATETIME, IN ExemptEPS2Number2 INT, IN ExemptEPS2Items2 INT, IN ExemptEPS2EntryDate3 DATETIME,
  IN ExemptEPS2Number3 INT, IN ExemptEPS2Items3 INT, IN ExemptEPS2EntryDate4 DATETIME, IN ExemptEPS2Number4 INT, IN ExemptEPS2Items4 INT,
  IN ExemptEPS2EntryDate5 DATETIME, IN ExemptEPS2Number5 INT, IN ExemptEPS2Items5 INT, IN ExemptEPS2EntryDate6 DATETIME, IN ExemptEPS2Number6 INT,
  IN ExemptEPS2Items6 INT, IN ExemptEPS2EntryDate7 DATETIME, IN ExemptEPS2Number7 INT, IN ExemptEPS2Items7 INT, IN PaidPaperEntryDate1 DATETIME,
  IN PaidPaperNumber1 INT, IN PaidPaperItems1 INT, IN PaidPaperEntryDate2 DATETIME, IN PaidPaperNumber2 INT, IN PaidPaperItems2 INT,
  IN PaidPaperEntryDate3 DATETIME, IN PaidPaperNumber3 INT, IN PaidPaperItems3 INT, IN PaidPaperEntryDate4 DATETIME, IN PaidPaperNumber4 INT,
  IN PaidPaperItems4 INT, IN PaidPaperEntryDate5 DATETIME, IN PaidPaperNumber5 INT, IN PaidPaperItems5 INT, IN PaidPaperEntryDate6 DATETIME,
  IN PaidPaperNumber6 INT, IN PaidPaperItems6 INT, IN PaidPaperEntryDate7 DATETIME, IN PaidPaperNumber7 INT, IN PaidPaperItems7 INT,
  IN PaidEPS2EntryDate1 DATETIME, IN PaidEPS2Number1 INT, IN PaidEPS2Items1 INT, IN PaidEPS2EntryDate2 DATETIME, IN PaidEPS2Number2 INT,
  IN PaidEPS2Items2 INT, IN PaidEPS2EntryDate3 DATETIME, IN PaidEPS2Number3 INT, IN PaidEPS2Items3 INT, IN PaidEPS2EntryDate4 DATETIME,
  IN PaidEPS2Number4 INT, IN PaidEPS2Items4 INT, IN PaidEPS2EntryDate5 DATETIME, IN PaidEPS2Number5 INT, IN PaidEPS2Items5 INT,
  IN PaidEPS2EntryDate6 DATETIME, IN PaidEPS2Number6 INT, IN PaidEPS2Items6 INT, IN PaidEPS2EntryDate7 DATETIME, IN PaidEPS2Number7 INT,
  IN PaidEPS2Items7 INT, IN NoChargeEntryDate1 DATETIME, IN NoChargeItems1 INT, IN NoChargeEntryDate2 DATETIME, IN NoChargeItems2 INT,
  IN NoChargeEntryDate3 DATETIME, IN NoChargeItems3 INT, IN NoChargeEntryDate4 DATETIME, IN NoChargeItems4 INT, IN NoChargeEntryDate5 DATETIME,
  IN NoChargeItems5 INT, IN NoChargeEntryDate6 DATETIME, IN NoChargeItems6 INT, IN NoChargeEntryDate7 DATETIME, IN NoChargeItems7 INT)
BEGIN
  CALL FinanceNewMemos();
  INSERT INTO tmpFinanceMemo VALUES
    ('ExPaper', ExemptPaperEntryDate1, ExemptPaperNumber1, ExemptPaperItems1, NULL),
    ('ExPaper', ExemptPaperEntryDate2, ExemptPaperNumber2, ExemptPaperItems2, NULL),
    ('ExPaper', ExemptPaperEntryDate3, ExemptPaperNumber3, ExemptPaperItems3, NULL),
    ('ExPaper', ExemptPaperEntryDate4, ExemptPaperNumber4, ExemptPaperItems4, NULL),
    ('ExPaper', ExemptPaperEntryDate5, ExemptPaperNumber5, ExemptPaperItems5, NULL),
    ('ExPaper', ExemptPaperEntryDate6, ExemptPaperNumber6, ExemptPaperItems6, NULL),
    ('ExPaper', ExemptPaperEntryDate7, ExemptPaperNumber7, ExemptPaperItems7, NULL),
    ('ExEPS2', ExemptEPS2EntryDate1, ExemptEPS2Number1, ExemptEPS2Items1, NULL),
    ('ExEPS2', ExemptEPS2EntryDate2, ExemptEPS2Number2, ExemptEPS2Items2, NULL),
    ('ExEPS2', ExemptEPS2EntryDate3, ExemptEPS2Number3, ExemptEPS2Items3, NULL),
    ('ExEPS2', ExemptEPS2EntryDate4, ExemptEPS2Number4, ExemptEPS2Items4, NULL),
    ('ExEPS2', ExemptEPS2EntryDate5, ExemptEPS2Number5, ExemptEPS2Items5, NULL),
    ('ExEPS2', ExemptEPS2EntryDate6, ExemptEPS2Number6, ExemptEPS2Items6, NULL),
    ('ExEPS2', ExemptEPS2EntryDate7, ExemptEPS2Number7, ExemptEPS2Items7, NULL),
    ('PdPaper', PaidPaperEntryDate1, PaidPaperNumber1, PaidPaperItems1, NULL),
    ('PdPaper', PaidPaperEntryDate2, PaidPaperNumber2, PaidPaperItems2, NULL),
    ('PdPaper', PaidPaperEntryDate3, PaidPaperNumber3, PaidPaperItems3, NULL),
    ('PdPaper', PaidPaperEntryDate4, PaidPaperNumber4, PaidPaperItems4, NULL),
    ('PdPaper', PaidPaperEntryDate5, PaidPaperNumber5, PaidPaperItems5, NULL),
    ('PdPaper', PaidPaperEntryDate6, PaidPaperNumber6, PaidPaperItems6, NULL),
    ('PdPaper', PaidPaperEntryDate7, PaidPaperNumber7, PaidPaperItems7, NULL), ('PdEPS2', PaidEPS2EntryDate1, PaidEPS2Number1, PaidEPS2Items1, NULL),
    ('PdEPS2', PaidEPS2EntryDate2, PaidEPS2Number2, PaidEPS2Items2, NULL), ('PdEPS2', PaidEPS2EntryDate3, PaidEPS2Number3, PaidEPS2Items3, NULL),
    ('PdEPS2', PaidEPS2EntryDate4, PaidEPS2Number4, PaidEPS2Items4, NULL), ('PdEPS2', PaidEPS2EntryDate5, PaidEPS2Number5, PaidEPS2Items5, NULL),
    ('PdEPS2', PaidEPS2EntryDate6, PaidEPS2Number6, PaidEPS2Items6, NULL), ('PdEPS2', PaidEPS2EntryDate7, PaidEPS2Number7, PaidEPS2Items7, NULL),
    ('NoCharge', NoChargeEntryDate1, 0, NoChargeItems1, NULL), ('NoCharge', NoChargeEntryDate2, 0, NoChargeItems2, NULL),
    ('NoCharge', NoChargeEntryDate3, 0, NoChargeItems3, NULL), ('NoCharge', NoChargeEntryDate4, 0, NoChargeItems4, NULL),
    ('NoCharge', NoChargeEntryDate5, 0, NoChargeItems5, NULL), ('NoCharge', NoChargeEntryDate6, 0, NoChargeItems6, NULL),
    ('NoCharge', NoChargeEntryDate7, 0, NoChargeItems7, NULL);
  CALL FinanceSaveMemos(BranchID, UserID, ISOCurrencyCode, BaseISOCurrencyCode);
END //

CREATE OR REPLACE PROCEDURE uspInsertDeptSale(IN BranchID INT, IN SaleDate DATETIME, IN DeptName VARCHAR(50), IN ValueNet DECIMAL(19,4), IN ValueVAT DECIMAL(19,4),
  IN ValueGross DECIMAL(19,4), IN Adjustment DECIMAL(19,4), IN ISOCurrencyCode CHAR(3))
BEGIN
  INSERT INTO tblDeptSale (BranchID, SaleDate, DeptName, ValueNet, ValueVAT, ValueGross, Adjustment, ISOCurrencyCode, LastUpdatedTime)
  VALUES (BranchID, SaleDate, IFNULL(DeptName, ''), IFNULL(ValueNet, 0), IFNULL(ValueVAT, 0), IFNULL(ValueGross, 0), IFNULL(Adjustment, 0), ISOCurrencyCode, NOW())
  ON DUPLICATE KEY UPDATE ValueNet = VALUES(ValueNet), ValueVAT = VALUES(ValueVAT), ValueGross = VALUES(ValueGross), Adjustment = VALUES(Adjustment),
    ISOCurrencyCode = VALUES(ISOCurrencyCode), LastUpdatedTime = NOW();
END //

CREATE OR REPLACE PROCEDURE uspInsertEPOSDept(IN DeptID INT, IN DeptName VARCHAR(50))
BEGIN
  INSERT INTO tblEPOSDept (DeptID, DeptName, LastUpdatedTime) VALUES (DeptID, DeptName, NOW())
  ON DUPLICATE KEY UPDATE DeptName = VALUES(DeptName), LastUpdatedTime = NOW();
END //

-- A day's sale entries of the sales client: ID, department, the form box the entry belongs to (kept in Notes), net, VAT, gross, reference.
CREATE OR REPLACE PROCEDURE uspReadSalesEntries(IN BranchID INT, IN ClientID VARCHAR(10), IN `Date` DATETIME)
BEGIN
  SELECT i.ID, i.Department, i.Notes, i.ValueNet, i.ValueVAT, i.ValueGross, i.Ref FROM tblIncome i
  WHERE i.BranchID = BranchID AND i.ClientID = ClientID AND CAST(i.InvoiceDate AS DATE) = CAST(`Date` AS DATE) ORDER BY i.ID;
END //
DELIMITER ;
