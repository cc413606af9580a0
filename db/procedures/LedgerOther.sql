DELIMITER //
-- Raises one invoice (next invoice number) per client over the listed jobs (comma list) into tblMultiInvoice, replacing the user's
-- earlier run; with UpdateJobHeaderInvoiceDetails the jobs take the invoice number, date and paid status.
CREATE OR REPLACE PROCEDURE uspCreateMultiInvoiceTables(IN BranchID INT, IN InvoiceDate DATETIME, IN JobList VARCHAR(5000),
  IN GeneratedInvoicePaidStatus VARCHAR(1), IN UpdateJobHeaderInvoiceDetails TINYINT(1), IN UserID VARCHAR(10))
BEGIN
  DECLARE done INT DEFAULT 0;
  DECLARE client VARCHAR(10);
  DECLARE n INT;
  DECLARE cur CURSOR FOR SELECT DISTINCT IFNULL(j.ClientID, IFNULL(j.ClientPersonID, '')) FROM tblJobHeader j
    WHERE FIND_IN_SET(j.ID, REPLACE(JobList, ' ', '')) AND j.Deleted = 0 ORDER BY 1;
  DECLARE CONTINUE HANDLER FOR NOT FOUND SET done = 1;
  DELETE FROM tblMultiInvoice WHERE tblMultiInvoice.UserID = UserID;
  OPEN cur;
  clients: LOOP
    FETCH cur INTO client;
    IF done THEN LEAVE clients; END IF;
    CALL uspGetNextInvoiceNumber(n);
    INSERT INTO tblMultiInvoice (UserID, InvoiceNumber, InvoiceDate, BranchID, ClientID, JobID, PaymentStatus, ValueNet, ValueVAT, ValueGross, ISOCurrencyCode)
    SELECT UserID, n, InvoiceDate, BranchID, NULLIF(client, ''), j.ID, GeneratedInvoicePaidStatus, IFNULL(SUM(d.ValueNet), 0), IFNULL(SUM(d.ValueVAT), 0),
      IFNULL(SUM(d.ValueGross), 0), MAX(j.ISOCurrencyCode)
    FROM tblJobHeader j LEFT JOIN tblJobSection s ON s.JobHeaderID = j.ID LEFT JOIN tblJobDetail d ON d.JobSectionID = s.ID
    WHERE FIND_IN_SET(j.ID, REPLACE(JobList, ' ', '')) AND j.Deleted = 0 AND IFNULL(j.ClientID, IFNULL(j.ClientPersonID, '')) = client
    GROUP BY j.ID;
    IF UpdateJobHeaderInvoiceDetails = 1 THEN
      UPDATE tblJobHeader j SET j.InvoiceNumber = n, j.InvoiceDate = InvoiceDate, j.PaymentStatus = GeneratedInvoicePaidStatus, j.LastUpdatedTime = NOW(),
        j.LastUpdatedUser = UserID
      WHERE FIND_IN_SET(j.ID, REPLACE(JobList, ' ', '')) AND j.Deleted = 0 AND IFNULL(j.ClientID, IFNULL(j.ClientPersonID, '')) = client;
    END IF;
  END LOOP;
  CLOSE cur;
END //

-- The dashboard's counts and values (branch total, then UserID's share), in GetDashboardStats' column positions: open tasks overdue, due within
-- a week and later; jobs in progress (not completed nor invoiced), awaiting invoice, awaiting payment and overdue (past payment terms); open contracts and quotations;
-- open customer service calls; products below their reorder level; open purchase orders.
CREATE OR REPLACE PROCEDURE uspDashboardStats(IN BranchID INT, IN UserID VARCHAR(10))
BEGIN
  CREATE OR REPLACE TEMPORARY TABLE LedgerDashboard (TasksOverDueUser INT, TasksOverDueTotal INT, TasksWeekUser INT, TasksWeekTotal INT,
    TasksLaterUser INT, TasksLaterTotal INT, CountInProgressTotal INT, CountInProgressUser INT, ValueInProgressTotal DECIMAL(19,4),
    ValueInProgressUser DECIMAL(19,4), CountAwaitingInvoiceTotal INT, CountAwaitingInvoiceUser INT, ValueAwaitingInvoiceTotal DECIMAL(19,4),
    ValueAwaitingInvoiceUser DECIMAL(19,4), CountAwaitingPaymentTotal INT, CountAwaitingPaymentUser INT, ValueAwaitingPaymentTotal DECIMAL(19,4),
    ValueAwaitingPaymentUser DECIMAL(19,4), CountOverdueTotal INT, CountOverdueUser INT, ValueOverdueTotal DECIMAL(19,4), ValueOverdueUser DECIMAL(19,4),
    CountContractsTotal INT, CountContractsUser INT, CountQuotationsTotal INT, CountQuotationsUser INT, ValueQuotationsTotal DECIMAL(19,4),
    ValueQuotationsUser DECIMAL(19,4), OpenCustomerServiceCallsTotal INT, OpenCustomerServiceCallsUser INT, LowStocks INT,
    CountPurchaseOrdersTotal INT, CountPurchaseOrdersUser INT, ValuePurchaseOrdersTotal DECIMAL(19,4), ValuePurchaseOrdersUser DECIMAL(19,4));
  INSERT INTO LedgerDashboard
  SELECT SUM(o AND u), SUM(o), SUM(w AND u), SUM(w), SUM(l AND u), SUM(l), 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0, 0
  FROM (SELECT t.DueDate < CURDATE() AS o, t.DueDate >= CURDATE() AND t.DueDate < CURDATE() + INTERVAL 7 DAY AS w,
      t.DueDate IS NULL OR t.DueDate >= CURDATE() + INTERVAL 7 DAY AS l, IFNULL(t.UserID = UserID, 0) AS u
    FROM tblTask t WHERE t.CompletedDate IS NULL AND IFNULL(t.Status, '') <> 'C') x;
  UPDATE LedgerDashboard d, (SELECT
      SUM(p) cp, SUM(p AND u) cpu, SUM(IF(p, n, 0)) vp, SUM(IF(p AND u, n, 0)) vpu, SUM(i) ci, SUM(i AND u) ciu, SUM(IF(i, n, 0)) vi, SUM(IF(i AND u, n, 0)) viu,
      SUM(a) ca, SUM(a AND u) cau, SUM(IF(a, g, 0)) va, SUM(IF(a AND u, g, 0)) vau, SUM(od) co, SUM(od AND u) cou, SUM(IF(od, g, 0)) vo, SUM(IF(od AND u, g, 0)) vou,
      SUM(c) cc, SUM(c AND u) ccu, SUM(q) cq, SUM(q AND u) cqu, SUM(IF(q, n, 0)) vq, SUM(IF(q AND u, n, 0)) vqu
    FROM (SELECT IFNULL(j.JobOwner, j.UserID) <=> UserID AS u, IFNULL(v.n, 0) AS n, IFNULL(v.g, 0) AS g,
        j.TypeOfJob NOT IN ('Q', 'X', 'B') AND j.DateCompleted IS NULL AND IFNULL(j.InvoiceNumber, 0) = 0 AS p, j.TypeOfJob = 'X' AND j.DateCompleted IS NULL AS c,
        j.TypeOfJob = 'Q' AND j.DateCompleted IS NULL AS q, j.TypeOfJob NOT IN ('Q', 'X', 'B') AND j.DateCompleted IS NOT NULL AND IFNULL(j.InvoiceNumber, 0) = 0 AS i,
        IFNULL(j.InvoiceNumber, 0) > 0 AND IFNULL(j.PaymentStatus, 'O') NOT IN ('P', 'W') AS a,
        IFNULL(j.InvoiceNumber, 0) > 0 AND IFNULL(j.PaymentStatus, 'O') NOT IN ('P', 'W') AND j.InvoiceDate + INTERVAL IFNULL(j.PaymentTerms, 0) DAY < CURDATE() AS od
      FROM tblJobHeader j LEFT JOIN (SELECT s.JobHeaderID, SUM(jd.ValueNet) n, SUM(jd.ValueGross) g FROM tblJobSection s JOIN tblJobDetail jd ON jd.JobSectionID = s.ID
        GROUP BY s.JobHeaderID) v ON v.JobHeaderID = j.ID
      WHERE j.BranchID = BranchID AND j.Deleted = 0) x) s
  SET d.CountInProgressTotal = s.cp, d.CountInProgressUser = s.cpu, d.ValueInProgressTotal = s.vp, d.ValueInProgressUser = s.vpu,
    d.CountAwaitingInvoiceTotal = s.ci, d.CountAwaitingInvoiceUser = s.ciu, d.ValueAwaitingInvoiceTotal = s.vi, d.ValueAwaitingInvoiceUser = s.viu,
    d.CountAwaitingPaymentTotal = s.ca, d.CountAwaitingPaymentUser = s.cau, d.ValueAwaitingPaymentTotal = s.va, d.ValueAwaitingPaymentUser = s.vau,
    d.CountOverdueTotal = s.co, d.CountOverdueUser = s.cou, d.ValueOverdueTotal = s.vo, d.ValueOverdueUser = s.vou, d.CountContractsTotal = s.cc,
    d.CountContractsUser = s.ccu, d.CountQuotationsTotal = s.cq, d.CountQuotationsUser = s.cqu, d.ValueQuotationsTotal = s.vq, d.ValueQuotationsUser = s.vqu;
  UPDATE LedgerDashboard d SET
    d.OpenCustomerServiceCallsTotal = (SELECT COUNT(*) FROM tblCustomerService c WHERE c.BranchID = BranchID AND c.CloseDate IS NULL),
    d.OpenCustomerServiceCallsUser = (SELECT COUNT(*) FROM tblCustomerService c WHERE c.BranchID = BranchID AND c.CloseDate IS NULL AND c.AllocatedTo = UserID),
    d.LowStocks = LedgerLowStocks(BranchID),
    d.CountPurchaseOrdersTotal = (SELECT COUNT(*) FROM tblPurchaseOrderHeader h WHERE h.BranchID = BranchID AND IFNULL(h.Status, '') <> '9'),
    d.CountPurchaseOrdersUser = (SELECT COUNT(*) FROM tblPurchaseOrderHeader h WHERE h.BranchID = BranchID AND IFNULL(h.Status, '') <> '9' AND h.RequestedBy = UserID),
    d.ValuePurchaseOrdersTotal = (SELECT IFNULL(SUM(pd.ValueGross), 0) FROM tblPurchaseOrderHeader h JOIN tblPurchaseOrderDetail pd ON pd.HeaderID = h.ID
      WHERE h.BranchID = BranchID AND IFNULL(h.Status, '') <> '9'),
    d.ValuePurchaseOrdersUser = (SELECT IFNULL(SUM(pd.ValueGross), 0) FROM tblPurchaseOrderHeader h JOIN tblPurchaseOrderDetail pd ON pd.HeaderID = h.ID
      WHERE h.BranchID = BranchID AND IFNULL(h.Status, '') <> '9' AND h.RequestedBy = UserID);
  SELECT * FROM LedgerDashboard;
  DROP TEMPORARY TABLE LedgerDashboard;
END //
-- Stock items whose stock at the branch is below their reorder level.
CREATE OR REPLACE FUNCTION LedgerLowStocks(BranchID INT) RETURNS INT
BEGIN
  RETURN (SELECT COUNT(*) FROM tblProduct p WHERE p.StockItem = 1 AND p.ReOrderLevel > 0
    AND (SELECT IFNULL(SUM(l.StockLevel), 0) FROM tblProductStockLevel l WHERE l.ProductCode = p.ProductCode AND l.BranchID = BranchID) < p.ReOrderLevel);
END //

-- How many wages import lines of the branch fall in the date range (open where a bound is NULL).
CREATE OR REPLACE PROCEDURE uspCheckWagesImportInDateRange(IN BranchID INT, IN StartDate DATETIME, IN EndDate DATETIME, OUT TotalRecs INT)
BEGIN
  SELECT COUNT(*) INTO TotalRecs FROM tblWagesImport w
  WHERE w.BranchID = BranchID AND (StartDate IS NULL OR w.Date >= StartDate) AND (EndDate IS NULL OR w.Date < EndDate + INTERVAL 1 DAY);
END //
DELIMITER ;
