DELIMITER //
-- Cost centres: parameter code 16 maps an income type / purchase type (ID) to a report section (CharValue) under a code (SubID); code 45 rows are
-- manual lines (ID name, SubID code = memo TypeOfEntry, CharValue section). Unmapped income counts as Turnover, unmapped expenses as AdministrativeExpenses.
-- tmpFinEntry: the confirmed income (Kind I) and expenses (E) up to pEnd in base currency, dated by payment on cash accounting, without adjustments unless asked.
CREATE OR REPLACE PROCEDURE FinanceBuildEntries(IN pBranch INT, IN pEnd DATE, IN pAdj TINYINT(1), IN pFlat TINYINT(1), IN pCash TINYINT(1))
BEGIN
  DROP TEMPORARY TABLE IF EXISTS tmpFinEntry;
  CREATE TEMPORARY TABLE tmpFinEntry AS SELECT x.*, IFNULL(p.CharValue, IF(x.Kind = 'I', 'Turnover', 'AdministrativeExpenses')) AS Section, p.SubID AS Code FROM (
    SELECT 'I' AS Kind, i.IncomeType AS CostCentre, CAST(IF(pCash, i.PaymentDate, i.InvoiceDate) AS DATE) AS EntryDate, i.PaymentStatus = 'P' AS Paid,
      i.PaymentMethod = 'C' AS Cash, COALESCE(i.BaseCurrencyValueNet, i.ValueNet) AS Net, COALESCE(i.BaseCurrencyValueVAT, i.ValueVAT) AS VAT,
      COALESCE(i.BaseCurrencyValueGross, i.ValueGross) AS Gross, i.ID
    FROM tblIncome i WHERE (IFNULL(pBranch, 0) <= 0 OR i.BranchID = pBranch) AND i.ConfirmedEntry = 'Y' AND (pAdj OR TRIM(IFNULL(i.AdjustmentType, '')) = '')
    UNION ALL
    SELECT 'E', e.PurchaseType, CAST(IF(pCash, e.PaymentDate, e.InvoiceDate) AS DATE), e.PaymentStatus = 'P', e.PaymentMethod = 'C',
      COALESCE(e.BaseCurrencyValueNet, e.ValueNet), COALESCE(e.BaseCurrencyValueVAT, e.ValueVAT), COALESCE(e.BaseCurrencyValueGross, e.ValueGross), e.ID
    FROM tblExpense e WHERE (IFNULL(pBranch, 0) <= 0 OR e.BranchID = pBranch) AND e.ConfirmedEntry = 'Y' AND (pAdj OR TRIM(IFNULL(e.AdjustmentType, '')) = '')
  ) x LEFT JOIN tblParameters p ON p.Code = 16 AND p.ID = x.CostCentre WHERE x.EntryDate <= pEnd;
  IF pFlat THEN UPDATE tmpFinEntry t SET t.Net = t.Gross, t.VAT = 0 WHERE t.Kind = 'E'; END IF;
END //

-- Manual lines of a section with their memo entries' totals in the period (zero when none is entered).
CREATE OR REPLACE PROCEDURE FinanceManual(IN pBranch INT, IN pSection VARCHAR(30), IN pStart DATE, IN pEnd DATE)
BEGIN
  SELECT p.SubID, p.ID, CAST(IFNULL(SUM(m.NetAmount), 0) AS DECIMAL(19,4)), CAST(IFNULL(SUM(m.VATAmount), 0) AS DECIMAL(19,4)),
    CAST(IFNULL(SUM(m.GrossAmount), 0) AS DECIMAL(19,4))
  FROM tblParameters p LEFT JOIN tblMemoEntry m ON m.TypeOfEntry = p.SubID AND (IFNULL(pBranch, 0) <= 0 OR m.BranchID = pBranch) AND m.EntryDate BETWEEN pStart AND pEnd
  WHERE p.Code = 45 AND p.CharValue = pSection GROUP BY p.SubID, p.ID ORDER BY p.ID;
END //

-- Totals per cost centre of a section from pStart (NULL: from the beginning); pSign 1 counts income less expenses, -1 expenses less income.
CREATE OR REPLACE PROCEDURE FinanceSection(IN pSection VARCHAR(30), IN pStart DATE, IN pSign INT, IN pSuffix VARCHAR(20), IN pKind CHAR(1))
BEGIN
  SELECT t.Code, CONCAT(IFNULL(t.CostCentre, ''), IFNULL(pSuffix, '')) AS CostCentre, CAST(SUM(IF(t.Kind = 'I', 1, -1) * pSign * t.Net) AS DECIMAL(19,4)),
    CAST(SUM(IF(t.Kind = 'I', 1, -1) * pSign * t.VAT) AS DECIMAL(19,4)), CAST(SUM(IF(t.Kind = 'I', 1, -1) * pSign * t.Gross) AS DECIMAL(19,4))
  FROM tmpFinEntry t WHERE t.Section = pSection AND (pStart IS NULL OR t.EntryDate >= pStart) AND (pKind IS NULL OR t.Kind = pKind)
  GROUP BY t.Code, t.CostCentre ORDER BY t.CostCentre;
END //

CREATE OR REPLACE FUNCTION FinanceMemoTotal(pBranch INT, pType VARCHAR(10), pStart DATE, pEnd DATE) RETURNS DECIMAL(19,4)
  RETURN (SELECT IFNULL(SUM(m.NetAmount), 0) FROM tblMemoEntry m
    WHERE m.TypeOfEntry = pType AND (IFNULL(pBranch, 0) <= 0 OR m.BranchID = pBranch) AND m.EntryDate BETWEEN IFNULL(pStart, '1753-01-01') AND pEnd) //

-- Latest memo entry of a type dated from pFrom (NULL: any) to pDate, per branch (closing stock).
CREATE OR REPLACE FUNCTION FinanceMemoLatest(pBranch INT, pType VARCHAR(10), pFrom DATE, pDate DATE) RETURNS DECIMAL(19,4)
  RETURN IFNULL((SELECT SUM(m.NetAmount) FROM tblMemoEntry m WHERE m.TypeOfEntry = pType AND (IFNULL(pBranch, 0) <= 0 OR m.BranchID = pBranch)
    AND m.EntryDate = (SELECT MAX(n.EntryDate) FROM tblMemoEntry n WHERE n.TypeOfEntry = pType AND n.BranchID = m.BranchID
      AND n.EntryDate BETWEEN IFNULL(pFrom, '1753-01-01') AND pDate)), 0) //

-- Twelve result sets, manual then automatic for each section: turnover, cost of sales, administrative expenses, other income, other expenses, profit share.
-- FullYear takes the financial year holding EndDate; opening stock is the closing stock (memo CloseStock) before the period, closing stock the latest in it.
CREATE OR REPLACE PROCEDURE uspGetProfitAndLossFigures(IN BranchID INT, IN StartDate DATETIME, IN EndDate DATETIME, IN FullYear TINYINT(1),
  IN CaterForOpeningClosingStock TINYINT(1), IN OnlyRetainedProfit TINYINT(1), IN FlatRate TINYINT(1), IN VATScheme VARCHAR(50),
  IN VATScheme_CashAccounting TINYINT(1), IN IncludeAdjustments TINYINT(1), OUT Taxation DECIMAL(19,4), OUT Dividends DECIMAL(19,4), OUT RetainedProfit DECIMAL(19,4))
BEGIN
  DECLARE e DATE DEFAULT CAST(EndDate AS DATE); DECLARE s DATE DEFAULT CAST(StartDate AS DATE); DECLARE sec VARCHAR(30); DECLARE i INT DEFAULT 0;
  IF FullYear THEN SELECT IFNULL(MAX(f.YearStart), s) INTO s FROM tblFinancialDates f WHERE e BETWEEN f.YearStart AND f.YearEnd; END IF;
  CALL FinanceBuildEntries(BranchID, e, IFNULL(IncludeAdjustments, 0), IFNULL(FlatRate, 0), IFNULL(VATScheme_CashAccounting, 0));
  IF CaterForOpeningClosingStock THEN
    INSERT INTO tmpFinEntry (Kind, CostCentre, EntryDate, Net, VAT, Gross, Section, Code)
    SELECT 'E', 'Opening Stock', s, x.o, 0, x.o, 'CostOfSales', 'OPENSTOCK' FROM (SELECT FinanceMemoLatest(BranchID, 'CloseStock', NULL, s - INTERVAL 1 DAY) AS o) x
    UNION ALL SELECT 'I', 'Closing Stock', e, x.c, 0, x.c, 'CostOfSales', 'CLOSESTOCK' FROM (SELECT FinanceMemoLatest(BranchID, 'CloseStock', s, e) AS c) x;
  END IF;
  SET Taxation = FinanceMemoTotal(BranchID, 'PLTaxation', s, e), Dividends = FinanceMemoTotal(BranchID, 'PLDividend', s, e);
  SET RetainedProfit = (SELECT IFNULL(SUM(IF(t.Kind = 'I', t.Net, -t.Net)), 0) FROM tmpFinEntry t WHERE t.EntryDate >= s
      AND t.Section IN ('Turnover', 'CostOfSales', 'AdministrativeExpenses', 'OtherIncome', 'OtherExpenses', 'ProfitShare'))
    + (SELECT IFNULL(SUM(IF(p.CharValue IN ('Turnover', 'OtherIncome'), 1, -1) * m.NetAmount), 0) FROM tblParameters p JOIN tblMemoEntry m ON m.TypeOfEntry = p.SubID
      WHERE p.Code = 45 AND p.CharValue IN ('Turnover', 'CostOfSales', 'AdministrativeExpenses', 'OtherIncome', 'OtherExpenses', 'ProfitShare')
      AND (IFNULL(BranchID, 0) <= 0 OR m.BranchID = BranchID) AND m.EntryDate BETWEEN s AND e) - Taxation - Dividends;
  IF IFNULL(OnlyRetainedProfit, 0) = 0 THEN
    WHILE i < 6 DO
      SET sec = ELT(i + 1, 'Turnover', 'CostOfSales', 'AdministrativeExpenses', 'OtherIncome', 'OtherExpenses', 'ProfitShare');
      CALL FinanceManual(BranchID, sec, s, e);
      CALL FinanceSection(sec, s, IF(sec IN ('Turnover', 'OtherIncome'), 1, -1), NULL, NULL);
      SET i = i + 1;
    END WHILE;
  END IF;
  DROP TEMPORARY TABLE tmpFinEntry;
END //

-- One-row set of a computed balance (no row when it is zero).
CREATE OR REPLACE PROCEDURE FinanceLine(IN pCode VARCHAR(20), IN pName VARCHAR(50), IN pNet DECIMAL(19,4), IN pVAT DECIMAL(19,4))
BEGIN
  SELECT pCode, pName, pNet, pVAT, CAST(pNet + pVAT AS DECIMAL(19,4)) FROM DUAL WHERE pNet <> 0 OR pVAT <> 0;
END //

-- Twenty result sets at EndDate: fixed assets (manual, costs, disposals), current assets (manual, debtors, bank, cash, stock, mapped, VAT repayable),
-- current liabilities (manual, creditors, VAT due, taxation, dividends, mapped), long-term liabilities and capital and reserves (manual, mapped);
-- retained profit takes in all P&L entries up to EndDate less taxation and dividends.
CREATE OR REPLACE PROCEDURE uspGetBalanceSheetFigures(IN BranchID INT, IN StartDate DATETIME, IN EndDate DATETIME, IN FlatRate TINYINT(1), IN VATScheme VARCHAR(50),
  IN VATScheme_CashAccounting TINYINT(1), IN IncludeAdjustments TINYINT(1))
BEGIN
  DECLARE e DATE DEFAULT CAST(EndDate AS DATE); DECLARE s DATE DEFAULT CAST(StartDate AS DATE); DECLARE vat, rp DECIMAL(19,4);
  CALL FinanceBuildEntries(BranchID, e, IFNULL(IncludeAdjustments, 0), IFNULL(FlatRate, 0), 0);
  SET vat = (SELECT IFNULL(SUM(IF(t.Kind = 'I', t.VAT, -t.VAT)), 0) FROM tmpFinEntry t WHERE NOT EXISTS (SELECT 1 FROM tblVATReturnEntry r
    JOIN tblVATReturn v ON v.ID = r.VATReturnID WHERE r.RecordType = IF(t.Kind = 'I', 'Income', 'Expense') AND r.RecordID = t.ID AND v.PaidDate <= e));
  CALL FinanceManual(BranchID, 'FixedAssets', s, e);
  CALL FinanceSection('FixedAssets', NULL, -1, NULL, 'E');
  CALL FinanceSection('FixedAssets', NULL, -1, ' Disposals', 'I');
  CALL FinanceManual(BranchID, 'CurrentAssets', s, e);
  SELECT 'DEBTORS', 'Trade Debtors', CAST(SUM(t.Net) AS DECIMAL(19,4)), CAST(SUM(t.VAT) AS DECIMAL(19,4)), CAST(SUM(t.Gross) AS DECIMAL(19,4))
    FROM tmpFinEntry t WHERE t.Kind = 'I' AND NOT t.Paid HAVING COUNT(*) > 0;
  SELECT 'BANK', 'Bank', CAST(SUM(IF(t.Kind = 'I', t.Gross, -t.Gross)) AS DECIMAL(19,4)), CAST(0 AS DECIMAL(19,4)), CAST(SUM(IF(t.Kind = 'I', t.Gross, -t.Gross)) AS DECIMAL(19,4))
    FROM tmpFinEntry t WHERE t.Paid AND NOT IFNULL(t.Cash, 0) HAVING COUNT(*) > 0;
  SELECT 'CASH', 'Cash', CAST(SUM(IF(t.Kind = 'I', t.Gross, -t.Gross)) AS DECIMAL(19,4)), CAST(0 AS DECIMAL(19,4)), CAST(SUM(IF(t.Kind = 'I', t.Gross, -t.Gross)) AS DECIMAL(19,4))
    FROM tmpFinEntry t WHERE t.Paid AND t.Cash HAVING COUNT(*) > 0;
  CALL FinanceLine('STOCK', 'Stock', FinanceMemoLatest(BranchID, 'CloseStock', NULL, e), 0);
  CALL FinanceSection('CurrentAssets', NULL, -1, NULL, NULL);
  CALL FinanceLine('VAT', 'VAT Repayable', 0, IF(vat < 0, -vat, 0));
  CALL FinanceManual(BranchID, 'CurrentLiabilities', s, e);
  SELECT 'CREDITORS', 'Trade Creditors', CAST(SUM(t.Net) AS DECIMAL(19,4)), CAST(SUM(t.VAT) AS DECIMAL(19,4)), CAST(SUM(t.Gross) AS DECIMAL(19,4))
    FROM tmpFinEntry t WHERE t.Kind = 'E' AND NOT t.Paid HAVING COUNT(*) > 0;
  CALL FinanceLine('VAT', 'VAT Due', 0, IF(vat > 0, vat, 0));
  CALL FinanceLine('TAX', 'Taxation', FinanceMemoTotal(BranchID, 'PLTaxation', s, e), 0);
  CALL FinanceLine('DIVIDEND', 'Dividends', FinanceMemoTotal(BranchID, 'PLDividend', s, e), 0);
  CALL FinanceSection('CurrentLiabilities', NULL, 1, NULL, NULL);
  CALL FinanceManual(BranchID, 'LongTermLiabilities', s, e);
  CALL FinanceSection('LongTermLiabilities', NULL, 1, NULL, NULL);
  CALL FinanceManual(BranchID, 'CapitalAndReserves', s, e);
  SET rp = (SELECT IFNULL(SUM(IF(t.Kind = 'I', t.Net, -t.Net)), 0) FROM tmpFinEntry t
    WHERE t.Section IN ('Turnover', 'CostOfSales', 'AdministrativeExpenses', 'OtherIncome', 'OtherExpenses', 'ProfitShare'))
    - FinanceMemoTotal(BranchID, 'PLTaxation', NULL, e) - FinanceMemoTotal(BranchID, 'PLDividend', NULL, e);
  INSERT INTO tmpFinEntry (Kind, CostCentre, EntryDate, Net, VAT, Gross, Section, Code) VALUES ('I', 'Retained Profit', e, rp, 0, rp, 'CapitalAndReserves', 'RETAINED');
  CALL FinanceSection('CapitalAndReserves', NULL, 1, NULL, NULL);
  DROP TEMPORARY TABLE tmpFinEntry;
END //
DELIMITER ;
