DELIMITER //
-- ID 0 adds the services row (TimeStamp now when not given), else updates it.
CREATE OR REPLACE PROCEDURE uspUpdatePharmacistEnhancedServices(IN ID INT, IN BranchID INT, IN StaffID VARCHAR(10), IN TimeStamp DATETIME, IN MURCount INT,
  IN AURPremiseCount INT, IN AURHomeCount INT, IN NMSCount INT, IN TimeOfReading DATETIME, IN MinTemp DECIMAL(5,2), IN MaxTemp DECIMAL(5,2), IN TempNotes VARCHAR(1024),
  IN User VARCHAR(10))
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblPharmacistEnhancedServices (BranchID, StaffID, TimeStamp, MURCount, AURPremiseCount, AURHomeCount, NMSCount, TimeOfReading, MinTemp, MaxTemp,
      TempNotes, LastUpdatedTime, LastUpdatedUser)
    VALUES (BranchID, StaffID, IFNULL(TimeStamp, NOW()), MURCount, AURPremiseCount, AURHomeCount, NMSCount, TimeOfReading, MinTemp, MaxTemp, TempNotes, NOW(), User);
  ELSE
    UPDATE tblPharmacistEnhancedServices s SET s.BranchID = BranchID, s.StaffID = StaffID, s.TimeStamp = IFNULL(TimeStamp, s.TimeStamp), s.MURCount = MURCount,
      s.AURPremiseCount = AURPremiseCount, s.AURHomeCount = AURHomeCount, s.NMSCount = NMSCount, s.TimeOfReading = TimeOfReading, s.MinTemp = MinTemp,
      s.MaxTemp = MaxTemp, s.TempNotes = TempNotes, s.LastUpdatedTime = NOW(), s.LastUpdatedUser = User
    WHERE s.ID = ID;
  END IF;
END //

-- ID 0 signs a responsible pharmacist in at the branch, else updates the record; the services counts and reading are kept with it (RPRecordID).
CREATE OR REPLACE PROCEDURE uspUpdateRespPharmacist(IN ID INT, IN BranchID INT, IN RPID VARCHAR(10), IN RPName VARCHAR(100), IN RPRegistrationNumber VARCHAR(100),
  IN StartTime DATETIME, IN EndTime DATETIME, IN Notes VARCHAR(2048), IN MURCount INT, IN AURPremiseCount INT, IN AURHomeCount INT, IN NMSCount INT,
  IN TimeOfReading DATETIME, IN MinTemp DECIMAL(5,2), IN MaxTemp DECIMAL(5,2), IN TempNotes VARCHAR(1024), IN User VARCHAR(10))
BEGIN
  DECLARE rp INT DEFAULT IFNULL(ID, 0);
  IF rp = 0 THEN
    INSERT INTO tblRespPharmacist (BranchID, RPID, RPName, RPRegistrationNumber, StartTime, EndTime, Notes, LastUpdatedTime, LastUpdatedUser)
    VALUES (BranchID, RPID, RPName, RPRegistrationNumber, StartTime, EndTime, Notes, NOW(), User);
    SET rp = LAST_INSERT_ID();
  ELSE
    UPDATE tblRespPharmacist r SET r.BranchID = BranchID, r.RPID = RPID, r.RPName = RPName, r.RPRegistrationNumber = RPRegistrationNumber, r.StartTime = StartTime,
      r.EndTime = EndTime, r.Notes = Notes, r.LastUpdatedTime = NOW(), r.LastUpdatedUser = User
    WHERE r.ID = rp;
  END IF;
  IF EXISTS (SELECT 1 FROM tblPharmacistEnhancedServices s WHERE s.RPRecordID = rp) THEN
    UPDATE tblPharmacistEnhancedServices s SET s.BranchID = BranchID, s.StaffID = RPID, s.MURCount = MURCount, s.AURPremiseCount = AURPremiseCount,
      s.AURHomeCount = AURHomeCount, s.NMSCount = NMSCount, s.TimeOfReading = TimeOfReading, s.MinTemp = MinTemp, s.MaxTemp = MaxTemp, s.TempNotes = TempNotes,
      s.LastUpdatedTime = NOW(), s.LastUpdatedUser = User
    WHERE s.RPRecordID = rp;
  ELSE
    INSERT INTO tblPharmacistEnhancedServices (BranchID, StaffID, TimeStamp, MURCount, AURPremiseCount, AURHomeCount, NMSCount, TimeOfReading, MinTemp, MaxTemp,
      TempNotes, RPRecordID, LastUpdatedTime, LastUpdatedUser)
    VALUES (BranchID, RPID, IFNULL(StartTime, NOW()), MURCount, AURPremiseCount, AURHomeCount, NMSCount, TimeOfReading, MinTemp, MaxTemp, TempNotes, rp, NOW(), User);
  END IF;
END //

-- ID 0 adds an absence to the responsible pharmacist record RPRecordID, else updates it.
CREATE OR REPLACE PROCEDURE uspRespPharmacistAbsence(IN ID INT, IN RPRecordID INT, IN AbsenceStart DATETIME, IN AbsenceEnd DATETIME, IN Reason VARCHAR(100),
  IN User VARCHAR(10))
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblRespPharmacistAbsence (RPRecordID, AbsenceStart, AbsenceEnd, Reason, LastUpdatedTime, LastUpdatedUser)
    VALUES (RPRecordID, AbsenceStart, AbsenceEnd, Reason, NOW(), User);
  ELSE
    UPDATE tblRespPharmacistAbsence a SET a.RPRecordID = RPRecordID, a.AbsenceStart = AbsenceStart, a.AbsenceEnd = AbsenceEnd, a.Reason = Reason,
      a.LastUpdatedTime = NOW(), a.LastUpdatedUser = User
    WHERE a.ID = ID;
  END IF;
END //
DELIMITER ;
