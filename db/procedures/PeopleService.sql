DELIMITER //
-- The case, then the IDs of its linked third parties.
CREATE OR REPLACE PROCEDURE uspRetrieveCustomerService(IN ID INT)
BEGIN
  SELECT c.ID, c.Type, c.SubType, c.Priority, c.Status, c.OpenDate, c.CloseDate, c.OrgID, c.OrgContactID, c.RaisedBy, c.AllocatedTo, c.OtherRef, c.Subject,
    c.Details, c.ClosureDetails, c.BranchID, c.LastUpdatedTime, c.LastUpdatedUser, c.OtherInfo
  FROM tblCustomerService c WHERE c.ID = ID;
  SELECT t.ThirdPartyID FROM tblCustomerServiceThirdParty t WHERE t.CustomerServiceID = ID ORDER BY t.ThirdPartyID;
END //

-- ID 0 adds the case (its ID in Identity), otherwise updates it.
CREATE OR REPLACE PROCEDURE uspUpdateCustomerService(IN ID INT, IN Type VARCHAR(20), IN SubType VARCHAR(20), IN BranchID INT, IN Priority INT, IN Status VARCHAR(20),
  IN OpenDate DATETIME, IN CloseDate DATETIME, IN OrgID VARCHAR(10), IN OrgContactID VARCHAR(10), IN RaisedBy VARCHAR(10), IN AllocatedTo VARCHAR(10),
  IN OtherRef VARCHAR(50), IN Subject VARCHAR(250), IN Details VARCHAR(2048), IN ClosureDetails VARCHAR(2048), IN UserID VARCHAR(10), IN OtherInfo VARCHAR(2048),
  OUT Identity INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblCustomerService (Type, SubType, Priority, Status, OpenDate, CloseDate, OrgID, OrgContactID, RaisedBy, AllocatedTo, OtherRef, Subject, Details,
      ClosureDetails, BranchID, LastUpdatedTime, LastUpdatedUser, OtherInfo)
    VALUES (Type, SubType, Priority, Status, OpenDate, CloseDate, OrgID, OrgContactID, RaisedBy, AllocatedTo, OtherRef, Subject, Details,
      ClosureDetails, BranchID, NOW(), UserID, OtherInfo);
    SET Identity = LAST_INSERT_ID();
  ELSE
    UPDATE tblCustomerService c SET c.Type = Type, c.SubType = SubType, c.Priority = Priority, c.Status = Status, c.OpenDate = OpenDate, c.CloseDate = CloseDate,
      c.OrgID = OrgID, c.OrgContactID = OrgContactID, c.RaisedBy = RaisedBy, c.AllocatedTo = AllocatedTo, c.OtherRef = OtherRef, c.Subject = Subject,
      c.Details = Details, c.ClosureDetails = ClosureDetails, c.BranchID = BranchID, c.LastUpdatedTime = NOW(), c.LastUpdatedUser = UserID, c.OtherInfo = OtherInfo
    WHERE c.ID = ID;
    SET Identity = ID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspDeleteCustomerService(IN ID INT)
BEGIN
  DELETE t FROM tblCustomerServiceThirdParty t WHERE t.CustomerServiceID = ID;
  DELETE c FROM tblCustomerService c WHERE c.ID = ID;
END //

CREATE OR REPLACE PROCEDURE uspDeleteCustomerServiceThirdParties(IN CustomerServiceID INT)
BEGIN
  DELETE t FROM tblCustomerServiceThirdParty t WHERE t.CustomerServiceID = CustomerServiceID;
END //

CREATE OR REPLACE PROCEDURE uspUpdateCustomerServiceThirdParty(IN CustomerServiceID INT, IN ThirdPartyID VARCHAR(10))
BEGIN
  INSERT IGNORE INTO tblCustomerServiceThirdParty (CustomerServiceID, ThirdPartyID) VALUES (CustomerServiceID, ThirdPartyID);
END //

-- ID 0 adds the image; its ID (new or given) comes back in OutID.
CREATE OR REPLACE PROCEDURE uspUpdateEntityImage(IN ID INT, IN EntityID INT, IN Type CHAR(1), IN Title VARCHAR(100), IN Description VARCHAR(250),
  IN Filename VARCHAR(250), IN Sequence INT, IN DateAdded DATETIME, IN UserID VARCHAR(10), OUT OutID INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblEntityImage (EntityID, Type, Title, Description, Filename, Sequence, DateAdded, LastUpdatedTime, LastUpdatedUser)
    VALUES (EntityID, Type, Title, Description, Filename, IFNULL(Sequence, 0), DateAdded, NOW(), UserID);
    SET OutID = LAST_INSERT_ID();
  ELSE
    UPDATE tblEntityImage i SET i.EntityID = EntityID, i.Type = Type, i.Title = Title, i.Description = Description, i.Filename = Filename,
      i.Sequence = IFNULL(Sequence, 0), i.DateAdded = DateAdded, i.LastUpdatedTime = NOW(), i.LastUpdatedUser = UserID
    WHERE i.ID = ID;
    SET OutID = ID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspDeleteEntityImage(IN ID INT)
BEGIN
  DELETE i FROM tblEntityImage i WHERE i.ID = ID;
END //
DELIMITER ;
