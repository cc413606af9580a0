DELIMITER //
-- Duplicate checks before a credit is added: income of the branch and bank account with this gross value, paid on this day;
-- the invoice date and reference (standard entry) or the client ID and name (import) narrow it when given.
CREATE OR REPLACE PROCEDURE uspCheckIncomeExists(IN BranchID INT, IN BankAccountID INT, IN PaymentDate DATETIME, IN ValueGross DECIMAL(19,4),
  IN InvoiceDate DATETIME, IN Ref VARCHAR(1024), IN OrgID VARCHAR(10), IN OrgName VARCHAR(100), OUT TotalRecs INT)
BEGIN
  SELECT COUNT(*) INTO TotalRecs FROM tblIncome i
  WHERE i.BranchID = BranchID AND i.BankAccountID <=> BankAccountID AND i.ValueGross = ValueGross
    AND (PaymentDate IS NULL OR DATE(i.PaymentDate) = DATE(PaymentDate)) AND (InvoiceDate IS NULL OR DATE(i.InvoiceDate) = DATE(InvoiceDate))
    AND (Ref IS NULL OR i.Ref = Ref) AND (OrgID IS NULL OR i.ClientID = OrgID) AND (OrgName IS NULL OR i.ClientName = OrgName);
END //

CREATE OR REPLACE PROCEDURE uspCheckIncomeExistsImport(IN BranchID INT, IN BankAccountID INT, IN PaymentDate DATETIME, IN ValueGross DECIMAL(19,4),
  IN InvoiceDate DATETIME, IN Ref VARCHAR(1024), IN OrgID VARCHAR(10), IN OrgName VARCHAR(100), OUT TotalRecs INT)
BEGIN
  CALL uspCheckIncomeExists(BranchID, BankAccountID, PaymentDate, ValueGross, InvoiceDate, Ref, OrgID, OrgName, TotalRecs);
END //

-- Entries (sales or purchases) already paid by this method with this reference.
CREATE OR REPLACE PROCEDURE uspCheckPaymentRefExists(IN PaymentMethod CHAR(1), IN PaymentRef VARCHAR(50), OUT TotalRecs INT)
BEGIN
  SELECT (SELECT COUNT(*) FROM tblExpense e WHERE e.PaymentMethod = PaymentMethod AND TRIM(e.PaymentRef) = TRIM(PaymentRef))
    + (SELECT COUNT(*) FROM tblIncome i WHERE i.PaymentMethod = PaymentMethod AND TRIM(i.PaymentRef) = TRIM(PaymentRef)) INTO TotalRecs;
END //

-- A job section goes with any lines left in it.
CREATE OR REPLACE PROCEDURE uspDeleteJobSection(IN ID INT)
BEGIN
  DELETE d FROM tblJobDetail d WHERE d.JobSectionID = ID;
  DELETE s FROM tblJobSection s WHERE s.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspDeleteJobDetail(IN ID INT)
BEGIN
  DELETE d FROM tblJobDetail d WHERE d.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspGetDeptSalesByDate(IN BranchID INT, IN Date DATETIME)
BEGIN
  SELECT d.SaleDate, d.DeptName, d.ValueNet, d.ValueVAT, d.ValueGross, d.Adjustment, d.ISOCurrencyCode
  FROM tblDeptSale d WHERE d.BranchID = BranchID AND d.SaleDate = DATE(Date) ORDER BY d.DeptName;
END //

-- Users not revoked (all, or the one asked for), in the column order of uspReadUsers.
CREATE OR REPLACE PROCEDURE uspRetrieveUsers(IN UserID VARCHAR(50))
BEGIN
  SELECT u.ID, u.Surname, u.Forename, u.MiddleName, u.Title, u.ViewAdjustments, u.AddAdjustments, u.JobTitle, u.ChargingRate, u.Password,
    u.AccessLevel, u.Revoked, u.EmailAddress, u.WorkPhone, u.WorkExtensionNumber, u.Mobile, u.Fax, u.LastUpdatedTime, u.LastUpdatedUser,
    u.OwnBranchID, u.LinkedStaffID, u.UserType
  FROM Users u WHERE (UserID IS NULL OR u.ID = UserID) AND (UserID IS NOT NULL OR u.Revoked <> 'Y') ORDER BY u.Surname, u.Forename, u.ID;
END //
DELIMITER ;
