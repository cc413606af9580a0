DELIMITER //
-- Absences overlapping StartDate..EndDate (either NULL = open), with their 'Absence' calendar appointment and type name.
CREATE OR REPLACE PROCEDURE uspGetEmployeeAbsences(IN EmployeeID VARCHAR(10), IN StartDate DATETIME, IN EndDate DATETIME)
BEGIN
  SELECT e.ID, e.AbsenceType, e.AbsenceStartDate, e.AbsenceEndDate, e.AbsenceDays, e.AbsenceHours, e.TimesheetID, e.Notes,
    (SELECT MAX(a.UniqueID) FROM tblAppointments a WHERE a.Custom_AppointmentType = 'Absence' AND a.Custom_LinkedID = CAST(e.ID AS CHAR)) AS AppointmentID,
    CASE e.AbsenceType WHEN 'H' THEN 'Paid Holiday' WHEN 'U' THEN 'Unpaid Holiday' WHEN 'S' THEN 'Sickness' WHEN 'M' THEN 'Maternity' ELSE e.AbsenceType END AS TypeDesc
  FROM tblEmployeeAbsence e
  WHERE e.EmployeeID = EmployeeID AND (EndDate IS NULL OR e.AbsenceStartDate < DATE(EndDate) + INTERVAL 1 DAY)
    AND (StartDate IS NULL OR e.AbsenceEndDate >= DATE(StartDate))
  ORDER BY e.AbsenceStartDate, e.ID;
END //

-- ID 0 adds the absence (Identity gives its ID), else updates it; exactly one row changes, as EmployeeAbsence.Update expects.
CREATE OR REPLACE PROCEDURE uspUpdateEmployeeAbsence(IN ID INT, IN EmployeeID VARCHAR(10), IN AbsenceType CHAR(1), IN AbsenceStartDate DATETIME,
  IN AbsenceEndDate DATETIME, IN AbsenceDays DECIMAL(9,2), IN AbsenceHours TIME, IN Notes VARCHAR(250), IN TimesheetID INT, IN UserID VARCHAR(10), OUT Identity INT)
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblEmployeeAbsence (EmployeeID, AbsenceType, AbsenceStartDate, AbsenceEndDate, AbsenceDays, AbsenceHours, TimesheetID, Notes, LastUpdatedTime, LastUpdatedUser)
    VALUES (EmployeeID, AbsenceType, AbsenceStartDate, AbsenceEndDate, AbsenceDays, AbsenceHours, TimesheetID, Notes, NOW(), UserID);
    SET Identity = LAST_INSERT_ID();
  ELSE
    UPDATE tblEmployeeAbsence e SET e.EmployeeID = EmployeeID, e.AbsenceType = AbsenceType, e.AbsenceStartDate = AbsenceStartDate, e.AbsenceEndDate = AbsenceEndDate,
      e.AbsenceDays = AbsenceDays, e.AbsenceHours = AbsenceHours, e.TimesheetID = TimesheetID, e.Notes = Notes, e.LastUpdatedTime = NOW(), e.LastUpdatedUser = UserID
    WHERE e.ID = ID;
    SET Identity = ID;
  END IF;
END //

-- The absence and its calendar appointment.
CREATE OR REPLACE PROCEDURE uspDeleteEmployeeAbsence(IN AbsenceID INT, IN UserID VARCHAR(10))
BEGIN
  DELETE e FROM tblEmployeeAbsence e WHERE e.ID = AbsenceID;
  IF ROW_COUNT() > 0 THEN
    DELETE a FROM tblAppointments a WHERE a.Custom_AppointmentType = 'Absence' AND a.Custom_LinkedID = CAST(AbsenceID AS CHAR);
  END IF;
END //

-- Requests of employee ID (NULL or '' = everyone): all of them, or the pending (P) and/or the checked (approved or declined) ones; newest first.
CREATE OR REPLACE PROCEDURE uspGetAbsenceRequests(IN ID VARCHAR(10), IN IncludeAll TINYINT(1), IN IncludePending TINYINT(1), IN IncludeChecked TINYINT(1))
BEGIN
  SELECT r.ID, r.EmployeeID, TRIM(CONCAT_WS(' ', TRIM(t.Forename), t.Surname)) AS EmployeeName, r.RequestTime, r.AbsenceStartDate, r.AbsenceEndDate,
    r.AbsenceDays, r.Status, r.RequestNotes, r.ReviewNotes, r.LastUpdatedTime, r.LastUpdatedUser
  FROM tblAbsenceRequest r LEFT JOIN tblThirdParty t ON t.ID = r.EmployeeID
  WHERE (IFNULL(ID, '') = '' OR r.EmployeeID = ID)
    AND (IncludeAll = 1 OR (IncludePending = 1 AND r.Status = 'P') OR (IncludeChecked = 1 AND r.Status <> 'P'))
  ORDER BY r.RequestTime DESC, r.ID DESC;
END //

CREATE OR REPLACE PROCEDURE uspUpdateAbsenceRequest(IN ID INT, IN AbsenceStartDate DATETIME, IN AbsenceEndDate DATETIME, IN AbsenceDays INT, IN Status CHAR(1),
  IN RequestNotes VARCHAR(1024), IN ReviewNotes VARCHAR(1024), IN UserID VARCHAR(10))
BEGIN
  UPDATE tblAbsenceRequest r SET r.AbsenceStartDate = AbsenceStartDate, r.AbsenceEndDate = AbsenceEndDate, r.AbsenceDays = AbsenceDays, r.Status = Status,
    r.RequestNotes = RequestNotes, r.ReviewNotes = ReviewNotes, r.LastUpdatedTime = NOW(), r.LastUpdatedUser = UserID
  WHERE r.ID = ID;
END //

-- Records the status of the application made under TemporaryID and the person (ID) it became.
CREATE OR REPLACE PROCEDURE uspUpdateEmployeeApplication(IN ID VARCHAR(10), IN TemporaryID VARCHAR(10), IN Status CHAR(1), IN UserID VARCHAR(10))
BEGIN
  UPDATE tblEmployeeApplication a SET a.ID = NULLIF(ID, ''), a.Status = Status, a.LastUpdatedTime = NOW(), a.LastUpdatedUser = UserID WHERE a.TemporaryID = TemporaryID;
END //

-- A person's training, newest first (columns as ThirdParty.GetTrainingLog and TrainingLog.Read read them).
CREATE OR REPLACE PROCEDURE uspGetTrainingLog(IN ID VARCHAR(10))
BEGIN
  SELECT l.ID, l.ThirdPartyID, l.Type, l.TrainingTitle, l.TrainingDate, l.Provider, l.CertificateNumber, l.ExpiryDate, l.Cost, l.Filename, l.Notes
  FROM tblTrainingLog l WHERE l.ThirdPartyID = ID ORDER BY l.TrainingDate DESC, l.ID DESC;
END //

CREATE OR REPLACE PROCEDURE uspRetrieveTrainingLog(IN ID INT)
BEGIN
  SELECT l.ID, l.ThirdPartyID, l.Type, l.TrainingTitle, l.TrainingDate, l.Provider, l.CertificateNumber, l.ExpiryDate, l.Cost, l.Filename, l.Notes
  FROM tblTrainingLog l WHERE l.ID = ID;
END //

-- ID 0 adds the entry, else updates it.
CREATE OR REPLACE PROCEDURE uspUpdateTrainingLog(IN ID INT, IN ThirdPartyID VARCHAR(10), IN Type VARCHAR(20), IN TrainingDate DATETIME, IN ExpiryDate DATETIME,
  IN TrainingTitle VARCHAR(150), IN Cost DECIMAL(19,4), IN CertificateNumber VARCHAR(25), IN Provider VARCHAR(250), IN Notes VARCHAR(2048), IN Filename VARCHAR(250),
  IN User VARCHAR(10))
BEGIN
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblTrainingLog (ThirdPartyID, Type, TrainingTitle, TrainingDate, Provider, CertificateNumber, ExpiryDate, Cost, Filename, Notes, LastUpdatedTime, LastUpdatedUser)
    VALUES (ThirdPartyID, Type, TrainingTitle, TrainingDate, Provider, CertificateNumber, ExpiryDate, Cost, Filename, Notes, NOW(), User);
  ELSE
    UPDATE tblTrainingLog l SET l.ThirdPartyID = ThirdPartyID, l.Type = Type, l.TrainingTitle = TrainingTitle, l.TrainingDate = TrainingDate, l.Provider = Provider,
      l.CertificateNumber = CertificateNumber, l.ExpiryDate = ExpiryDate, l.Cost = Cost, l.Filename = Filename, l.Notes = Notes, l.LastUpdatedTime = NOW(),
      l.LastUpdatedUser = User
    WHERE l.ID = ID;
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspDeleteTrainingLog(IN ID INT)
BEGIN
  DELETE l FROM tblTrainingLog l WHERE l.ID = ID;
END //
DELIMITER ;
