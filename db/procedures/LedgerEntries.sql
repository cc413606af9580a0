DELIMITER //
-- Financial summary lists (GetFinancialSummaryEntries reads the columns by position). Kind: I income, R money received (receipts and job
-- payments by payment date), E expenses, S search of both, U unpaid expenses, N expenses without an invoice date, F flagged entries.
-- Dates are invoice dates, payment dates with UsePaymentDate; without ViewAdjustments adjustment entries are left out.
-- SearchName comes with its quotes doubled (the caller's escaping for text SQL).
CREATE OR REPLACE PROCEDURE LedgerEntries(IN Kind CHAR(1), IN BranchID INT, IN StartDate DATETIME, IN EndDate DATETIME, IN SearchName VARCHAR(50),
  IN SearchValue DECIMAL(19,4), IN SearchValueFrom DECIMAL(19,4), IN SearchValueTo DECIMAL(19,4), IN SearchRef VARCHAR(50), IN SearchComments VARCHAR(50),
  IN ConfirmedEntry VARCHAR(1), IN ViewAdjustments TINYINT(1), IN UsePaymentDate TINYINT(1))
BEGIN
  SET SearchName = REPLACE(SearchName, '''''', '''');
  SELECT x.ID, x.InvoiceDate, x.JobID, x.OrgID, x.PersonID, x.OrgName, x.Ref, x.ValueNet, x.ValueVAT, x.ValueGross, x.InvoiceNumber, x.PaymentDate,
    x.PaymentStatus, x.Notes, x.VATRate, x.NonVAT, x.ECSupply, x.SaleType, x.TypeCode, x.AdjustmentType, x.Department, x.PaymentMethod, x.ID AS AuditEntrySourceID,
    x.ParentID, x.PaymentRef, x.Flag, x.ISOCurrencyCode, x.BaseISOCurrencyCode, x.BaseCurrencyValueNet, x.BaseCurrencyValueVAT, x.BaseCurrencyValueGross,
    x.BankedDate, x.ConfirmedEntry, x.DateAdded, x.BranchID, x.TypeOfEntry, x.RecordSource, x.PropertyID, LedgerPropertyName(x.PropertyID) AS PropertyName,
    (SELECT p.ParentID FROM tblProperty p WHERE p.ID = x.PropertyID) AS ParentPropertyID, x.Reconciled,
    (SELECT o.ISOCountryCode FROM tblOrganisation o WHERE o.ID = x.OrgID) AS ISOCountryCode, x.UserID, NULL AS StaffID, NULL AS StaffName,
    x.Ref1, x.VATNumber AS Ref2, x.BankAccountID, x.Filename
  FROM (
    SELECT 'Income' AS TypeOfEntry, 'tblIncome' AS RecordSource, i.ID, i.InvoiceDate, i.JobID, i.ClientID AS OrgID, NULL AS PersonID, i.ClientName AS OrgName,
      i.Ref, i.ValueNet, i.ValueVAT, i.ValueGross, i.InvoiceNumber, i.PaymentDate, i.PaymentStatus, i.Notes, i.VATRate, i.NonVAT, i.ECSupply,
      i.IncomeType AS SaleType, i.TypeOfIncome AS TypeCode, i.AdjustmentType, i.Department, i.PaymentMethod, NULL AS ParentID, i.PaymentRef, i.Flag,
      i.ISOCurrencyCode, i.BaseISOCurrencyCode, i.BaseCurrencyValueNet, i.BaseCurrencyValueVAT, i.BaseCurrencyValueGross, i.BankedDate, i.ConfirmedEntry,
      i.DateAdded, i.BranchID, i.PropertyID, i.Reconciled, i.UserID, i.ClientRef AS Ref1, i.VATNumber, i.BankAccountID, i.Filename
    FROM tblIncome i WHERE Kind IN ('I', 'R', 'S', 'F')
    UNION ALL
    SELECT 'Expense', 'tblExpense', e.ID, e.InvoiceDate, NULL, e.SupplierID, e.SupplierPersonID, e.SupplierName, e.Ref, e.ValueNet, e.ValueVAT, e.ValueGross,
      e.InvoiceNumber, e.PaymentDate, e.PaymentStatus, e.Notes, e.VATRate, e.NonVAT, e.ECSupply, e.PurchaseType, e.TypeOfExpense, e.AdjustmentType,
      e.Department, e.PaymentMethod, e.ParentID, e.PaymentRef, e.Flag, e.ISOCurrencyCode, e.BaseISOCurrencyCode, e.BaseCurrencyValueNet,
      e.BaseCurrencyValueVAT, e.BaseCurrencyValueGross, e.BankedDate, e.ConfirmedEntry, e.DateAdded, e.BranchID, e.PropertyID, e.Reconciled, e.UserID,
      e.SupplierRef, e.VATNumber, e.BankAccountID, e.Filename
    FROM tblExpense e WHERE Kind IN ('E', 'S', 'U', 'N', 'F')
    UNION ALL
    SELECT 'Income', 'tblJobPayment', p.ID, j.InvoiceDate, j.ID, j.ClientID, j.ClientPersonID, LedgerPartyName(IFNULL(j.ClientID, j.ClientPersonID)),
      j.ClientJobRef, p.ValueNet, p.ValueVAT, p.ValueGross, j.InvoiceNumber, p.PaymentDate, p.PaymentStatus, j.Notes, j.VATRate, j.NonVAT, j.ECSupply,
      j.SaleType, j.TypeOfJob, j.AdjustmentType, j.Department, p.PaymentMethod, NULL, p.PaymentRef, j.Flag, p.ISOCurrencyCode, p.BaseISOCurrencyCode,
      p.BaseValueNet, p.BaseValueVAT, p.BaseValueGross, p.BankedDate, j.ConfirmedEntry, j.DateAdded, j.BranchID, j.PropertyID, j.Reconciled, j.UserID,
      j.Ref, j.VATNumber, p.BankAccountID, j.InvoiceFileName
    FROM tblJobPayment p JOIN tblJobHeader j ON j.ID = p.JobHeaderID WHERE Kind = 'R' AND j.Deleted = 0
  ) x
  WHERE (IFNULL(BranchID, 0) = 0 OR x.BranchID = BranchID) AND (ConfirmedEntry IS NULL OR IFNULL(x.ConfirmedEntry, 'Y') = ConfirmedEntry)
    AND (IFNULL(ViewAdjustments, 0) = 1 OR TRIM(REPLACE(IFNULL(x.AdjustmentType, ''), CHAR(0), '')) = '')
    AND (CASE Kind WHEN 'R' THEN x.PaymentDate IS NOT NULL AND IFNULL(x.PaymentStatus, 'P') <> 'O'
      WHEN 'U' THEN IFNULL(x.PaymentStatus, 'O') NOT IN ('P', 'W') WHEN 'N' THEN x.InvoiceDate IS NULL
      WHEN 'F' THEN TRIM(REPLACE(IFNULL(x.Flag, ''), CHAR(0), '')) NOT IN ('', 'N') ELSE 1 END)
    AND DATE(CASE WHEN Kind = 'R' THEN x.PaymentDate WHEN Kind = 'N' THEN IFNULL(x.PaymentDate, x.DateAdded)
      WHEN UsePaymentDate = 1 THEN IFNULL(x.PaymentDate, x.InvoiceDate) ELSE x.InvoiceDate END)
      BETWEEN IFNULL(DATE(StartDate), '1000-01-01') AND IFNULL(DATE(EndDate), '9999-12-31')
    AND (SearchName IS NULL OR x.OrgName LIKE CONCAT('%', SearchName, '%'))
    AND (SearchValue IS NULL OR x.ValueGross = SearchValue) AND (SearchValueFrom IS NULL OR x.ValueGross >= SearchValueFrom)
    AND (SearchValueTo IS NULL OR x.ValueGross <= SearchValueTo)
    AND (SearchRef IS NULL OR x.Ref LIKE CONCAT('%', SearchRef, '%') OR x.PaymentRef LIKE CONCAT('%', SearchRef, '%') OR x.Ref1 LIKE CONCAT('%', SearchRef, '%')
      OR CAST(x.InvoiceNumber AS CHAR) = SearchRef)
    AND (SearchComments IS NULL OR x.Notes LIKE CONCAT('%', SearchComments, '%'))
  ORDER BY x.InvoiceDate, x.TypeOfEntry, x.ID;
END //

CREATE OR REPLACE PROCEDURE uspGetIncomeEntries(IN BranchID INT, IN StartDate DATETIME, IN EndDate DATETIME, IN SearchName VARCHAR(50),
  IN SearchValue DECIMAL(19,4), IN SearchValueFrom DECIMAL(19,4), IN SearchValueTo DECIMAL(19,4), IN SearchRef VARCHAR(50), IN SearchComments VARCHAR(50),
  IN UserID VARCHAR(10), IN ConfirmedEntry VARCHAR(1), IN ViewAdjustments TINYINT(1), IN UsePaymentDate TINYINT(1))
  CALL LedgerEntries('I', BranchID, StartDate, EndDate, SearchName, SearchValue, SearchValueFrom, SearchValueTo, SearchRef, SearchComments, ConfirmedEntry,
    ViewAdjustments, UsePaymentDate) //

CREATE OR REPLACE PROCEDURE uspGetPaymentsReceived(IN BranchID INT, IN StartDate DATETIME, IN EndDate DATETIME, IN SearchName VARCHAR(50),
  IN SearchValue DECIMAL(19,4), IN SearchValueFrom DECIMAL(19,4), IN SearchValueTo DECIMAL(19,4), IN SearchRef VARCHAR(50), IN SearchComments VARCHAR(50),
  IN UserID VARCHAR(10), IN ConfirmedEntry VARCHAR(1), IN ViewAdjustments TINYINT(1), IN UsePaymentDate TINYINT(1))
  CALL LedgerEntries('R', BranchID, StartDate, EndDate, SearchName, SearchValue, SearchValueFrom, SearchValueTo, SearchRef, SearchComments, ConfirmedEntry,
    ViewAdjustments, UsePaymentDate) //

CREATE OR REPLACE PROCEDURE uspGetExpenseEntries(IN BranchID INT, IN StartDate DATETIME, IN EndDate DATETIME, IN SearchName VARCHAR(50),
  IN SearchValue DECIMAL(19,4), IN SearchValueFrom DECIMAL(19,4), IN SearchValueTo DECIMAL(19,4), IN SearchRef VARCHAR(50), IN SearchComments VARCHAR(50),
  IN UserID VARCHAR(10), IN ConfirmedEntry VARCHAR(1), IN ViewAdjustments TINYINT(1), IN UsePaymentDate TINYINT(1))
  CALL LedgerEntries('E', BranchID, StartDate, EndDate, SearchName, SearchValue, SearchValueFrom, SearchValueTo, SearchRef, SearchComments, ConfirmedEntry,
    ViewAdjustments, UsePaymentDate) //

CREATE OR REPLACE PROCEDURE uspGetEntriesBySearchCriteria(IN BranchID INT, IN StartDate DATETIME, IN EndDate DATETIME, IN SearchName VARCHAR(50),
  IN SearchValue DECIMAL(19,4), IN SearchValueFrom DECIMAL(19,4), IN SearchValueTo DECIMAL(19,4), IN SearchRef VARCHAR(50), IN SearchComments VARCHAR(50),
  IN UserID VARCHAR(10), IN ConfirmedEntry VARCHAR(1), IN ViewAdjustments TINYINT(1), IN UsePaymentDate TINYINT(1))
  CALL LedgerEntries('S', BranchID, StartDate, EndDate, SearchName, SearchValue, SearchValueFrom, SearchValueTo, SearchRef, SearchComments, ConfirmedEntry,
    ViewAdjustments, UsePaymentDate) //

CREATE OR REPLACE PROCEDURE uspGetExpenseEntriesUnpaid(IN BranchID INT, IN StartDate DATETIME, IN EndDate DATETIME, IN SearchName VARCHAR(50),
  IN SearchValue DECIMAL(19,4), IN SearchValueFrom DECIMAL(19,4), IN SearchValueTo DECIMAL(19,4), IN SearchRef VARCHAR(50), IN SearchComments VARCHAR(50),
  IN UserID VARCHAR(10), IN ConfirmedEntry VARCHAR(1), IN ViewAdjustments TINYINT(1), IN UsePaymentDate TINYINT(1))
  CALL LedgerEntries('U', BranchID, StartDate, EndDate, SearchName, SearchValue, SearchValueFrom, SearchValueTo, SearchRef, SearchComments, ConfirmedEntry,
    ViewAdjustments, UsePaymentDate) //

CREATE OR REPLACE PROCEDURE uspGetExpenseEntriesNoInvoiceDate(IN BranchID INT, IN StartDate DATETIME, IN EndDate DATETIME, IN SearchName VARCHAR(50),
  IN SearchValue DECIMAL(19,4), IN SearchValueFrom DECIMAL(19,4), IN SearchValueTo DECIMAL(19,4), IN SearchRef VARCHAR(50), IN SearchComments VARCHAR(50),
  IN UserID VARCHAR(10), IN ConfirmedEntry VARCHAR(1), IN ViewAdjustments TINYINT(1), IN UsePaymentDate TINYINT(1))
  CALL LedgerEntries('N', BranchID, StartDate, EndDate, SearchName, SearchValue, SearchValueFrom, SearchValueTo, SearchRef, SearchComments, ConfirmedEntry,
    ViewAdjustments, UsePaymentDate) //

CREATE OR REPLACE PROCEDURE uspGetFlaggedEntries(IN BranchID INT, IN StartDate DATETIME, IN EndDate DATETIME, IN SearchName VARCHAR(50),
  IN SearchValue DECIMAL(19,4), IN SearchValueFrom DECIMAL(19,4), IN SearchValueTo DECIMAL(19,4), IN SearchRef VARCHAR(50), IN SearchComments VARCHAR(50),
  IN UserID VARCHAR(10), IN ConfirmedEntry VARCHAR(1), IN ViewAdjustments TINYINT(1), IN UsePaymentDate TINYINT(1))
  CALL LedgerEntries('F', BranchID, StartDate, EndDate, SearchName, SearchValue, SearchValueFrom, SearchValueTo, SearchRef, SearchComments, ConfirmedEntry,
    ViewAdjustments, UsePaymentDate) //
DELIMITER ;
