DELIMITER //
-- Adds the order under its given number (parameter 10049) or updates it.
CREATE OR REPLACE PROCEDURE uspUpdatePurchaseOrderHeader(IN ID INT, IN BranchID INT, IN Type VARCHAR(1), IN Status VARCHAR(1), IN PurchaseType VARCHAR(50),
  IN OrgID VARCHAR(10), IN ContactID VARCHAR(10), IN OurReference VARCHAR(50), IN YourReference VARCHAR(50), IN Description VARCHAR(2048),
  IN TransactionDate DATETIME, IN FOB VARCHAR(50), IN PaymentTerms INT, IN RequestedBy VARCHAR(10), IN ApprovedBy VARCHAR(10),
  IN PurchaseOrderDir VARCHAR(255), IN Notes VARCHAR(2048), IN ISOCurrencyCode CHAR(3), IN BaseISOCurrencyCode CHAR(3), IN LinkedJobID INT,
  IN LinkedExpenseID INT, IN UserID VARCHAR(10))
BEGIN
  INSERT INTO tblPurchaseOrderHeader (ID, BranchID, Type, Status, PurchaseType, OrgID, ContactID, OurReference, YourReference, Description,
    TransactionDate, DateAdded, FOB, PaymentTerms, RequestedBy, ApprovedBy, PurchaseOrderDir, Notes, ISOCurrencyCode, BaseISOCurrencyCode,
    LinkedJobID, LinkedExpenseID, LastUpdatedTime, LastUpdatedUser)
  VALUES (ID, BranchID, Type, Status, PurchaseType, OrgID, ContactID, OurReference, YourReference, Description, TransactionDate, NOW(), FOB,
    PaymentTerms, RequestedBy, ApprovedBy, PurchaseOrderDir, Notes, ISOCurrencyCode, BaseISOCurrencyCode, LinkedJobID, LinkedExpenseID, NOW(), UserID)
  ON DUPLICATE KEY UPDATE BranchID = VALUES(BranchID), Type = VALUES(Type), Status = VALUES(Status), PurchaseType = VALUES(PurchaseType),
    OrgID = VALUES(OrgID), ContactID = VALUES(ContactID), OurReference = VALUES(OurReference), YourReference = VALUES(YourReference),
    Description = VALUES(Description), TransactionDate = VALUES(TransactionDate), FOB = VALUES(FOB), PaymentTerms = VALUES(PaymentTerms),
    RequestedBy = VALUES(RequestedBy), ApprovedBy = VALUES(ApprovedBy), PurchaseOrderDir = IFNULL(VALUES(PurchaseOrderDir), tblPurchaseOrderHeader.PurchaseOrderDir),
    Notes = VALUES(Notes), ISOCurrencyCode = VALUES(ISOCurrencyCode), BaseISOCurrencyCode = VALUES(BaseISOCurrencyCode),
    LinkedJobID = VALUES(LinkedJobID), LinkedExpenseID = VALUES(LinkedExpenseID), LastUpdatedTime = NOW(), LastUpdatedUser = VALUES(LastUpdatedUser);
END //

CREATE OR REPLACE PROCEDURE uspUpdatePurchaseOrderStatusAndPurchaseType(IN ID INT, IN Status VARCHAR(1), IN PurchaseType VARCHAR(50), IN UserID VARCHAR(10))
BEGIN
  UPDATE tblPurchaseOrderHeader h SET h.Status = Status, h.PurchaseType = PurchaseType, h.LastUpdatedTime = NOW(), h.LastUpdatedUser = UserID
  WHERE h.ID = ID;
END //

-- Adds (ID 0) or updates an order line.
CREATE OR REPLACE PROCEDURE uspUpdatePurchaseOrderDetail(IN ID INT, IN HeaderID INT, IN OurProductCode VARCHAR(20), IN SupplierProductCode VARCHAR(20),
  IN Description VARCHAR(80), IN Quantity DECIMAL(18,4), IN UnitPrice DECIMAL(19,4), IN VATRate DECIMAL(9,4), IN ValueNet DECIMAL(19,4),
  IN ValueVAT DECIMAL(19,4), IN ValueGross DECIMAL(19,4), IN ISOCurrencyCode CHAR(3), IN BaseISOCurrencyCode CHAR(3), IN UserID VARCHAR(10),
  IN TransactionDate DATETIME, IN Status VARCHAR(10))
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblPurchaseOrderDetail (HeaderID, OurProductCode, SupplierProductCode, Description, Quantity, UnitPrice, VATRate, ValueNet, ValueVAT,
      ValueGross, ISOCurrencyCode, BaseISOCurrencyCode, TransactionDate, Status, LastUpdatedTime, LastUpdatedUser)
    VALUES (HeaderID, OurProductCode, SupplierProductCode, Description, IFNULL(Quantity, 0), IFNULL(UnitPrice, 0), VATRate, IFNULL(ValueNet, 0),
      IFNULL(ValueVAT, 0), IFNULL(ValueGross, 0), ISOCurrencyCode, BaseISOCurrencyCode, TransactionDate, Status, NOW(), UserID);
  ELSE
    UPDATE tblPurchaseOrderDetail d SET d.HeaderID = HeaderID, d.OurProductCode = OurProductCode, d.SupplierProductCode = SupplierProductCode,
      d.Description = Description, d.Quantity = IFNULL(Quantity, 0), d.UnitPrice = IFNULL(UnitPrice, 0), d.VATRate = VATRate,
      d.ValueNet = IFNULL(ValueNet, 0), d.ValueVAT = IFNULL(ValueVAT, 0), d.ValueGross = IFNULL(ValueGross, 0), d.ISOCurrencyCode = ISOCurrencyCode,
      d.BaseISOCurrencyCode = BaseISOCurrencyCode, d.TransactionDate = TransactionDate, d.Status = Status, d.LastUpdatedTime = NOW(),
      d.LastUpdatedUser = UserID
    WHERE d.ID = ID;
  END IF;
END //

-- Header, lines (with whether the product is a stock item) and attachments, in PurchaseOrder.Read's column positions.
CREATE OR REPLACE PROCEDURE uspReadPurchaseOrder(IN ID INT)
BEGIN
  SELECT h.ID, h.BranchID, h.Type, h.Status, h.PurchaseType, h.OrgID, h.ContactID, h.OurReference, h.YourReference, h.Description, h.TransactionDate,
    h.DateAdded, h.FOB, h.PaymentTerms, h.RequestedBy, h.ApprovedBy, h.PurchaseOrderDir, h.Notes, h.ISOCurrencyCode, h.BaseISOCurrencyCode,
    h.LinkedJobID, h.LinkedExpenseID, h.LockUser, h.LastUpdatedTime, h.LastUpdatedUser
  FROM tblPurchaseOrderHeader h WHERE h.ID = ID;
  SELECT d.ID, d.HeaderID, d.OurProductCode, d.SupplierProductCode, d.Description, d.Quantity, d.UnitPrice, d.VATRate, d.ValueNet, d.ValueVAT,
    d.ValueGross, d.ISOCurrencyCode, d.BaseISOCurrencyCode, d.TransactionDate, d.Status, p.StockItem
  FROM tblPurchaseOrderDetail d LEFT JOIN tblProduct p ON p.ProductCode = d.OurProductCode WHERE d.HeaderID = ID ORDER BY d.ID;
  SELECT f.ID, f.HeaderID, f.FileType, f.FileName, f.FullFilePath FROM tblPurchaseOrderFiles f WHERE f.HeaderID = ID ORDER BY f.ID;
END //

CREATE OR REPLACE PROCEDURE uspDeletePurchaseOrder(IN ID INT)
BEGIN
  DELETE FROM tblPurchaseOrderDetail WHERE tblPurchaseOrderDetail.HeaderID = ID;
  DELETE FROM tblPurchaseOrderFiles WHERE tblPurchaseOrderFiles.HeaderID = ID;
  DELETE FROM tblPurchaseOrderHeader WHERE tblPurchaseOrderHeader.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspDeletePurchaseOrderDetail(IN ID INT)
BEGIN
  DELETE FROM tblPurchaseOrderDetail WHERE tblPurchaseOrderDetail.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspDeletePurchaseOrderFiles(IN HeaderID INT)
BEGIN
  DELETE FROM tblPurchaseOrderFiles WHERE tblPurchaseOrderFiles.HeaderID = HeaderID;
END //

CREATE OR REPLACE PROCEDURE uspInsertPurchaseOrderFile(IN FileType VARCHAR(10), IN HeaderID INT, IN FileName VARCHAR(100), IN FullFilePath VARCHAR(255))
BEGIN
  INSERT INTO tblPurchaseOrderFiles (HeaderID, FileType, FileName, FullFilePath) VALUES (HeaderID, FileType, FileName, FullFilePath);
END //
DELIMITER ;
