-- Client sites (sections) of an organisation or person, with their odd/even week schedule and coordinates.
CREATE TABLE IF NOT EXISTS tblClientSection (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, Type CHAR(1) NULL, OrgID VARCHAR(10) NULL, PersonID VARCHAR(10) NULL,
  AddressLine1 VARCHAR(30) NULL, AddressLine2 VARCHAR(30) NULL, AddressLine3 VARCHAR(30) NULL, AddressLine4 VARCHAR(30) NULL, AddressLine5 VARCHAR(30) NULL,
  Postcode VARCHAR(8) NULL, Phone VARCHAR(30) NULL, Notes VARCHAR(2048) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL,
  Number1 DECIMAL(7,4) NULL, Number2 DECIMAL(7,4) NULL, Number3 DECIMAL(7,4) NULL, Number4 DECIMAL(7,4) NULL, Number5 DECIMAL(7,4) NULL, Number6 DECIMAL(7,4) NULL,
  Title VARCHAR(50) NULL, ScheduleType CHAR(1) NULL,
  OddMonHours SMALLINT NULL, OddMonMins SMALLINT NULL, OddTueHours SMALLINT NULL, OddTueMins SMALLINT NULL, OddWedHours SMALLINT NULL, OddWedMins SMALLINT NULL, OddThuHours SMALLINT NULL, OddThuMins SMALLINT NULL,
  OddFriHours SMALLINT NULL, OddFriMins SMALLINT NULL, OddSatHours SMALLINT NULL, OddSatMins SMALLINT NULL, OddSunHours SMALLINT NULL, OddSunMins SMALLINT NULL,
  EvenMonHours SMALLINT NULL, EvenMonMins SMALLINT NULL, EvenTueHours SMALLINT NULL, EvenTueMins SMALLINT NULL, EvenWedHours SMALLINT NULL, EvenWedMins SMALLINT NULL, EvenThuHours SMALLINT NULL, EvenThuMins SMALLINT NULL,
  EvenFriHours SMALLINT NULL, EvenFriMins SMALLINT NULL, EvenSatHours SMALLINT NULL, EvenSatMins SMALLINT NULL, EvenSunHours SMALLINT NULL, EvenSunMins SMALLINT NULL,
  ParentID INT NULL, Status VARCHAR(10) NULL, Latitude DECIMAL(18,9) NULL, Longitude DECIMAL(18,9) NULL,
  KEY IX_tblClientSection_Org (OrgID), KEY IX_tblClientSection_Person (PersonID)
);
