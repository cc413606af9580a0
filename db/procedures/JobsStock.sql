DELIMITER //
-- Takes up to NoOfUnits of a stock item from the branch's locations (the one given, else in LocationPriority order) and records the movement;
-- a service item is allocated in full without touching stock. UnitsAllocated is what was taken, NewStockBalance the branch's stock after it.
CREATE OR REPLACE PROCEDURE uspAllocateStock(IN MovementType VARCHAR(10), IN ClientID VARCHAR(10), IN BranchID INT, IN ProductCode VARCHAR(20),
  IN NoOfUnits DECIMAL(18,4), IN Comments VARCHAR(254), IN UserID VARCHAR(10), IN StockItem TINYINT(1), IN ISOCurrencyCode CHAR(3), IN ValueNET DECIMAL(19,4),
  IN ValueVAT DECIMAL(19,4), IN ValueGross DECIMAL(19,4), IN UnitPrice DECIMAL(19,4), IN VATRate DECIMAL(9,4), IN Location VARCHAR(100), IN JobID INT,
  IN ExpenseID INT, OUT UnitsAllocated DECIMAL(18,2), OUT NewStockBalance DECIMAL(18,2))
BEGIN
  DECLARE old, wanted, left_, held DECIMAL(18,4) DEFAULT 0;
  DECLARE rowID INT;
  DECLARE done TINYINT(1) DEFAULT 0;
  DECLARE c CURSOR FOR SELECT s.ID, s.StockLevel FROM tblProductStockLevel s
    WHERE s.BranchID = BranchID AND s.ProductCode = ProductCode AND (Location IS NULL OR s.Location = Location) AND s.StockLevel > 0 ORDER BY s.LocationPriority, s.ID;
  DECLARE CONTINUE HANDLER FOR NOT FOUND SET done = 1;
  SELECT IFNULL(SUM(s.StockLevel), 0) INTO old FROM tblProductStockLevel s WHERE s.BranchID = BranchID AND s.ProductCode = ProductCode;
  SET wanted = GREATEST(IFNULL(NoOfUnits, 0), 0), left_ = wanted;
  IF IFNULL(StockItem, 0) = 1 THEN
    OPEN c;
    take: LOOP
      FETCH c INTO rowID, held;
      IF done = 1 OR left_ <= 0 THEN LEAVE take; END IF;
      UPDATE tblProductStockLevel s SET s.StockLevel = s.StockLevel - LEAST(held, left_), s.LastUpdatedUser = UserID, s.LastUpdatedTime = NOW() WHERE s.ID = rowID;
      SET left_ = left_ - LEAST(held, left_);
    END LOOP;
    CLOSE c;
  ELSE
    SET left_ = 0;
  END IF;
  SET UnitsAllocated = wanted - left_, NewStockBalance = old - IF(IFNULL(StockItem, 0) = 1, wanted - left_, 0);
  INSERT INTO tblProductAudit (ProductCode, BranchID, MovementType, StockLevelAdjustment, OldStockLevel, NewStockLevel, Comments, ValueNET, ValueVAT, ValueGross,
    Quantity, Location, JobID, ExpenseID, UnitPrice, VATRate, ReturnNotReStocked, UserID, TimeStamp)
  VALUES (ProductCode, BranchID, MovementType, NewStockBalance - old, old, NewStockBalance, Comments, ValueNET, ValueVAT, ValueGross, UnitsAllocated, Location,
    JobID, ExpenseID, UnitPrice, VATRate, 0, UserID, NOW());
END //

-- Puts NoOfUnits of a stock item back at the location given (else the branch's first location, added when there is none) and records the movement;
-- 'Void-NR' (or no units) records a return that is not restocked. NewStockBalance is the branch's stock after it.
CREATE OR REPLACE PROCEDURE uspReturnStock(IN MovementType VARCHAR(10), IN ClientID VARCHAR(10), IN BranchID INT, IN ProductCode VARCHAR(20),
  IN NoOfUnits DECIMAL(18,4), IN Location VARCHAR(100), IN Comments VARCHAR(254), IN UserID VARCHAR(10), IN StockItem TINYINT(1), IN ValueNET DECIMAL(19,4),
  IN ValueVAT DECIMAL(19,4), IN ValueGross DECIMAL(19,4), IN UnitPrice DECIMAL(19,4), IN VATRate DECIMAL(9,4), IN JobID INT, IN ExpenseID INT,
  OUT UnitsReturned DECIMAL(18,2), OUT NewStockBalance DECIMAL(18,2))
BEGIN
  DECLARE old, units DECIMAL(18,4) DEFAULT 0;
  DECLARE rowID INT DEFAULT NULL;
  DECLARE restock TINYINT(1) DEFAULT IFNULL(StockItem, 0) = 1 AND IFNULL(MovementType, '') <> 'Void-NR' AND IFNULL(NoOfUnits, 0) > 0;
  SELECT IFNULL(SUM(s.StockLevel), 0) INTO old FROM tblProductStockLevel s WHERE s.BranchID = BranchID AND s.ProductCode = ProductCode;
  SET units = GREATEST(IFNULL(NoOfUnits, 0), 0);
  IF restock THEN
    SELECT s.ID INTO rowID FROM tblProductStockLevel s WHERE s.BranchID = BranchID AND s.ProductCode = ProductCode AND (Location IS NULL OR s.Location = Location)
      ORDER BY s.LocationPriority, s.ID LIMIT 1;
    IF rowID IS NULL THEN
      INSERT INTO tblProductStockLevel (BranchID, ProductCode, LocationPriority, Location, StockLevel, LastUpdatedUser, LastUpdatedTime)
      VALUES (BranchID, ProductCode, 0, Location, units, UserID, NOW());
    ELSE
      UPDATE tblProductStockLevel s SET s.StockLevel = s.StockLevel + units, s.LastUpdatedUser = UserID, s.LastUpdatedTime = NOW() WHERE s.ID = rowID;
    END IF;
  END IF;
  SET UnitsReturned = units, NewStockBalance = old + IF(restock, units, 0);
  INSERT INTO tblProductAudit (ProductCode, BranchID, MovementType, StockLevelAdjustment, OldStockLevel, NewStockLevel, Comments, ValueNET, ValueVAT, ValueGross,
    Quantity, Location, JobID, ExpenseID, UnitPrice, VATRate, ReturnNotReStocked, UserID, TimeStamp)
  VALUES (ProductCode, BranchID, MovementType, NewStockBalance - old, old, NewStockBalance, Comments, ValueNET, ValueVAT, ValueGross, units, Location,
    JobID, ExpenseID, UnitPrice, VATRate, NOT restock, UserID, NOW());
END //
DELIMITER ;
