DELIMITER //
-- Invoices and jobs (not quotations or contracts) of a client with their line totals and payments; adjustment entries (an AdjustmentType set) only with ViewAdjustments,
-- deleted ones only with IncludeDeleted, and for the portal only invoiced ones. Columns in the order GetJobsByClient reads them.
CREATE OR REPLACE PROCEDURE uspGetInvoiceSummaryByClient(IN ClientID VARCHAR(10), IN ViewAdjustments TINYINT(1), IN IncludeDeleted TINYINT(1), IN CalledFromPortal TINYINT(1))
BEGIN
  SELECT h.ID, IFNULL(o.Name, TRIM(CONCAT(IFNULL(t.Forename, ''), ' ', IFNULL(t.Surname, '')))) AS ClientName, h.Ref AS JobRef,
    CAST(IFNULL(v.Net, 0) AS DECIMAL(19,4)) AS NetValue, CAST(IFNULL(v.VAT, 0) AS DECIMAL(19,4)) AS VATValue, CAST(IFNULL(v.Gross, 0) AS DECIMAL(19,4)) AS GrossValue,
    h.InvoiceNumber, h.DateAdded AS JobDate, h.InvoiceDate, h.PaymentStatus AS JobStatus, h.JobOwner, h.ISOCurrencyCode, IFNULL(o.TemplateType, t.TemplateType) AS TemplateType,
    h.AdjustmentType, h.Flag, h.Deleted, CAST(IFNULL(p.Paid, 0) AS DECIMAL(19,4)) AS PaymentValue, CAST(IFNULL(v.Gross, 0) - IFNULL(p.Paid, 0) AS DECIMAL(19,4)) AS OSAmount,
    h.TypeOfJob, h.SaleType, h.BranchID, h.Status, h.QuotationValidDays,
    DATE(IFNULL(h.DateReceived, h.DateAdded)) + INTERVAL IFNULL(h.QuotationValidDays, 0) DAY AS QuotationValidUntil
  FROM tblJobHeader h
    LEFT JOIN tblOrganisation o ON o.ID = h.ClientID LEFT JOIN tblThirdParty t ON t.ID = h.ClientPersonID
    LEFT JOIN (SELECT s.JobHeaderID, SUM(d.ValueNet) AS Net, SUM(d.ValueVAT) AS VAT, SUM(d.ValueGross) AS Gross FROM tblJobSection s JOIN tblJobDetail d ON d.JobSectionID = s.ID
      GROUP BY s.JobHeaderID) v ON v.JobHeaderID = h.ID
    LEFT JOIN (SELECT jp.JobHeaderID, SUM(jp.ValueGross) AS Paid FROM tblJobPayment jp GROUP BY jp.JobHeaderID) p ON p.JobHeaderID = h.ID
  WHERE (h.ClientID = ClientID OR h.ClientPersonID = ClientID) AND h.TypeOfJob NOT IN ('Q', 'X')
    AND (ViewAdjustments = 1 OR IFNULL(TRIM(REPLACE(h.AdjustmentType, CHAR(0), '')), '') = '') AND (IncludeDeleted = 1 OR h.Deleted = 0)
    AND (IFNULL(CalledFromPortal, 0) = 0 OR IFNULL(h.InvoiceNumber, 0) > 0)
  ORDER BY h.DateAdded DESC, h.ID DESC;
END //

-- Quotations of a client (not deleted); valid until the quote date plus its valid days.
CREATE OR REPLACE PROCEDURE uspGetQuotationSummaryByClient(IN ClientID VARCHAR(10), IN CalledFromPortal TINYINT(1))
BEGIN
  SELECT h.ID, IFNULL(o.Name, TRIM(CONCAT(IFNULL(t.Forename, ''), ' ', IFNULL(t.Surname, '')))) AS ClientName, h.Ref AS JobRef,
    CAST(IFNULL(v.Net, 0) AS DECIMAL(19,4)) AS NetValue, CAST(IFNULL(v.VAT, 0) AS DECIMAL(19,4)) AS VATValue, CAST(IFNULL(v.Gross, 0) AS DECIMAL(19,4)) AS GrossValue,
    h.InvoiceNumber, h.DateAdded AS JobDate, h.InvoiceDate, h.PaymentStatus AS JobStatus, h.JobOwner, h.ISOCurrencyCode, IFNULL(o.TemplateType, t.TemplateType) AS TemplateType,
    h.AdjustmentType, h.Flag, h.Status, h.QuotationValidDays,
    DATE(IFNULL(h.DateReceived, h.DateAdded)) + INTERVAL IFNULL(h.QuotationValidDays, 0) DAY AS QuotationValidUntil
  FROM tblJobHeader h
    LEFT JOIN tblOrganisation o ON o.ID = h.ClientID LEFT JOIN tblThirdParty t ON t.ID = h.ClientPersonID
    LEFT JOIN (SELECT s.JobHeaderID, SUM(d.ValueNet) AS Net, SUM(d.ValueVAT) AS VAT, SUM(d.ValueGross) AS Gross FROM tblJobSection s JOIN tblJobDetail d ON d.JobSectionID = s.ID
      GROUP BY s.JobHeaderID) v ON v.JobHeaderID = h.ID
  WHERE (h.ClientID = TRIM(ClientID) OR h.ClientPersonID = TRIM(ClientID)) AND h.TypeOfJob = 'Q' AND h.Deleted = 0
    AND (IFNULL(CalledFromPortal, 0) = 0 OR h.Status = 'Active')
  ORDER BY h.DateAdded DESC, h.ID DESC;
END //

-- Contracts of a client in a branch (not deleted).
CREATE OR REPLACE PROCEDURE uspGetContractsSummaryByClient(IN BranchID INT, IN ClientID VARCHAR(10))
BEGIN
  SELECT h.ID, IFNULL(o.Name, TRIM(CONCAT(IFNULL(t.Forename, ''), ' ', IFNULL(t.Surname, '')))) AS ClientName, h.Ref AS JobRef,
    CAST(IFNULL(v.Net, 0) AS DECIMAL(19,4)) AS NetValue, CAST(IFNULL(v.VAT, 0) AS DECIMAL(19,4)) AS VATValue, CAST(IFNULL(v.Gross, 0) AS DECIMAL(19,4)) AS GrossValue,
    h.InvoiceNumber, h.DateAdded AS JobDate, h.InvoiceDate, h.Status AS JobStatus
  FROM tblJobHeader h
    LEFT JOIN tblOrganisation o ON o.ID = h.ClientID LEFT JOIN tblThirdParty t ON t.ID = h.ClientPersonID
    LEFT JOIN (SELECT s.JobHeaderID, SUM(d.ValueNet) AS Net, SUM(d.ValueVAT) AS VAT, SUM(d.ValueGross) AS Gross FROM tblJobSection s JOIN tblJobDetail d ON d.JobSectionID = s.ID
      GROUP BY s.JobHeaderID) v ON v.JobHeaderID = h.ID
  WHERE (h.ClientID = ClientID OR h.ClientPersonID = ClientID) AND h.TypeOfJob = 'X' AND h.Deleted = 0 AND (IFNULL(BranchID, 0) = 0 OR h.BranchID = BranchID)
  ORDER BY h.DateAdded DESC, h.ID DESC;
END //

-- Outstanding (not fully redeemed) credit notes of an organisation with their amounts.
CREATE OR REPLACE PROCEDURE uspGetCreditNotes(IN OrgID VARCHAR(10))
BEGIN
  SELECT c.ID, c.Status, d.ID AS CreditNoteDetailID, d.TranDate, d.TransAmount, d.TransReason, d.RedeemInvoiceNumber, d.RedeemAmount, d.RedeemDate
  FROM tblCreditNote c JOIN tblCreditNoteDetail d ON d.CreditNoteID = c.ID
  WHERE c.OrgID = OrgID AND c.Status <> 'F' ORDER BY d.TranDate, c.ID;
END //

-- FullValue: untouched credit notes; PartValue: what is left of part-redeemed ones (RedeemAmount is negative).
CREATE OR REPLACE PROCEDURE uspGetValueofOSCreditNotes(IN OrgID VARCHAR(10), OUT FullValue DECIMAL(19,4), OUT PartValue DECIMAL(19,4))
BEGIN
  SELECT SUM(IF(c.Status = 'O', d.TransAmount, 0)), SUM(IF(c.Status = 'P', d.TransAmount + IFNULL(d.RedeemAmount, 0), 0)) INTO FullValue, PartValue
  FROM tblCreditNote c JOIN tblCreditNoteDetail d ON d.CreditNoteID = c.ID WHERE c.OrgID = OrgID AND c.Status IN ('O', 'P');
END //

-- Number of people of the type (NULL = any) with this email address, other than the one excluded; returned as the status.
CREATE OR REPLACE PROCEDURE uspCheckEmailExists(IN EmailAddress VARCHAR(250), IN TypeOfPerson VARCHAR(10), IN ExcludeThirdPartyID VARCHAR(10), OUT ReturnValue INT)
BEGIN
  SELECT COUNT(*) INTO ReturnValue FROM tblThirdParty t
  WHERE TRIM(t.EmailAddress) = TRIM(EmailAddress) AND (TypeOfPerson IS NULL OR t.TypeOfPerson = TypeOfPerson) AND NOT (t.ID <=> ExcludeThirdPartyID);
END //

CREATE OR REPLACE PROCEDURE uspGetEntityImages(IN Type VARCHAR(1), IN EntityID INT)
BEGIN
  SELECT i.ID, i.EntityID, i.Type, i.Title, i.Description, i.Filename, i.Sequence, i.DateAdded
  FROM tblEntityImage i WHERE i.Type = Type AND i.EntityID = EntityID ORDER BY i.Sequence, i.ID;
END //

-- A supplier's expenses (parents and single entries); columns in the order GetExpensesBySupplier reads them.
CREATE OR REPLACE PROCEDURE uspGetExpensesBySupplier(IN SupplierID VARCHAR(10), IN ViewAdjustments TINYINT(1))
BEGIN
  SELECT e.BranchID, e.InvoiceNumber, e.InvoiceDate, e.ID, e.SupplierID, e.SupplierName, e.Ref, e.ValueNet, e.ValueVAT, e.ValueGross, e.PaymentStatus,
    e.PaymentDate, e.Notes, e.VATNumber, e.VATRate, e.NonVAT, e.ECSupply, e.PurchaseType, e.TypeOfExpense, e.AdjustmentType, e.Department, e.PaymentMethod,
    e.DateAdded, e.UserID, e.PaymentRef, e.Flag, e.ISOCurrencyCode, e.Reconciled, e.ReconciledDate, e.ReconciledUser, e.BaseISOCurrencyCode,
    e.BaseCurrencyValueNet, e.BaseCurrencyValueVAT, e.BaseCurrencyValueGross, e.ConfirmedEntry, e.PropertyID, e.ParentID, e.SupplierRef, e.TillPayment,
    e.BankedDate, e.SupplierPersonID, e.Filename, e.LastUpdatedTime, e.BankAccountID
  FROM tblExpense e
  WHERE (e.SupplierID = SupplierID OR e.SupplierPersonID = SupplierID) AND e.ParentID IS NULL
    AND (ViewAdjustments = 1 OR IFNULL(TRIM(REPLACE(e.AdjustmentType, CHAR(0), '')), '') = '')
  ORDER BY e.InvoiceDate DESC, e.ID DESC;
END //

-- A supplier's purchase orders with their line totals.
CREATE OR REPLACE PROCEDURE uspGetPurchaseOrderSummaryBySupplier(IN SupplierID VARCHAR(10))
BEGIN
  SELECT h.ID, o.Name AS SupplierName, h.OurReference, h.YourReference, CAST(IFNULL(SUM(d.ValueNet), 0) AS DECIMAL(19,4)) AS NetValue,
    CAST(IFNULL(SUM(d.ValueVAT), 0) AS DECIMAL(19,4)) AS VATValue, CAST(IFNULL(SUM(d.ValueGross), 0) AS DECIMAL(19,4)) AS GrossValue,
    h.DateAdded, h.TransactionDate, h.Status, h.RequestedBy, h.ApprovedBy, h.ISOCurrencyCode, h.Type
  FROM tblPurchaseOrderHeader h LEFT JOIN tblOrganisation o ON o.ID = h.OrgID LEFT JOIN tblPurchaseOrderDetail d ON d.HeaderID = h.ID
  WHERE h.OrgID = TRIM(SupplierID)
  GROUP BY h.ID, o.Name, h.OurReference, h.YourReference, h.DateAdded, h.TransactionDate, h.Status, h.RequestedBy, h.ApprovedBy, h.ISOCurrencyCode, h.Type
  ORDER BY h.TransactionDate DESC, h.ID DESC;
END //

-- Cash paid out of the till (expenses with TillPayment) in the branch between the dates; PAYEOnly keeps PAYE purchases only.
CREATE OR REPLACE PROCEDURE uspGetValueofCashPayouts(IN BranchID INT, IN StartDate DATETIME, IN EndDate DATETIME, IN UserID VARCHAR(10), IN PAYEOnly TINYINT(1),
  IN ConfirmedEntry VARCHAR(1), IN ViewAdjustments TINYINT(1), OUT ValueOfCashPayouts DECIMAL(19,4))
BEGIN
  SELECT SUM(e.ValueGross) INTO ValueOfCashPayouts FROM tblExpense e
  WHERE e.BranchID = BranchID AND IFNULL(e.TillPayment, 1) = 1 AND DATE(IFNULL(e.PaymentDate, e.InvoiceDate)) BETWEEN DATE(StartDate) AND DATE(EndDate)
    AND (ConfirmedEntry IS NULL OR e.ConfirmedEntry = ConfirmedEntry) AND (IFNULL(PAYEOnly, 0) = 0 OR e.PurchaseType LIKE 'PAYE%')
    AND (ViewAdjustments = 1 OR IFNULL(TRIM(REPLACE(e.AdjustmentType, CHAR(0), '')), '') = '');
END //

-- Sales ledger totals of one type of income between the dates, with the number of entries.
CREATE OR REPLACE PROCEDURE uspGetSalesByDates(IN BranchID INT, IN TypeOfIncome VARCHAR(1), IN StartDate DATETIME, IN EndDate DATETIME, IN ConfirmedEntry VARCHAR(1),
  IN ViewAdjustments TINYINT(1))
BEGIN
  DECLARE n INT;
  DECLARE net, vat, gross DECIMAL(19,4);
  SELECT COUNT(*), SUM(i.ValueNet), SUM(i.ValueVAT), SUM(i.ValueGross) INTO n, net, vat, gross FROM tblIncome i
  WHERE i.BranchID = BranchID AND (TypeOfIncome IS NULL OR i.TypeOfIncome = TypeOfIncome) AND DATE(i.InvoiceDate) BETWEEN DATE(StartDate) AND DATE(EndDate)
    AND (ConfirmedEntry IS NULL OR i.ConfirmedEntry = ConfirmedEntry) AND (ViewAdjustments = 1 OR IFNULL(TRIM(REPLACE(i.AdjustmentType, CHAR(0), '')), '') = '');
  SELECT net AS ValueNet, vat AS ValueVAT, gross AS ValueGross, 'Total Monthly Sales' AS Label, n AS TotalMonthlySales;
END //

-- Till takings (cash, card and coupon sales memo entries of the daily summaries) between the dates, then the job payments received in that time.
CREATE OR REPLACE PROCEDURE uspGetTotalDailySales(IN BranchID INT, IN StartDate DATETIME, IN EndDate DATETIME)
BEGIN
  SELECT CAST(SUM(m.NetAmount) AS DECIMAL(19,4)) AS ValueNet, CAST(SUM(m.VATAmount) AS DECIMAL(19,4)) AS ValueVAT, CAST(SUM(m.GrossAmount) AS DECIMAL(19,4)) AS ValueGross
  FROM tblMemoEntry m
  WHERE m.BranchID = BranchID AND m.TypeOfEntry IN ('CashSale', 'CardSale', 'CouponSale') AND m.EntryDate BETWEEN DATE(StartDate) AND DATE(EndDate);
  SELECT CAST(SUM(p.ValueGross) AS DECIMAL(19,4)) AS AccountPaymentsReceived
  FROM tblJobPayment p JOIN tblJobHeader h ON h.ID = p.JobHeaderID
  WHERE h.BranchID = BranchID AND DATE(p.PaymentDate) BETWEEN DATE(StartDate) AND DATE(EndDate);
END //

-- Payments received between the dates by sale type: job payments first, then paid sales ledger entries (cash ones only with IncludeCashIncomePayments).
CREATE OR REPLACE PROCEDURE uspGetInvoicePaymentsByDates(IN BranchID INT, IN StartDate DATETIME, IN EndDate DATETIME, IN ViewAdjustments TINYINT(1),
  IN IncludeCashIncomePayments TINYINT(1))
BEGIN
  SELECT IFNULL(h.SaleType, '') AS SaleType, CAST(SUM(p.ValueNet) AS DECIMAL(19,4)) AS ValueNet, CAST(SUM(p.ValueVAT) AS DECIMAL(19,4)) AS ValueVAT,
    CAST(SUM(p.ValueGross) AS DECIMAL(19,4)) AS ValueGross
  FROM tblJobPayment p JOIN tblJobHeader h ON h.ID = p.JobHeaderID
  WHERE h.BranchID = BranchID AND h.Deleted = 0 AND DATE(p.PaymentDate) BETWEEN DATE(StartDate) AND DATE(EndDate)
    AND (ViewAdjustments = 1 OR IFNULL(TRIM(REPLACE(h.AdjustmentType, CHAR(0), '')), '') = '')
  GROUP BY IFNULL(h.SaleType, '') ORDER BY 1;
  SELECT IFNULL(i.IncomeType, '') AS SaleType, CAST(SUM(i.ValueNet) AS DECIMAL(19,4)) AS ValueNet, CAST(SUM(i.ValueVAT) AS DECIMAL(19,4)) AS ValueVAT,
    CAST(SUM(i.ValueGross) AS DECIMAL(19,4)) AS ValueGross
  FROM tblIncome i
  WHERE i.BranchID = BranchID AND i.PaymentDate IS NOT NULL AND DATE(i.PaymentDate) BETWEEN DATE(StartDate) AND DATE(EndDate)
    AND (IFNULL(IncludeCashIncomePayments, 0) = 1 OR IFNULL(i.PaymentMethod, '') <> 'C')
    AND (ViewAdjustments = 1 OR IFNULL(TRIM(REPLACE(i.AdjustmentType, CHAR(0), '')), '') = '')
  GROUP BY IFNULL(i.IncomeType, '') ORDER BY 1;
END //
DELIMITER ;
DELIMITER //
-- Every discount rate with its category's name; columns 4 and 5 are not read.
CREATE OR REPLACE PROCEDURE uspGetDiscountRates()
BEGIN
  SELECT r.ID, r.DiscountGroup, r.Category, r.DiscountPercentage, r.LastUpdatedTime, r.LastUpdatedUser,
    IFNULL((SELECT MAX(p.CharValue) FROM tblParameters p WHERE p.Code = 10036 AND p.ID = r.Category), r.Category) AS Description
  FROM tblDiscountRate r ORDER BY r.DiscountGroup, r.Category;
END //
DELIMITER ;
DELIMITER //
-- Properties of the branch (0 = all) with their parent's nickname and what is owed on their jobs (line totals less payments).
CREATE OR REPLACE PROCEDURE uspGetPropertyList(IN BranchID INT, IN ActiveOnly TINYINT(1))
BEGIN
  SELECT p.ID, p.BranchID, p.Status, p.NickName, p.BuildingType, p.AddressLine1, p.AddressLine2, p.AddressLine3, p.AddressLine4, p.AddressLine5, p.Postcode,
    p.ParentID, pp.NickName AS ParentNickName,
    CAST(IFNULL((SELECT SUM(d.ValueGross) FROM tblJobHeader h JOIN tblJobSection s ON s.JobHeaderID = h.ID JOIN tblJobDetail d ON d.JobSectionID = s.ID
      WHERE h.PropertyID = p.ID AND h.Deleted = 0 AND h.TypeOfJob NOT IN ('Q', 'X')), 0)
      - IFNULL((SELECT SUM(jp.ValueGross) FROM tblJobHeader h JOIN tblJobPayment jp ON jp.JobHeaderID = h.ID
      WHERE h.PropertyID = p.ID AND h.Deleted = 0 AND h.TypeOfJob NOT IN ('Q', 'X')), 0) AS DECIMAL(19,4)) AS OSBalance
  FROM tblProperty p LEFT JOIN tblProperty pp ON pp.ID = p.ParentID
  WHERE (IFNULL(BranchID, 0) = 0 OR p.BranchID = BranchID) AND (IFNULL(ActiveOnly, 0) = 0 OR p.Status = 'Active')
  ORDER BY p.NickName, p.ID;
END //

-- Photos of the base property (no tenancy) or of one tenancy, narrowed to a room and an inventory item when given.
CREATE OR REPLACE PROCEDURE uspGetPropertyImages(IN Type VARCHAR(1), IN PropertyID INT, IN RoomID INT, IN TenancyID INT, IN InventoryID INT)
BEGIN
  SELECT i.ID, i.PropertyID, i.TenancyID, i.RoomID, i.InventoryID, i.Type, i.Title, i.Description, i.Filename, i.Sequence, i.DateAdded
  FROM tblPropertyImage i
  WHERE i.PropertyID = PropertyID AND i.TenancyID <=> TenancyID AND (RoomID IS NULL OR i.RoomID = RoomID) AND (InventoryID IS NULL OR i.InventoryID = InventoryID)
  ORDER BY i.Sequence, i.ID;
END //

-- Equipment held at the base property (no tenancy) or in one tenancy, narrowed to a room when given.
CREATE OR REPLACE PROCEDURE uspGetInventoryList(IN Type VARCHAR(1), IN PropertyID INT, IN RoomID INT, IN TenancyID INT)
BEGIN
  SELECT i.ID, i.PropertyID, i.TenancyID, i.RoomID, i.EquipmentID, e.Make, e.Model, e.Description, e.EquipmentType, e.Status, e.SerialNumber
  FROM tblPropertyInventory i LEFT JOIN tblEquipment e ON e.ID = i.EquipmentID
  WHERE i.PropertyID = PropertyID AND i.TenancyID <=> TenancyID AND (RoomID IS NULL OR i.RoomID = RoomID)
  ORDER BY i.RoomID, i.ID;
END //

CREATE OR REPLACE PROCEDURE uspSearchEquipment()
BEGIN
  SELECT e.ID, e.Status, e.EquipmentType, e.Make, e.Model, e.Description, e.SerialNumber, e.BranchID, e.Quantity, e.`Condition`, e.PurchaseDate,
    e.PurchasePrice, e.CurrentValue, e.ValuationDate, e.DateTested, e.DateTestDue
  FROM tblEquipment e ORDER BY e.EquipmentType, e.Make, e.Model, e.ID;
END //
DELIMITER ;
