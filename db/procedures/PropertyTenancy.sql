DELIMITER //
-- Tenancies (an active tenancy has Status 'Active'), their tenants and a property's letting terms.
CREATE OR REPLACE PROCEDURE uspReadTenancy(IN ID INT)
BEGIN
  SELECT t.ID, t.PropertyID, t.Status, t.TenancyType, p.BranchID, t.StartDate, t.EndDate, t.Rent, t.RentRecurrenceInfo, t.DepositReceived,
    t.DepositNotes, t.DateDepositProtected, t.DepositReturned, t.PaymentReference, t.Notes, t.LastPaymentRecordDate, t.LastUpdatedTime,
    t.LastUpdatedUser, t.TenancyRent, t.TenancyRecurrenceInfo
  FROM tblTenancyDetails t LEFT JOIN tblProperty p ON p.ID = t.PropertyID WHERE t.ID = ID;
END //

-- Adds the tenancy (ID 0 or unknown) or updates it; OutID returns the ID.
CREATE OR REPLACE PROCEDURE uspUpdateTenancyDetails(IN ID INT, IN PropertyID INT, IN Status VARCHAR(30), IN TenancyType VARCHAR(30),
  IN StartDate DATETIME, IN EndDate DATETIME, IN Rent DECIMAL(19,4), IN RentRecurrenceInfo VARCHAR(1024), IN DepositReceived DECIMAL(19,4),
  IN DepositNotes VARCHAR(2048), IN DepositReturned DECIMAL(19,4), IN DateDepositProtected DATETIME, IN PaymentReference VARCHAR(50),
  IN Notes VARCHAR(2048), IN LastPaymentRecordDate DATETIME, IN TenancyRent DECIMAL(19,4), IN TenancyRecurrenceInfo VARCHAR(1024),
  IN UserID VARCHAR(50), OUT OutID INT)
BEGIN
  IF EXISTS (SELECT 1 FROM tblTenancyDetails t WHERE t.ID = ID) THEN
    UPDATE tblTenancyDetails t SET t.PropertyID = PropertyID, t.Status = Status, t.TenancyType = TenancyType, t.StartDate = StartDate,
      t.EndDate = EndDate, t.Rent = IFNULL(Rent, 0), t.RentRecurrenceInfo = RentRecurrenceInfo, t.DepositReceived = IFNULL(DepositReceived, 0),
      t.DepositNotes = DepositNotes, t.DepositReturned = IFNULL(DepositReturned, 0), t.DateDepositProtected = DateDepositProtected,
      t.PaymentReference = PaymentReference, t.Notes = Notes, t.LastPaymentRecordDate = LastPaymentRecordDate, t.TenancyRent = IFNULL(TenancyRent, 0),
      t.TenancyRecurrenceInfo = TenancyRecurrenceInfo, t.LastUpdatedTime = NOW(), t.LastUpdatedUser = UserID
    WHERE t.ID = ID;
    SET OutID = ID;
  ELSE
    INSERT INTO tblTenancyDetails (PropertyID, Status, TenancyType, StartDate, EndDate, Rent, RentRecurrenceInfo, DepositReceived, DepositNotes,
      DepositReturned, DateDepositProtected, PaymentReference, Notes, LastPaymentRecordDate, TenancyRent, TenancyRecurrenceInfo, LastUpdatedTime,
      LastUpdatedUser)
    VALUES (PropertyID, Status, TenancyType, StartDate, EndDate, IFNULL(Rent, 0), RentRecurrenceInfo, IFNULL(DepositReceived, 0), DepositNotes,
      IFNULL(DepositReturned, 0), DateDepositProtected, PaymentReference, Notes, LastPaymentRecordDate, IFNULL(TenancyRent, 0), TenancyRecurrenceInfo,
      NOW(), UserID);
    SET OutID = LAST_INSERT_ID();
  END IF;
END //

-- The tenancy goes with its tenants and its own photos and inventory.
CREATE OR REPLACE PROCEDURE uspDeleteTenancy(IN ID INT, IN PropertyID INT)
BEGIN
  IF EXISTS (SELECT 1 FROM tblTenancyDetails t WHERE t.ID = ID AND t.PropertyID = PropertyID) THEN
    DELETE x FROM tblTenancyTenants x WHERE x.TenancyDetailsID = ID;
    DELETE i FROM tblPropertyImage i WHERE i.TenancyID = ID;
    DELETE v FROM tblPropertyInventory v WHERE v.TenancyID = ID;
    DELETE t FROM tblTenancyDetails t WHERE t.ID = ID;
  END IF;
END //

-- Tenancies of a branch (0 = all), with the property in columns 8..15 and the tenant names in 18; ActiveOnly keeps the active
-- ones. Tenancies = 0 lists instead the properties without an active tenancy, with their letting terms' rent.
CREATE OR REPLACE PROCEDURE UspGetTenancyList(IN BranchID INT, IN ActiveOnly TINYINT(1), IN Tenancies TINYINT(1))
BEGIN
  IF IFNULL(Tenancies, 1) = 1 THEN
    SELECT t.ID, t.Status, t.TenancyType, t.StartDate, t.EndDate, t.Rent, t.RentRecurrenceInfo, t.LastPaymentRecordDate, t.PropertyID, p.BranchID,
      p.Status AS PropertyStatus, IFNULL(NULLIF(p.NickName, ''), p.AddressLine1) AS PropertyName, p.AddressLine1, p.AddressLine2, p.Postcode,
      p.LandlordID, t.DepositReceived, t.PaymentReference,
      (SELECT GROUP_CONCAT(IFNULL(o.Name, x.TenantID) ORDER BY o.Name SEPARATOR ', ') FROM tblTenancyTenants x
       LEFT JOIN tblOrganisation o ON o.ID = x.TenantID WHERE x.TenancyDetailsID = t.ID) AS TenantNames
    FROM tblTenancyDetails t JOIN tblProperty p ON p.ID = t.PropertyID
    WHERE (IFNULL(BranchID, 0) = 0 OR p.BranchID = BranchID) AND (IFNULL(ActiveOnly, 0) = 0 OR t.Status = 'Active')
    ORDER BY p.NickName, t.StartDate, t.ID;
  ELSE
    SELECT NULL AS ID, NULL AS Status, NULL AS TenancyType, q.AvailableFrom AS StartDate, NULL AS EndDate, q.Rent, q.RentRecurrenceInfo,
      NULL AS LastPaymentRecordDate, p.ID AS PropertyID, p.BranchID, p.Status AS PropertyStatus, IFNULL(NULLIF(p.NickName, ''), p.AddressLine1) AS PropertyName,
      p.AddressLine1, p.AddressLine2, p.Postcode, p.LandlordID, q.Deposit AS DepositReceived, NULL AS PaymentReference, NULL AS TenantNames
    FROM tblProperty p LEFT JOIN tblTenancyRequirements q ON q.PropertyID = p.ID
    WHERE (IFNULL(BranchID, 0) = 0 OR p.BranchID = BranchID) AND (IFNULL(ActiveOnly, 0) = 0 OR p.Status = 'Active')
      AND NOT EXISTS (SELECT 1 FROM tblTenancyDetails t WHERE t.PropertyID = p.ID AND t.Status = 'Active')
    ORDER BY p.NickName, p.ID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspGetTenancyTenants(IN TenancyID INT)
BEGIN
  SELECT x.TenantID, o.Status, o.Name FROM tblTenancyTenants x LEFT JOIN tblOrganisation o ON o.ID = x.TenantID
  WHERE x.TenancyDetailsID = TenancyID ORDER BY x.LastUpdatedTime, x.TenantID;
END //

CREATE OR REPLACE PROCEDURE uspUpdateTenancyTenants(IN TenancyDetailsID INT, IN TenantID VARCHAR(10), IN UserID VARCHAR(50))
BEGIN
  INSERT INTO tblTenancyTenants (TenancyDetailsID, TenantID, LastUpdatedTime, LastUpdatedUser) VALUES (TenancyDetailsID, TenantID, NOW(), UserID)
  ON DUPLICATE KEY UPDATE LastUpdatedUser = VALUES(LastUpdatedUser);
END //

CREATE OR REPLACE PROCEDURE uspDeleteTenancyTenants(IN TenancyDetailsID INT, IN TenantID VARCHAR(10))
BEGIN
  DELETE x FROM tblTenancyTenants x WHERE x.TenancyDetailsID = TenancyDetailsID AND x.TenantID = TenantID;
END //

-- The property's room photos (no tenancy) become photos of the tenancy, once each.
CREATE OR REPLACE PROCEDURE uspCopyBaseRoomImagesToTenancy(IN PropertyID INT, IN TenancyID INT, IN UserID VARCHAR(50))
BEGIN
  INSERT INTO tblPropertyImage (PropertyID, TenancyID, RoomID, InventoryID, Type, Title, Description, Filename, Sequence, DateAdded,
    LastUpdatedTime, LastUpdatedUser)
  SELECT i.PropertyID, TenancyID, i.RoomID, i.InventoryID, i.Type, i.Title, i.Description, i.Filename, i.Sequence, NOW(), NOW(), UserID
  FROM tblPropertyImage i
  WHERE i.PropertyID = PropertyID AND i.TenancyID IS NULL AND i.RoomID IS NOT NULL
    AND NOT EXISTS (SELECT 1 FROM tblPropertyImage c WHERE c.PropertyID = PropertyID AND c.TenancyID = TenancyID AND c.RoomID = i.RoomID
      AND c.Filename <=> i.Filename)
  ORDER BY i.RoomID, i.Sequence, i.ID;
END //

CREATE OR REPLACE PROCEDURE uspReadTenancyRequirements(IN PropertyID INT)
BEGIN
  SELECT q.PropertyID, q.FurnishedStatus, q.Rent, q.RentRecurrenceInfo, q.Deposit, q.DepositNotes, q.PetsAllowed, q.PetsAllowedNotes,
    q.BenefitsAllowed, q.SmokingAllowed, q.AvailableFrom, q.Notes, q.LastUpdatedTime, q.LastUpdatedUser
  FROM tblTenancyRequirements q WHERE q.PropertyID = PropertyID;
END //

CREATE OR REPLACE PROCEDURE uspUpdateTenancyRequirements(IN PropertyID INT, IN FurnishedStatus VARCHAR(30), IN Rent DECIMAL(19,4),
  IN RentRecurrenceInfo VARCHAR(1024), IN Deposit DECIMAL(19,4), IN DepositNotes VARCHAR(2048), IN PetsAllowed TINYINT(1),
  IN PetsAllowedNotes VARCHAR(2048), IN BenefitsAllowed TINYINT(1), IN SmokingAllowed TINYINT(1), IN AvailableFrom DATETIME,
  IN Notes VARCHAR(2048), IN UserID VARCHAR(50))
BEGIN
  INSERT INTO tblTenancyRequirements (PropertyID, FurnishedStatus, Rent, RentRecurrenceInfo, Deposit, DepositNotes, PetsAllowed, PetsAllowedNotes,
    BenefitsAllowed, SmokingAllowed, AvailableFrom, Notes, LastUpdatedTime, LastUpdatedUser)
  VALUES (PropertyID, FurnishedStatus, IFNULL(Rent, 0), RentRecurrenceInfo, IFNULL(Deposit, 0), DepositNotes, IFNULL(PetsAllowed, 0), PetsAllowedNotes,
    IFNULL(BenefitsAllowed, 0), IFNULL(SmokingAllowed, 0), AvailableFrom, Notes, NOW(), UserID)
  ON DUPLICATE KEY UPDATE FurnishedStatus = VALUES(FurnishedStatus), Rent = VALUES(Rent), RentRecurrenceInfo = VALUES(RentRecurrenceInfo),
    Deposit = VALUES(Deposit), DepositNotes = VALUES(DepositNotes), PetsAllowed = VALUES(PetsAllowed), PetsAllowedNotes = VALUES(PetsAllowedNotes),
    BenefitsAllowed = VALUES(BenefitsAllowed), SmokingAllowed = VALUES(SmokingAllowed), AvailableFrom = VALUES(AvailableFrom),
    Notes = VALUES(Notes), LastUpdatedTime = VALUES(LastUpdatedTime), LastUpdatedUser = VALUES(LastUpdatedUser);
END //
DELIMITER ;
