DELIMITER //
-- Adds a client site (Status Active); its ID comes back in Identity.
CREATE OR REPLACE PROCEDURE uspInsertClientSection(
  IN Type CHAR(1), IN OrgID VARCHAR(10), IN PersonID VARCHAR(10), IN AddressLine1 VARCHAR(30), IN AddressLine2 VARCHAR(30), IN AddressLine3 VARCHAR(30),
  IN AddressLine4 VARCHAR(30), IN AddressLine5 VARCHAR(30), IN Postcode VARCHAR(8), IN Phone VARCHAR(30), IN Notes VARCHAR(2048), IN Title VARCHAR(50),
  IN Number1 DECIMAL(7,4), IN Number2 DECIMAL(7,4), IN Number3 DECIMAL(7,4), IN Number4 DECIMAL(7,4), IN Number5 DECIMAL(7,4), IN Number6 DECIMAL(7,4),
  IN ScheduleType CHAR(1), IN OddMonHours INT, IN OddMonMins INT, IN OddTueHours INT, IN OddTueMins INT, IN OddWedHours INT, IN OddWedMins INT, IN
  OddThuHours INT, IN OddThuMins INT, IN OddFriHours INT, IN OddFriMins INT, IN OddSatHours INT, IN OddSatMins INT, IN OddSunHours INT, IN OddSunMins
  INT, IN EvenMonHours INT, IN EvenMonMins INT, IN EvenTueHours INT, IN EvenTueMins INT, IN EvenWedHours INT, IN EvenWedMins INT, IN EvenThuHours INT,
  IN EvenThuMins INT, IN EvenFriHours INT, IN EvenFriMins INT, IN EvenSatHours INT, IN EvenSatMins INT, IN EvenSunHours INT, IN EvenSunMins INT, IN
  ParentID INT, IN Latitude DECIMAL(18,9), IN Longitude DECIMAL(18,9), IN UserID VARCHAR(10), OUT Identity INT)
BEGIN
  INSERT INTO tblClientSection (Type, OrgID, PersonID, AddressLine1, AddressLine2, AddressLine3, AddressLine4, AddressLine5, Postcode, Phone, Notes,
    Title, Number1, Number2, Number3, Number4, Number5, Number6, ScheduleType, OddMonHours, OddMonMins, OddTueHours, OddTueMins, OddWedHours, OddWedMins,
    OddThuHours, OddThuMins, OddFriHours, OddFriMins, OddSatHours, OddSatMins, OddSunHours, OddSunMins, EvenMonHours, EvenMonMins, EvenTueHours,
    EvenTueMins, EvenWedHours, EvenWedMins, EvenThuHours, EvenThuMins, EvenFriHours, EvenFriMins, EvenSatHours, EvenSatMins, EvenSunHours, EvenSunMins,
    ParentID, Latitude, Longitude, Status, LastUpdatedTime, LastUpdatedUser)
  VALUES (Type, OrgID, PersonID, AddressLine1, AddressLine2, AddressLine3, AddressLine4, AddressLine5, Postcode, Phone, Notes, Title, Number1, Number2,
    Number3, Number4, Number5, Number6, ScheduleType, OddMonHours, OddMonMins, OddTueHours, OddTueMins, OddWedHours, OddWedMins, OddThuHours, OddThuMins,
    OddFriHours, OddFriMins, OddSatHours, OddSatMins, OddSunHours, OddSunMins, EvenMonHours, EvenMonMins, EvenTueHours, EvenTueMins, EvenWedHours,
    EvenWedMins, EvenThuHours, EvenThuMins, EvenFriHours, EvenFriMins, EvenSatHours, EvenSatMins, EvenSunHours, EvenSunMins, ParentID, Latitude,
    Longitude, 'Active', NOW(), UserID);
  SET Identity = LAST_INSERT_ID();
END //

CREATE OR REPLACE PROCEDURE uspUpdateClientSection(
  IN ID INT, IN Type CHAR(1), IN OrgID VARCHAR(10), IN PersonID VARCHAR(10), IN AddressLine1 VARCHAR(30), IN AddressLine2 VARCHAR(30), IN AddressLine3
  VARCHAR(30), IN AddressLine4 VARCHAR(30), IN AddressLine5 VARCHAR(30), IN Postcode VARCHAR(8), IN Phone VARCHAR(30), IN Notes VARCHAR(2048), IN Title
  VARCHAR(50), IN Number1 DECIMAL(7,4), IN Number2 DECIMAL(7,4), IN Number3 DECIMAL(7,4), IN Number4 DECIMAL(7,4), IN Number5 DECIMAL(7,4), IN Number6
  DECIMAL(7,4), IN ScheduleType CHAR(1), IN OddMonHours INT, IN OddMonMins INT, IN OddTueHours INT, IN OddTueMins INT, IN OddWedHours INT, IN OddWedMins
  INT, IN OddThuHours INT, IN OddThuMins INT, IN OddFriHours INT, IN OddFriMins INT, IN OddSatHours INT, IN OddSatMins INT, IN OddSunHours INT, IN
  OddSunMins INT, IN EvenMonHours INT, IN EvenMonMins INT, IN EvenTueHours INT, IN EvenTueMins INT, IN EvenWedHours INT, IN EvenWedMins INT, IN
  EvenThuHours INT, IN EvenThuMins INT, IN EvenFriHours INT, IN EvenFriMins INT, IN EvenSatHours INT, IN EvenSatMins INT, IN EvenSunHours INT, IN
  EvenSunMins INT, IN ParentID INT, IN Latitude DECIMAL(18,9), IN Longitude DECIMAL(18,9), IN Status VARCHAR(10), IN UserID VARCHAR(10))
BEGIN
  UPDATE tblClientSection s SET s.Type = Type, s.OrgID = OrgID, s.PersonID = PersonID, s.AddressLine1 = AddressLine1, s.AddressLine2 = AddressLine2,
    s.AddressLine3 = AddressLine3, s.AddressLine4 = AddressLine4, s.AddressLine5 = AddressLine5, s.Postcode = Postcode, s.Phone = Phone, s.Notes = Notes,
    s.Title = Title, s.Number1 = Number1, s.Number2 = Number2, s.Number3 = Number3, s.Number4 = Number4, s.Number5 = Number5, s.Number6 = Number6,
    s.ScheduleType = ScheduleType, s.OddMonHours = OddMonHours, s.OddMonMins = OddMonMins, s.OddTueHours = OddTueHours, s.OddTueMins = OddTueMins,
    s.OddWedHours = OddWedHours, s.OddWedMins = OddWedMins, s.OddThuHours = OddThuHours, s.OddThuMins = OddThuMins, s.OddFriHours = OddFriHours,
    s.OddFriMins = OddFriMins, s.OddSatHours = OddSatHours, s.OddSatMins = OddSatMins, s.OddSunHours = OddSunHours, s.OddSunMins = OddSunMins,
    s.EvenMonHours = EvenMonHours, s.EvenMonMins = EvenMonMins, s.EvenTueHours = EvenTueHours, s.EvenTueMins = EvenTueMins, s.EvenWedHours = EvenWedHours,
    s.EvenWedMins = EvenWedMins, s.EvenThuHours = EvenThuHours, s.EvenThuMins = EvenThuMins, s.EvenFriHours = EvenFriHours, s.EvenFriMins = EvenFriMins,
    s.EvenSatHours = EvenSatHours, s.EvenSatMins = EvenSatMins, s.EvenSunHours = EvenSunHours, s.EvenSunMins = EvenSunMins, s.ParentID = ParentID,
    s.Latitude = Latitude, s.Longitude = Longitude, s.Status = Status, s.LastUpdatedTime = NOW(), s.LastUpdatedUser = UserID
  WHERE s.ID = ID;
END //

-- All 54 columns in table order, as ClientSection.GetDetails reads them.
CREATE OR REPLACE PROCEDURE uspReadClientSections(IN ID INT)
BEGIN
  SELECT s.* FROM tblClientSection s WHERE s.ID = ID;
END //

-- The site goes with its rota; its timesheets stay.
CREATE OR REPLACE PROCEDURE uspDeleteClientSection(IN ID INT)
BEGIN
  DELETE r FROM tblRota r WHERE r.ClientSectionID = ID;
  DELETE s FROM tblClientSection s WHERE s.ID = ID;
END //
DELIMITER ;
