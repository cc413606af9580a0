DELIMITER //
-- Property record: columns 0..39 in the order _Property.GetDetails reads them.
CREATE OR REPLACE PROCEDURE uspReadProperty(IN ID INT)
BEGIN
  SELECT p.Status, p.BranchID, p.BuildingType, p.NickName, p.Description, p.MarketingDescription, p.Size, p.AddressLine1, p.AddressLine2,
    p.AddressLine3, p.AddressLine4, p.AddressLine5, p.Postcode, p.Latitude, p.Longtitude, p.Notes, p.AccessInformation, p.YearBuilt, p.Garages,
    p.ParkingSpaces, p.SmokeAlarms, p.HouseAlarm, p.LandlordID, p.CurrentValue, p.ValuationDate, p.ValuationNotes, p.PurchaseType, p.PurchasePrice,
    p.PurchaseDate, p.PurchaseNotes, p.SalePrice, p.SaleDate, p.SaleNotes, p.LeaseStart, p.LeaseEnd, p.LeaseNotes, p.TemplateType,
    p.LastUpdatedTime, p.LastUpdatedUser, p.ParentID
  FROM tblProperty p WHERE p.ID = ID;
END //

-- Adds the property (ID 0 or unknown) or updates it; notes and the lock are kept. OutID returns the ID.
CREATE OR REPLACE PROCEDURE uspUpdateProperty(IN ID INT, IN ParentID INT, IN Status VARCHAR(10), IN BranchID INT, IN BuildingType VARCHAR(25),
  IN NickName VARCHAR(250), IN Description VARCHAR(2048), IN MarketingDescription VARCHAR(2048), IN Size VARCHAR(250), IN AddressLine1 VARCHAR(30),
  IN AddressLine2 VARCHAR(30), IN AddressLine3 VARCHAR(30), IN AddressLine4 VARCHAR(30), IN AddressLine5 VARCHAR(30), IN Postcode VARCHAR(8),
  IN Latitude DECIMAL(9,6), IN Longtitude DECIMAL(9,6), IN AccessInformation VARCHAR(2048), IN YearBuilt INT, IN Garages SMALLINT,
  IN ParkingSpaces SMALLINT, IN SmokeAlarms SMALLINT, IN HouseAlarm TINYINT(1), IN LandlordID VARCHAR(10), IN CurrentValue DECIMAL(19,4),
  IN ValuationDate DATETIME, IN ValuationNotes VARCHAR(2048), IN PurchaseType VARCHAR(20), IN PurchasePrice DECIMAL(19,4), IN PurchaseDate DATETIME,
  IN PurchaseNotes VARCHAR(2048), IN SalePrice DECIMAL(19,4), IN SaleDate DATETIME, IN SaleNotes VARCHAR(2048), IN LeaseStart DATETIME,
  IN LeaseEnd DATETIME, IN LeaseNotes VARCHAR(2048), IN TemplateType CHAR(1), IN UserID VARCHAR(50), OUT OutID INT)
BEGIN
  IF EXISTS (SELECT 1 FROM tblProperty p WHERE p.ID = ID) THEN
    UPDATE tblProperty p SET p.ParentID = ParentID, p.Status = Status, p.BranchID = BranchID, p.BuildingType = BuildingType, p.NickName = NickName,
      p.Description = Description, p.MarketingDescription = MarketingDescription, p.Size = Size, p.AddressLine1 = AddressLine1,
      p.AddressLine2 = AddressLine2, p.AddressLine3 = AddressLine3, p.AddressLine4 = AddressLine4, p.AddressLine5 = AddressLine5,
      p.Postcode = Postcode, p.Latitude = Latitude, p.Longtitude = Longtitude, p.AccessInformation = AccessInformation, p.YearBuilt = YearBuilt,
      p.Garages = Garages, p.ParkingSpaces = ParkingSpaces, p.SmokeAlarms = SmokeAlarms, p.HouseAlarm = IFNULL(HouseAlarm, 0),
      p.LandlordID = LandlordID, p.CurrentValue = CurrentValue, p.ValuationDate = ValuationDate, p.ValuationNotes = ValuationNotes,
      p.PurchaseType = PurchaseType, p.PurchasePrice = PurchasePrice, p.PurchaseDate = PurchaseDate, p.PurchaseNotes = PurchaseNotes,
      p.SalePrice = SalePrice, p.SaleDate = SaleDate, p.SaleNotes = SaleNotes, p.LeaseStart = LeaseStart, p.LeaseEnd = LeaseEnd,
      p.LeaseNotes = LeaseNotes, p.TemplateType = TemplateType, p.LastUpdatedTime = NOW(), p.LastUpdatedUser = UserID
    WHERE p.ID = ID;
    SET OutID = ID;
  ELSE
    INSERT INTO tblProperty (ParentID, Status, BranchID, BuildingType, NickName, Description, MarketingDescription, Size, AddressLine1, AddressLine2,
      AddressLine3, AddressLine4, AddressLine5, Postcode, Latitude, Longtitude, AccessInformation, YearBuilt, Garages, ParkingSpaces, SmokeAlarms,
      HouseAlarm, LandlordID, CurrentValue, ValuationDate, ValuationNotes, PurchaseType, PurchasePrice, PurchaseDate, PurchaseNotes, SalePrice,
      SaleDate, SaleNotes, LeaseStart, LeaseEnd, LeaseNotes, TemplateType, LastUpdatedTime, LastUpdatedUser)
    VALUES (ParentID, Status, BranchID, BuildingType, NickName, Description, MarketingDescription, Size, AddressLine1, AddressLine2,
      AddressLine3, AddressLine4, AddressLine5, Postcode, Latitude, Longtitude, AccessInformation, YearBuilt, Garages, ParkingSpaces, SmokeAlarms,
      IFNULL(HouseAlarm, 0), LandlordID, CurrentValue, ValuationDate, ValuationNotes, PurchaseType, PurchasePrice, PurchaseDate, PurchaseNotes, SalePrice,
      SaleDate, SaleNotes, LeaseStart, LeaseEnd, LeaseNotes, TemplateType, NOW(), UserID);
    SET OutID = LAST_INSERT_ID();
  END IF;
END //

-- A new property from this one with its rooms and letting terms; the landlord and the active tenancies (with their tenants) only when asked.
CREATE OR REPLACE PROCEDURE uspCopyProperty(IN PropertyID INT, IN UserID VARCHAR(50), IN SameLandlord TINYINT(1), IN SameTenant TINYINT(1),
  OUT NextPropertyID INT)
BEGIN
  DECLARE done INT DEFAULT 0;
  DECLARE oldID, newID INT;
  DECLARE cur CURSOR FOR SELECT t.ID FROM tblTenancyDetails t WHERE t.PropertyID = PropertyID AND t.Status = 'Active';
  DECLARE CONTINUE HANDLER FOR NOT FOUND SET done = 1;
  SET NextPropertyID = 0;
  IF EXISTS (SELECT 1 FROM tblProperty p WHERE p.ID = PropertyID) THEN
    INSERT INTO tblProperty (ParentID, Status, BranchID, BuildingType, NickName, Description, MarketingDescription, Size, AddressLine1, AddressLine2,
      AddressLine3, AddressLine4, AddressLine5, Postcode, Latitude, Longtitude, AccessInformation, YearBuilt, Garages, ParkingSpaces, SmokeAlarms,
      HouseAlarm, LandlordID, TemplateType, LastUpdatedTime, LastUpdatedUser)
    SELECT p.ParentID, p.Status, p.BranchID, p.BuildingType, p.NickName, p.Description, p.MarketingDescription, p.Size, p.AddressLine1, p.AddressLine2,
      p.AddressLine3, p.AddressLine4, p.AddressLine5, p.Postcode, p.Latitude, p.Longtitude, p.AccessInformation, p.YearBuilt, p.Garages,
      p.ParkingSpaces, p.SmokeAlarms, p.HouseAlarm, IF(SameLandlord = 1, p.LandlordID, NULL), p.TemplateType, NOW(), UserID
    FROM tblProperty p WHERE p.ID = PropertyID;
    SET NextPropertyID = LAST_INSERT_ID();
    INSERT INTO tblPropertyRoom (PropertyID, Sequence, Title, Type, MarketingDescription, Notes, Length, Width, Height, Habitable, Communal,
      LastUpdatedTime, LastUpdatedUser)
    SELECT NextPropertyID, r.Sequence, r.Title, r.Type, r.MarketingDescription, r.Notes, r.Length, r.Width, r.Height, r.Habitable, r.Communal, NOW(), UserID
    FROM tblPropertyRoom r WHERE r.PropertyID = PropertyID ORDER BY r.Sequence, r.ID;
    INSERT INTO tblTenancyRequirements (PropertyID, FurnishedStatus, Rent, RentRecurrenceInfo, Deposit, DepositNotes, PetsAllowed, PetsAllowedNotes,
      BenefitsAllowed, SmokingAllowed, AvailableFrom, Notes, LastUpdatedTime, LastUpdatedUser)
    SELECT NextPropertyID, q.FurnishedStatus, q.Rent, q.RentRecurrenceInfo, q.Deposit, q.DepositNotes, q.PetsAllowed, q.PetsAllowedNotes,
      q.BenefitsAllowed, q.SmokingAllowed, q.AvailableFrom, q.Notes, NOW(), UserID
    FROM tblTenancyRequirements q WHERE q.PropertyID = PropertyID;
    IF SameTenant = 1 THEN
      OPEN cur;
      l: LOOP
        FETCH cur INTO oldID;
        IF done THEN LEAVE l; END IF;
        INSERT INTO tblTenancyDetails (PropertyID, Status, TenancyType, StartDate, EndDate, Rent, RentRecurrenceInfo, PaymentReference, Notes,
          TenancyRent, TenancyRecurrenceInfo, LastUpdatedTime, LastUpdatedUser)
        SELECT NextPropertyID, t.Status, t.TenancyType, t.StartDate, t.EndDate, t.Rent, t.RentRecurrenceInfo, t.PaymentReference, t.Notes,
          t.TenancyRent, t.TenancyRecurrenceInfo, NOW(), UserID
        FROM tblTenancyDetails t WHERE t.ID = oldID;
        SET newID = LAST_INSERT_ID();
        INSERT INTO tblTenancyTenants (TenancyDetailsID, TenantID, LastUpdatedTime, LastUpdatedUser)
        SELECT newID, x.TenantID, NOW(), UserID FROM tblTenancyTenants x WHERE x.TenancyDetailsID = oldID;
      END LOOP;
      CLOSE cur;
    END IF;
  END IF;
END //

-- Refused while ledger entries or jobs name the property; otherwise removes it with everything attached and keeps the
-- reason as a history line against the landlord.
CREATE OR REPLACE PROCEDURE uspDeleteProperty(IN ID INT, IN DeleteComments TEXT, IN UserID VARCHAR(50))
BEGIN
  DECLARE landlord VARCHAR(10);
  DECLARE pname VARCHAR(255);
  IF EXISTS (SELECT 1 FROM tblIncome i WHERE i.PropertyID = ID) OR EXISTS (SELECT 1 FROM tblExpense e WHERE e.PropertyID = ID)
    OR EXISTS (SELECT 1 FROM tblJobHeader j WHERE j.PropertyID = ID AND IFNULL(j.Deleted, 0) = 0) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'The property has income, expense or job entries and cannot be deleted';
  END IF;
  IF EXISTS (SELECT 1 FROM tblProperty c WHERE c.ParentID = ID) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'The property has linked properties and cannot be deleted';
  END IF;
  SELECT p.LandlordID, IFNULL(NULLIF(p.NickName, ''), p.AddressLine1) INTO landlord, pname FROM tblProperty p WHERE p.ID = ID;
  DELETE x FROM tblTenancyTenants x JOIN tblTenancyDetails t ON t.ID = x.TenancyDetailsID WHERE t.PropertyID = ID;
  DELETE t FROM tblTenancyDetails t WHERE t.PropertyID = ID;
  DELETE q FROM tblTenancyRequirements q WHERE q.PropertyID = ID;
  DELETE i FROM tblPropertyImage i WHERE i.PropertyID = ID;
  DELETE v FROM tblPropertyInventory v WHERE v.PropertyID = ID;
  DELETE r FROM tblPropertyRoom r WHERE r.PropertyID = ID;
  DELETE k FROM tblTask k WHERE k.Type = 'P' AND k.LinkedReference = CAST(ID AS CHAR);
  DELETE p FROM tblProperty p WHERE p.ID = ID;
  IF ROW_COUNT() > 0 THEN
    INSERT INTO tblHistory (OrgID, HistoryUserID, Narrative, TypeofEntry, LastUpdatedUser)
    VALUES (landlord, UserID, CONCAT('Property ', ID, ' ', IFNULL(pname, ''), ' deleted. ', IFNULL(DeleteComments, '')), 'P', UserID);
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspGetPropertyNotes(IN ID INT)
BEGIN
  SELECT p.Notes FROM tblProperty p WHERE p.ID = ID;
END //

-- Adds the note as a new line after the existing notes.
CREATE OR REPLACE PROCEDURE uspAppendPropertyNotes(IN PropertyID INT, IN NewNote VARCHAR(1024))
BEGIN
  UPDATE tblProperty p SET p.Notes = IF(IFNULL(p.Notes, '') = '', NewNote, CONCAT(p.Notes, '\r\n', NewNote)) WHERE p.ID = PropertyID;
END //

CREATE OR REPLACE PROCEDURE uspGetPropertyTenancies(IN PropertyID INT)
BEGIN
  SELECT t.ID, t.Status, t.TenancyType,
    (SELECT GROUP_CONCAT(IFNULL(o.Name, x.TenantID) ORDER BY o.Name SEPARATOR ', ') FROM tblTenancyTenants x
     LEFT JOIN tblOrganisation o ON o.ID = x.TenantID WHERE x.TenancyDetailsID = t.ID) AS TenantNames, t.StartDate, t.EndDate
  FROM tblTenancyDetails t WHERE t.PropertyID = PropertyID ORDER BY t.StartDate DESC, t.ID DESC;
END //

-- Rooms: the list in sequence order, one room, add/update (a new room without a sequence goes last) and delete.
CREATE OR REPLACE PROCEDURE uspGetPropertyRoomList(IN PropertyID INT)
BEGIN
  SELECT r.ID, r.Sequence, r.Title FROM tblPropertyRoom r WHERE r.PropertyID = PropertyID ORDER BY r.Sequence, r.ID;
END //

CREATE OR REPLACE PROCEDURE uspGetPropertyRoom(IN ID INT)
BEGIN
  SELECT r.ID, r.PropertyID, r.Sequence, r.Title, r.Type, r.MarketingDescription, r.Notes, r.Length, r.Width, r.Height, r.Habitable, r.Communal
  FROM tblPropertyRoom r WHERE r.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspUpdatePropertyRoom(IN ID INT, IN PropertyID INT, IN Sequence INT, IN Title VARCHAR(250), IN Type VARCHAR(25),
  IN MarketingDescription VARCHAR(4000), IN Notes TEXT, IN Length DECIMAL(7,4), IN Width DECIMAL(7,4), IN Height DECIMAL(7,4),
  IN Habitable TINYINT(1), IN Communal TINYINT(1), IN UserID VARCHAR(50), OUT OutID INT)
BEGIN
  IF EXISTS (SELECT 1 FROM tblPropertyRoom r WHERE r.ID = ID) THEN
    UPDATE tblPropertyRoom r SET r.PropertyID = PropertyID, r.Sequence = IFNULL(Sequence, r.Sequence), r.Title = Title, r.Type = Type,
      r.MarketingDescription = MarketingDescription, r.Notes = Notes, r.Length = Length, r.Width = Width, r.Height = Height,
      r.Habitable = IFNULL(Habitable, 0), r.Communal = IFNULL(Communal, 0), r.LastUpdatedTime = NOW(), r.LastUpdatedUser = UserID
    WHERE r.ID = ID;
    SET OutID = ID;
  ELSE
    IF IFNULL(Sequence, 0) = 0 THEN
      SELECT IFNULL(MAX(r.Sequence), 0) + 1 INTO Sequence FROM tblPropertyRoom r WHERE r.PropertyID = PropertyID;
    END IF;
    INSERT INTO tblPropertyRoom (PropertyID, Sequence, Title, Type, MarketingDescription, Notes, Length, Width, Height, Habitable, Communal,
      LastUpdatedTime, LastUpdatedUser)
    VALUES (PropertyID, Sequence, Title, Type, MarketingDescription, Notes, Length, Width, Height, IFNULL(Habitable, 0), IFNULL(Communal, 0), NOW(), UserID);
    SET OutID = LAST_INSERT_ID();
  END IF;
END //

-- The room's photos go with it; inventory in the room stays at the property.
CREATE OR REPLACE PROCEDURE uspDeletePropertyRoom(IN ID INT, IN PropertyID INT)
BEGIN
  DELETE i FROM tblPropertyImage i WHERE i.RoomID = ID AND i.PropertyID = PropertyID;
  UPDATE tblPropertyInventory v SET v.RoomID = NULL WHERE v.RoomID = ID AND v.PropertyID = PropertyID;
  DELETE r FROM tblPropertyRoom r WHERE r.ID = ID AND r.PropertyID = PropertyID;
END //

CREATE OR REPLACE PROCEDURE uspUpdatePropertyImage(IN ID INT, IN PropertyID INT, IN TenancyID INT, IN RoomID INT, IN InventoryID INT, IN Type CHAR(1),
  IN Title VARCHAR(100), IN Description VARCHAR(250), IN Filename VARCHAR(250), IN Sequence INT, IN DateAdded DATETIME, IN UserID VARCHAR(50),
  OUT OutID INT)
BEGIN
  IF EXISTS (SELECT 1 FROM tblPropertyImage i WHERE i.ID = ID) THEN
    UPDATE tblPropertyImage i SET i.PropertyID = PropertyID, i.TenancyID = TenancyID, i.RoomID = RoomID, i.InventoryID = InventoryID, i.Type = Type,
      i.Title = Title, i.Description = Description, i.Filename = Filename, i.Sequence = IFNULL(Sequence, 0), i.DateAdded = DateAdded,
      i.LastUpdatedTime = NOW(), i.LastUpdatedUser = UserID
    WHERE i.ID = ID;
    SET OutID = ID;
  ELSE
    INSERT INTO tblPropertyImage (PropertyID, TenancyID, RoomID, InventoryID, Type, Title, Description, Filename, Sequence, DateAdded,
      LastUpdatedTime, LastUpdatedUser)
    VALUES (PropertyID, TenancyID, RoomID, InventoryID, Type, Title, Description, Filename, IFNULL(Sequence, 0), IFNULL(DateAdded, NOW()), NOW(), UserID);
    SET OutID = LAST_INSERT_ID();
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspDeletePropertyImage(IN ID INT)
BEGIN
  DELETE i FROM tblPropertyImage i WHERE i.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspUpdateInventoryList(IN ID INT, IN PropertyID INT, IN TenancyID INT, IN RoomID INT, IN EquipmentID VARCHAR(20),
  OUT OutID INT)
BEGIN
  IF EXISTS (SELECT 1 FROM tblPropertyInventory v WHERE v.ID = ID) THEN
    UPDATE tblPropertyInventory v SET v.PropertyID = PropertyID, v.TenancyID = TenancyID, v.RoomID = RoomID, v.EquipmentID = EquipmentID
    WHERE v.ID = ID;
    SET OutID = ID;
  ELSE
    INSERT INTO tblPropertyInventory (PropertyID, TenancyID, RoomID, EquipmentID) VALUES (PropertyID, TenancyID, RoomID, EquipmentID);
    SET OutID = LAST_INSERT_ID();
  END IF;
END //

-- The item's photos go with it.
CREATE OR REPLACE PROCEDURE uspDeleteInventoryList(IN ID INT)
BEGIN
  DELETE i FROM tblPropertyImage i WHERE i.InventoryID = ID;
  DELETE v FROM tblPropertyInventory v WHERE v.ID = ID;
END //

-- Key dates due within DueinDays (or already past) of active properties (PropertyID 0 = all): the lease end, the end of each
-- active tenancy (named by its tenants) and the next test of equipment in the inventory. DueDays counts from today.
CREATE OR REPLACE PROCEDURE uspGetPropertyKeyDates(IN PropertyID INT, IN DueinDays INT)
BEGIN
  SELECT k.PropertyID, k.PropertyName, k.SourceTable, k.ID, k.EntityName, k.KeyDateDescription, k.KeyDate,
    CAST(DATEDIFF(k.KeyDate, CURDATE()) AS INT) AS DueDays
  FROM (
    SELECT p.ID AS PropertyID, IFNULL(NULLIF(p.NickName, ''), p.AddressLine1) AS PropertyName, 'tblProperty' AS SourceTable, p.ID,
      'Property Lease' AS EntityName, 'End' AS KeyDateDescription, p.LeaseEnd AS KeyDate
    FROM tblProperty p WHERE p.Status = 'Active' AND p.LeaseEnd IS NOT NULL
    UNION ALL
    SELECT p.ID, IFNULL(NULLIF(p.NickName, ''), p.AddressLine1), 'tblTenancyDetails', t.ID,
      IFNULL((SELECT GROUP_CONCAT(IFNULL(o.Name, x.TenantID) ORDER BY o.Name SEPARATOR ', ') FROM tblTenancyTenants x
        LEFT JOIN tblOrganisation o ON o.ID = x.TenantID WHERE x.TenancyDetailsID = t.ID), 'Tenancy'), 'Tenancy End', t.EndDate
    FROM tblTenancyDetails t JOIN tblProperty p ON p.ID = t.PropertyID
    WHERE p.Status = 'Active' AND t.Status = 'Active' AND t.EndDate IS NOT NULL
    UNION ALL
    SELECT p.ID, IFNULL(NULLIF(p.NickName, ''), p.AddressLine1), 'tblPropertyInventory', v.ID, IFNULL(NULLIF(CONCAT_WS(' ', e.Make, e.Model), ''), e.ID),
      'Test Due', e.DateTestDue
    FROM tblPropertyInventory v JOIN tblEquipment e ON e.ID = v.EquipmentID JOIN tblProperty p ON p.ID = v.PropertyID
    WHERE p.Status = 'Active' AND e.DateTestDue IS NOT NULL
      AND v.ID = (SELECT MIN(w.ID) FROM tblPropertyInventory w WHERE w.PropertyID = v.PropertyID AND w.EquipmentID = v.EquipmentID)) k
  WHERE (IFNULL(PropertyID, 0) = 0 OR k.PropertyID = PropertyID) AND k.KeyDate < CURDATE() + INTERVAL IFNULL(DueinDays, 0) DAY
  ORDER BY k.KeyDate, k.PropertyID;
END //

-- The batch's four property checks (BranchID 0 = every branch). Columns 0..12 are the property as uspGetPropertyList lists it
-- (3 = the name), then each check's own columns.
CREATE OR REPLACE PROCEDURE uspGetPropertiesWithoutTenancies(IN BranchID INT)
BEGIN
  SELECT p.ID, p.BranchID, p.Status, IFNULL(NULLIF(p.NickName, ''), p.AddressLine1) AS NickName, p.BuildingType, p.AddressLine1, p.AddressLine2,
    p.AddressLine3, p.AddressLine4, p.AddressLine5, p.Postcode, p.ParentID, p.LandlordID
  FROM tblProperty p
  WHERE p.Status = 'Active' AND (IFNULL(BranchID, 0) = 0 OR p.BranchID = BranchID)
    AND NOT EXISTS (SELECT 1 FROM tblProperty c WHERE c.ParentID = p.ID)
    AND NOT EXISTS (SELECT 1 FROM tblTenancyDetails t WHERE t.PropertyID = p.ID AND t.Status = 'Active')
  ORDER BY p.ID;
END //

CREATE OR REPLACE PROCEDURE uspGetPropertiesWithMultipleTenancies(IN BranchID INT)
BEGIN
  SELECT p.ID, p.BranchID, p.Status, IFNULL(NULLIF(p.NickName, ''), p.AddressLine1) AS NickName, p.BuildingType, p.AddressLine1, p.AddressLine2,
    p.AddressLine3, p.AddressLine4, p.AddressLine5, p.Postcode, p.ParentID, p.LandlordID, COUNT(*) AS ActiveTenancies
  FROM tblProperty p JOIN tblTenancyDetails t ON t.PropertyID = p.ID AND t.Status = 'Active'
  WHERE IFNULL(BranchID, 0) = 0 OR p.BranchID = BranchID
  GROUP BY p.ID HAVING COUNT(*) > 1 ORDER BY p.ID;
END //

CREATE OR REPLACE PROCEDURE uspGetPropertiesInactiveWithTenancies(IN BranchID INT)
BEGIN
  SELECT p.ID, p.BranchID, p.Status, IFNULL(NULLIF(p.NickName, ''), p.AddressLine1) AS NickName, p.BuildingType, p.AddressLine1, p.AddressLine2,
    p.AddressLine3, p.AddressLine4, p.AddressLine5, p.Postcode, p.ParentID, p.LandlordID, t.StartDate, t.EndDate, t.ID AS TenancyID, t.Status AS TenancyStatus
  FROM tblProperty p JOIN tblTenancyDetails t ON t.PropertyID = p.ID AND t.Status = 'Active'
  WHERE IFNULL(p.Status, '') <> 'Active' AND (IFNULL(BranchID, 0) = 0 OR p.BranchID = BranchID)
  ORDER BY p.ID, t.ID;
END //

CREATE OR REPLACE PROCEDURE uspGetTenanciesWithoutTenants(IN BranchID INT)
BEGIN
  SELECT p.ID, p.BranchID, p.Status, IFNULL(NULLIF(p.NickName, ''), p.AddressLine1) AS NickName, p.BuildingType, p.AddressLine1, p.AddressLine2,
    p.AddressLine3, p.AddressLine4, p.AddressLine5, p.Postcode, p.ParentID, p.LandlordID, t.StartDate, t.EndDate, t.ID AS TenancyID, t.Status AS TenancyStatus
  FROM tblTenancyDetails t JOIN tblProperty p ON p.ID = t.PropertyID
  WHERE t.Status = 'Active' AND (IFNULL(BranchID, 0) = 0 OR p.BranchID = BranchID)
    AND NOT EXISTS (SELECT 1 FROM tblTenancyTenants x WHERE x.TenancyDetailsID = t.ID)
  ORDER BY p.ID, t.ID;
END //
DELIMITER ;
