DELIMITER //
CREATE OR REPLACE PROCEDURE uspGetProduct(IN ProductCode VARCHAR(20))
BEGIN
  SELECT p.ProductCode, p.Size, p.ShortDescription, p.LongDescription, p.Thumbnail, p.Image, p.CategoryID, p.SubCategoryID, p.Status, p.Manufacturer,
    p.ReOrderLevel, p.VATRateType, p.Chargeable, p.LastUpdatedUser, p.LastUpdatedTime, p.StockItem, p.WeightInGrams, p.DimensionWidthInMM,
    p.DimensionHeightInMM, p.DimensionDepthInMM, p.BarcodeNumber, p.Notes, p.AlternativeID
  FROM tblProduct p WHERE p.ProductCode = ProductCode;
END //

-- Adds or updates by code; without a code the product gets the next number after the highest all-digit code. OutID returns the code.
CREATE OR REPLACE PROCEDURE uspUpdateProduct(IN ProductCode VARCHAR(20), IN Size VARCHAR(20), IN ShortDescription VARCHAR(30), IN LongDescription VARCHAR(254),
  IN Thumbnail LONGBLOB, IN Image LONGBLOB, IN CategoryID VARCHAR(10), IN SubCategoryID VARCHAR(10), IN Status VARCHAR(10), IN Manufacturer VARCHAR(25),
  IN ReOrderLevel DECIMAL(18,4), IN VATRateType VARCHAR(10), IN Chargeable TINYINT(1), IN StockItem TINYINT(1), IN UserID VARCHAR(10),
  IN WeightInGrams DECIMAL(7,2), IN DimensionWidthInMM DECIMAL(7,2), IN DimensionHeightInMM DECIMAL(7,2), IN DimensionDepthInMM DECIMAL(7,2),
  IN BarcodeNumber VARCHAR(40), IN Notes VARCHAR(2048), IN AlternativeID VARCHAR(20), OUT OutID VARCHAR(20))
BEGIN
  SET OutID = NULLIF(TRIM(ProductCode), '');
  IF OutID IS NULL THEN
    SELECT CAST(IFNULL(MAX(CAST(p.ProductCode AS UNSIGNED)), 0) + 1 AS CHAR) INTO OutID FROM tblProduct p WHERE p.ProductCode REGEXP '^[0-9]{1,18}$';
  END IF;
  INSERT INTO tblProduct (ProductCode, Size, ShortDescription, LongDescription, Thumbnail, Image, CategoryID, SubCategoryID, Status, Manufacturer, ReOrderLevel,
    VATRateType, Chargeable, StockItem, WeightInGrams, DimensionWidthInMM, DimensionHeightInMM, DimensionDepthInMM, BarcodeNumber, Notes, AlternativeID,
    LastUpdatedUser, LastUpdatedTime)
  VALUES (OutID, Size, ShortDescription, LongDescription, Thumbnail, Image, CategoryID, SubCategoryID, Status, Manufacturer, ReOrderLevel, VATRateType,
    Chargeable, StockItem, WeightInGrams, DimensionWidthInMM, DimensionHeightInMM, DimensionDepthInMM, BarcodeNumber, Notes, AlternativeID, UserID, NOW())
  ON DUPLICATE KEY UPDATE Size = VALUES(Size), ShortDescription = VALUES(ShortDescription), LongDescription = VALUES(LongDescription),
    Thumbnail = VALUES(Thumbnail), Image = VALUES(Image), CategoryID = VALUES(CategoryID), SubCategoryID = VALUES(SubCategoryID), Status = VALUES(Status),
    Manufacturer = VALUES(Manufacturer), ReOrderLevel = VALUES(ReOrderLevel), VATRateType = VALUES(VATRateType), Chargeable = VALUES(Chargeable),
    StockItem = VALUES(StockItem), WeightInGrams = VALUES(WeightInGrams), DimensionWidthInMM = VALUES(DimensionWidthInMM),
    DimensionHeightInMM = VALUES(DimensionHeightInMM), DimensionDepthInMM = VALUES(DimensionDepthInMM), BarcodeNumber = VALUES(BarcodeNumber),
    Notes = VALUES(Notes), AlternativeID = VALUES(AlternativeID), LastUpdatedUser = VALUES(LastUpdatedUser), LastUpdatedTime = NOW();
END //

-- The product with its prices, supplier costs, stock levels and links; its stock movements stay as history.
CREATE OR REPLACE PROCEDURE uspDeleteProduct(IN ProductCode VARCHAR(20))
BEGIN
  DELETE FROM tblProductPrice WHERE tblProductPrice.ProductCode = ProductCode;
  DELETE FROM tblProductSupplier WHERE tblProductSupplier.ProductCode = ProductCode;
  DELETE FROM tblProductStockLevel WHERE tblProductStockLevel.ProductCode = ProductCode;
  DELETE FROM tblProductLink WHERE tblProductLink.ProductCode = ProductCode OR tblProductLink.LinkedProductCode = ProductCode;
  DELETE FROM tblProduct WHERE tblProduct.ProductCode = ProductCode;
END //

CREATE OR REPLACE PROCEDURE uspUpdateProductPrice(IN ProductCode VARCHAR(20), IN ISOCurrencyCode CHAR(3), IN BaseISOCurrencyCode CHAR(3), IN SellingPrice DECIMAL(19,4),
  IN MinimumCharge DECIMAL(19,4), IN TaxIncludedInSellingPrice TINYINT(1), IN UserID VARCHAR(10))
BEGIN
  INSERT INTO tblProductPrice (ProductCode, ISOCurrencyCode, BaseISOCurrencyCode, SellingPrice, MinimumCharge, TaxIncludedInSellingPrice, LastUpdatedUser, LastUpdatedTime)
  VALUES (ProductCode, ISOCurrencyCode, BaseISOCurrencyCode, IFNULL(SellingPrice, 0), IFNULL(MinimumCharge, 0), IFNULL(TaxIncludedInSellingPrice, 0), UserID, NOW())
  ON DUPLICATE KEY UPDATE BaseISOCurrencyCode = VALUES(BaseISOCurrencyCode), SellingPrice = VALUES(SellingPrice), MinimumCharge = VALUES(MinimumCharge),
    TaxIncludedInSellingPrice = VALUES(TaxIncludedInSellingPrice), LastUpdatedUser = VALUES(LastUpdatedUser), LastUpdatedTime = NOW();
END //

CREATE OR REPLACE PROCEDURE uspRetrieveProductSupplier(IN ID INT)
BEGIN
  SELECT s.ID, s.ProductCode, s.SupplierID, LedgerPartyName(s.SupplierID) AS SupplierName, s.CostPrice, s.SupplierProductCode, s.Notes, s.LastUpdatedUser,
    s.LastUpdatedTime, s.MinimumCharge, s.ISOCurrencyCode, s.BaseCurrencyCostPrice, s.BaseISOCurrencyCode
  FROM tblProductSupplier s WHERE s.ID = ID;
END //

-- ID NULL or 0 adds; the cost is also kept in the base currency at today's rate.
CREATE OR REPLACE PROCEDURE uspUpdateProductSupplier(IN ID INT, IN ProductCode VARCHAR(20), IN SupplierID VARCHAR(10), IN CostPrice DECIMAL(19,4),
  IN SupplierProductCode VARCHAR(20), IN Notes VARCHAR(254), IN UserID VARCHAR(10), IN MinimumCharge DECIMAL(19,4), IN ISOCurrencyCode CHAR(3),
  IN BaseISOCurrencyCode CHAR(3), OUT OutID INT)
BEGIN
  DECLARE b DECIMAL(19,4) DEFAULT LedgerBaseValue(IFNULL(CostPrice, 0), ISOCurrencyCode, BaseISOCurrencyCode, NOW());
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblProductSupplier (ProductCode, SupplierID, CostPrice, SupplierProductCode, Notes, MinimumCharge, ISOCurrencyCode, BaseCurrencyCostPrice,
      BaseISOCurrencyCode, LastUpdatedUser, LastUpdatedTime)
    VALUES (ProductCode, SupplierID, IFNULL(CostPrice, 0), SupplierProductCode, Notes, IFNULL(MinimumCharge, 0), ISOCurrencyCode, b, BaseISOCurrencyCode, UserID, NOW());
    SET OutID = LAST_INSERT_ID();
  ELSE
    UPDATE tblProductSupplier s SET s.ProductCode = ProductCode, s.SupplierID = SupplierID, s.CostPrice = IFNULL(CostPrice, 0), s.SupplierProductCode = SupplierProductCode,
      s.Notes = Notes, s.MinimumCharge = IFNULL(MinimumCharge, 0), s.ISOCurrencyCode = ISOCurrencyCode, s.BaseCurrencyCostPrice = b,
      s.BaseISOCurrencyCode = BaseISOCurrencyCode, s.LastUpdatedUser = UserID, s.LastUpdatedTime = NOW()
    WHERE s.ID = ID;
    SET OutID = ID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspDeleteProductSupplier(IN ID INT)
BEGIN
  DELETE FROM tblProductSupplier WHERE tblProductSupplier.ID = ID;
END //

-- ID 0 records a new stock movement, else corrects the one given.
CREATE OR REPLACE PROCEDURE uspUpdateProductAudit(IN ID INT, IN ProductCode VARCHAR(20), IN BranchID INT, IN MovementType VARCHAR(10),
  IN StockLevelAdjustment DECIMAL(18,4), IN OldStockLevel DECIMAL(18,4), IN NewStockLevel DECIMAL(18,4), IN Comments VARCHAR(254), IN ValueNET DECIMAL(19,4),
  IN ValueVAT DECIMAL(19,4), IN ValueGross DECIMAL(19,4), IN Quantity DECIMAL(18,4), IN Location VARCHAR(100), IN JobID INT, IN ExpenseID INT,
  IN UnitPrice DECIMAL(19,4), IN VATRate DECIMAL(9,4), IN UserID VARCHAR(10), IN ReturnNotReStocked TINYINT(1))
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblProductAudit (ProductCode, BranchID, MovementType, StockLevelAdjustment, OldStockLevel, NewStockLevel, Comments, ValueNET, ValueVAT, ValueGross,
      Quantity, Location, JobID, ExpenseID, UnitPrice, VATRate, ReturnNotReStocked, UserID, TimeStamp)
    VALUES (ProductCode, BranchID, MovementType, StockLevelAdjustment, OldStockLevel, NewStockLevel, Comments, ValueNET, ValueVAT, ValueGross, Quantity, Location,
      JobID, ExpenseID, UnitPrice, VATRate, IFNULL(ReturnNotReStocked, 0), UserID, NOW());
  ELSE
    UPDATE tblProductAudit a SET a.ProductCode = ProductCode, a.BranchID = BranchID, a.MovementType = MovementType, a.StockLevelAdjustment = StockLevelAdjustment,
      a.OldStockLevel = OldStockLevel, a.NewStockLevel = NewStockLevel, a.Comments = Comments, a.ValueNET = ValueNET, a.ValueVAT = ValueVAT,
      a.ValueGross = ValueGross, a.Quantity = Quantity, a.Location = Location, a.JobID = JobID, a.ExpenseID = ExpenseID, a.UnitPrice = UnitPrice,
      a.VATRate = VATRate, a.ReturnNotReStocked = IFNULL(ReturnNotReStocked, 0), a.UserID = UserID
    WHERE a.ID = ID;
  END IF;
END //

-- Records how a request was handled: status, comments, by whom and when.
CREATE OR REPLACE PROCEDURE uspUpdateProductRequest(IN ID INT, IN Status CHAR(1), IN ProcessedComments VARCHAR(1024), IN UserID VARCHAR(10))
BEGIN
  IF NOT EXISTS (SELECT 1 FROM tblProductRequest r WHERE r.ID = ID) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Product request not found';
  END IF;
  UPDATE tblProductRequest r SET r.Status = Status, r.ProcessedComments = ProcessedComments, r.ProcessedBy = UserID, r.ProcessedDate = NOW(),
    r.LastUpdatedUser = UserID, r.LastUpdatedTime = NOW()
  WHERE r.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspRetrieveProductStockLevel(IN ID INT)
BEGIN
  SELECT s.ID, s.BranchID, s.ProductCode, s.LocationPriority, s.Location, s.StockLevel, s.LastUpdatedUser, s.LastUpdatedTime
  FROM tblProductStockLevel s WHERE s.ID = ID;
END //

-- ID 0 updates the product's row at that branch location when there is one, else adds it.
CREATE OR REPLACE PROCEDURE uspUpdateProductStockLevel(IN ID INT, IN BranchID INT, IN ProductCode VARCHAR(20), IN LocationPriority INT, IN Location VARCHAR(100),
  IN StockLevel DECIMAL(18,4), IN UserID VARCHAR(10))
BEGIN
  DECLARE k INT DEFAULT NULLIF(ID, 0);
  IF k IS NULL THEN
    SELECT MIN(s.ID) INTO k FROM tblProductStockLevel s WHERE s.BranchID = BranchID AND s.ProductCode = ProductCode AND s.Location <=> NULLIF(Location, '');
  END IF;
  IF k IS NULL THEN
    INSERT INTO tblProductStockLevel (BranchID, ProductCode, LocationPriority, Location, StockLevel, LastUpdatedUser, LastUpdatedTime)
    VALUES (BranchID, ProductCode, IFNULL(LocationPriority, 0), NULLIF(Location, ''), IFNULL(StockLevel, 0), UserID, NOW());
  ELSE
    UPDATE tblProductStockLevel s SET s.BranchID = BranchID, s.ProductCode = ProductCode, s.LocationPriority = IFNULL(LocationPriority, 0),
      s.Location = NULLIF(Location, ''), s.StockLevel = IFNULL(StockLevel, 0), s.LastUpdatedUser = UserID, s.LastUpdatedTime = NOW()
    WHERE s.ID = k;
  END IF;
END //

-- Makes sure the product has a row at that branch location: a new one holds no stock, an existing one is left as it is.
CREATE OR REPLACE PROCEDURE uspAddZeroProductStockLevel(IN ID INT, IN BranchID INT, IN ProductCode VARCHAR(20), IN LocationPriority INT, IN Location VARCHAR(100),
  IN UserID VARCHAR(10))
BEGIN
  IF NOT EXISTS (SELECT 1 FROM tblProductStockLevel s WHERE s.ID = ID OR (s.BranchID = BranchID AND s.ProductCode = ProductCode AND s.Location <=> NULLIF(Location, ''))) THEN
    INSERT INTO tblProductStockLevel (BranchID, ProductCode, LocationPriority, Location, StockLevel, LastUpdatedUser, LastUpdatedTime)
    VALUES (BranchID, ProductCode, IFNULL(LocationPriority, 0), NULLIF(Location, ''), 0, UserID, NOW());
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspDeleteProductStockLevel(IN ID INT)
BEGIN
  DELETE FROM tblProductStockLevel WHERE tblProductStockLevel.ID = ID;
END //

-- Links that apply to the product: each of the link's category, subcategory and product code is NULL or the one given; in sequence.
CREATE OR REPLACE PROCEDURE uspGetProductLinks(IN CategoryID VARCHAR(10), IN SubCategoryID VARCHAR(10), IN ProductCode VARCHAR(20), IN ActiveOnly TINYINT(1))
BEGIN
  SELECT l.ID, l.Type, l.Status, l.Sequence, l.ProductCategoryID, l.ProductSubCategoryID, l.ProductCode, l.LastUpdatedUser, l.LastUpdatedTime, l.LinkedProductCode,
    l.DefaultQuantity
  FROM tblProductLink l
  WHERE (l.ProductCategoryID IS NULL OR l.ProductCategoryID = CategoryID) AND (l.ProductSubCategoryID IS NULL OR l.ProductSubCategoryID = SubCategoryID)
    AND (l.ProductCode IS NULL OR l.ProductCode = ProductCode) AND (IFNULL(ActiveOnly, 0) = 0 OR l.Status = 'Active')
  ORDER BY l.Sequence, l.ID;
END //

-- The linked products as grid rows: price in the default currency (parameter 10047 DEFAULT) else the first one held, VAT rate from
-- VATRateType (0/S standard, 1/R reduced, else none), stock held at the branch.
CREATE OR REPLACE PROCEDURE uspReadLinkedProductDetails2(IN BranchID INT, IN CategoryID VARCHAR(10), IN SubCategoryID VARCHAR(10), IN ProductCode VARCHAR(20),
  IN ActiveOnly TINYINT(1))
BEGIN
  DECLARE cur CHAR(3) DEFAULT (SELECT MIN(c.ID) FROM tblParameters c WHERE c.Code = 10047 AND c.SubID = 'DEFAULT');
  DECLARE sr DECIMAL(9,4);
  DECLARE rr DECIMAL(9,4);
  SELECT v.StandardRate, v.ReducedRate INTO sr, rr FROM tblVATRates v WHERE v.EffectiveDate <= CURDATE() ORDER BY v.EffectiveDate DESC LIMIT 1;
  SELECT p.ProductCode, p.ShortDescription, p.LongDescription, p.Size, IFNULL(pr.SellingPrice, 0) AS SellingPrice, IFNULL(pr.SellingPrice, 0) AS ClientPrice,
    IFNULL(pr.MinimumCharge, 0) AS MinimumCharge,
    CAST(CASE WHEN p.VATRateType IN ('0', 'S') THEN IFNULL(sr, 0) WHEN p.VATRateType IN ('1', 'R') THEN IFNULL(rr, 0) ELSE 0 END AS DECIMAL(9,4)) AS VATRate,
    p.StockItem, p.Chargeable, IFNULL(pr.ISOCurrencyCode, cur) AS ISOCurrencyCode, l.DefaultQuantity,
    CAST(IFNULL((SELECT SUM(s.StockLevel) FROM tblProductStockLevel s WHERE s.ProductCode = p.ProductCode AND s.BranchID = BranchID), 0) AS DECIMAL(18,4)) AS StockLevel,
    p.CategoryID AS ProductCategoryID, p.SubCategoryID AS ProductSubCategoryID, BranchID AS StockBranchID,
    pr.TaxIncludedInSellingPrice, p.AlternativeID, p.Manufacturer, l.ID AS LinkID, l.Sequence
  FROM tblProductLink l JOIN tblProduct p ON p.ProductCode = l.LinkedProductCode
  LEFT JOIN (SELECT x.*, ROW_NUMBER() OVER (PARTITION BY x.ProductCode ORDER BY x.ISOCurrencyCode <=> cur DESC, x.ISOCurrencyCode) AS n FROM tblProductPrice x) pr
    ON pr.ProductCode = p.ProductCode AND pr.n = 1
  WHERE (l.ProductCategoryID IS NULL OR l.ProductCategoryID = CategoryID) AND (l.ProductSubCategoryID IS NULL OR l.ProductSubCategoryID = SubCategoryID)
    AND (l.ProductCode IS NULL OR l.ProductCode = ProductCode) AND (IFNULL(ActiveOnly, 0) = 0 OR (l.Status = 'Active' AND p.Status = 'Active'))
  ORDER BY l.Sequence, l.ID;
END //
DELIMITER ;
