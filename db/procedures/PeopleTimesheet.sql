DELIMITER //
-- Next row version, 8 bytes as SQL Server's rowversion.
CREATE OR REPLACE FUNCTION fnNextRowVersion() RETURNS BINARY(8) NOT DETERMINISTIC
RETURN UNHEX(LPAD(HEX(NEXTVAL(seqRowVersion)), 16, '0')) //

-- ID 0 adds the entry; otherwise it is updated only while its row version is the one read (ReturnCode -1 when changed or gone, -2 when locked).
CREATE OR REPLACE PROCEDURE uspUpdateTimesheetEntry2(IN ID INT, IN EmployeeID VARCHAR(10), IN Type CHAR(1), IN StartTime DATETIME, IN EndTime DATETIME,
  IN Date DATETIME, IN OrgID VARCHAR(10), IN ClientSectionID INT, IN Narrative VARCHAR(255), IN Rate CHAR(3), IN BreaksTotal TIME, IN DailyTotal TIME,
  IN Total TIME, IN Status SMALLINT, IN UserID VARCHAR(10), IN StandardVATRate DECIMAL(9,4), IN OriginalRowVersion BINARY(8), OUT ReturnCode INT,
  OUT CreatedID INT, OUT NewRowVersion BINARY(8))
BEGIN
  DECLARE vRowVersion BINARY(8);
  DECLARE vStatus SMALLINT;
  SET NewRowVersion = fnNextRowVersion(), CreatedID = ID, ReturnCode = 1;
  IF IFNULL(ID, 0) = 0 THEN
    INSERT INTO tblTimesheet (EmployeeID, Type, StartTime, EndTime, Date, OrgID, ClientSectionID, Narrative, Rate, BreaksTotal, DailyTotal, Total, Status,
      LastUpdatedTime, LastUpdatedUser, RowVersion)
    VALUES (EmployeeID, Type, StartTime, EndTime, Date, OrgID, ClientSectionID, Narrative, Rate, BreaksTotal, DailyTotal, Total, IFNULL(Status, 1), NOW(), UserID,
      NewRowVersion);
    SET CreatedID = LAST_INSERT_ID();
  ELSE
    SELECT t.RowVersion, t.Status INTO vRowVersion, vStatus FROM tblTimesheet t WHERE t.ID = ID FOR UPDATE;
    IF vStatus IS NULL OR (OriginalRowVersion IS NOT NULL AND IFNULL(vRowVersion, 0x0000000000000000) <> OriginalRowVersion) THEN
      SET ReturnCode = -1, NewRowVersion = NULL;
    ELSEIF vStatus >= 5 THEN
      SET ReturnCode = -2, NewRowVersion = NULL;
    ELSE
      UPDATE tblTimesheet t SET t.EmployeeID = EmployeeID, t.Type = Type, t.StartTime = StartTime, t.EndTime = EndTime, t.Date = Date, t.OrgID = OrgID,
        t.ClientSectionID = ClientSectionID, t.Narrative = Narrative, t.Rate = Rate, t.BreaksTotal = BreaksTotal, t.DailyTotal = DailyTotal, t.Total = Total,
        t.Status = IFNULL(Status, t.Status), t.LastUpdatedTime = NOW(), t.LastUpdatedUser = UserID, t.RowVersion = NewRowVersion
      WHERE t.ID = ID;
    END IF;
  END IF;
END //

-- ReturnCode 1 deleted, 0 already gone, -2 locked.
CREATE OR REPLACE PROCEDURE uspDeleteTimesheetEntry(IN ID INT, IN UserID VARCHAR(10), OUT ReturnCode INT)
BEGIN
  DECLARE vStatus SMALLINT;
  SELECT t.Status INTO vStatus FROM tblTimesheet t WHERE t.ID = ID;
  IF vStatus >= 5 THEN
    SET ReturnCode = -2;
  ELSE
    DELETE t FROM tblTimesheet t WHERE t.ID = ID;
    SET ReturnCode = ROW_COUNT();
  END IF;
END //

-- Sets the entry's status (locks or unlocks it); ReturnCode 1 with the new row version, 0 when the entry is gone.
CREATE OR REPLACE PROCEDURE uspLockUnlockTimesheetEntry(IN ID INT, IN Status INT, IN UserID VARCHAR(10), OUT ReturnCode INT, OUT NewRowVersion BINARY(8))
BEGIN
  SET NewRowVersion = fnNextRowVersion();
  UPDATE tblTimesheet t SET t.Status = Status, t.RowVersion = NewRowVersion, t.LastUpdatedTime = NOW(), t.LastUpdatedUser = UserID WHERE t.ID = ID;
  SET ReturnCode = ROW_COUNT();
  IF ReturnCode = 0 THEN SET NewRowVersion = NULL; END IF;
END //

-- An employee's entries for the days, grouped as GetTimesheetsforWeek folds them (org, site, narrative, type).
CREATE OR REPLACE PROCEDURE uspGetEmployeeWeeklyTimesheet(IN ID VARCHAR(10), IN StartDate DATETIME, IN EndDate DATETIME, IN TypeRequired CHAR(1))
BEGIN
  SELECT t.ID, t.EmployeeID, t.Type, t.StartTime, t.EndTime, t.Date, t.OrgID, t.ClientSectionID, t.Narrative, t.Rate, t.BreaksTotal, t.DailyTotal,
    IFNULL(t.Total, TIME '00:00:00'), t.Status, t.LastUpdatedTime, t.LastUpdatedUser, IFNULL(t.RowVersion, 0x0000000000000000)
  FROM tblTimesheet t
  WHERE t.EmployeeID = ID AND t.Date BETWEEN DATE(StartDate) AND DATE(EndDate) AND (TypeRequired IS NULL OR t.Type = TypeRequired)
  ORDER BY IFNULL(t.OrgID, ''), IFNULL(t.ClientSectionID, 0), IFNULL(t.Narrative, ''), t.Type, t.Date, t.ID;
END //

-- A client site's entries for the days, grouped by employee, narrative and type.
CREATE OR REPLACE PROCEDURE uspGetClientWeeklyTimesheet(IN ClientSectionId INT, IN StartDate DATETIME, IN EndDate DATETIME, IN TypeRequired CHAR(1))
BEGIN
  SELECT t.ID, t.EmployeeID, t.Type, t.StartTime, t.EndTime, t.Date, t.OrgID, t.ClientSectionID, t.Narrative, t.Rate, t.BreaksTotal, t.DailyTotal,
    IFNULL(t.Total, TIME '00:00:00'), t.Status, t.LastUpdatedTime, t.LastUpdatedUser, IFNULL(t.RowVersion, 0x0000000000000000)
  FROM tblTimesheet t
  WHERE t.ClientSectionID = ClientSectionId AND t.Date BETWEEN DATE(StartDate) AND DATE(EndDate) AND (TypeRequired IS NULL OR t.Type = TypeRequired)
  ORDER BY t.EmployeeID, IFNULL(t.Narrative, ''), t.Type, t.Date, t.ID;
END //

CREATE OR REPLACE PROCEDURE uspCheckTimesheetEntryExists(IN Date DATETIME, IN EmployeeID VARCHAR(10), IN Narrative VARCHAR(255), OUT TotalRecs INT)
BEGIN
  SELECT COUNT(*) INTO TotalRecs FROM tblTimesheet t
  WHERE t.EmployeeID = EmployeeID AND t.Date = DATE(Date) AND (Narrative IS NULL OR t.Narrative = Narrative);
END //

CREATE OR REPLACE PROCEDURE uspReconcileTimesheetException(IN TimesheetID INT, IN Reconciled TINYINT(1), IN Narrative VARCHAR(255), IN User VARCHAR(10))
BEGIN
  UPDATE tblTimesheet t SET t.Reconciled = IFNULL(Reconciled, 0), t.ReconciledNarrative = Narrative, t.ReconciledUser = User, t.ReconciledTime = NOW()
  WHERE t.ID = TimesheetID;
END //

CREATE OR REPLACE PROCEDURE uspReconcileClientTimesheetException(IN ClientSectionID INT, IN Date DATETIME, IN Reconciled TINYINT(1), IN Narrative VARCHAR(255),
  IN User VARCHAR(10))
BEGIN
  INSERT INTO tblTimesheetClientException (ClientSectionID, Date, Reconciled, Narrative, LastUpdatedTime, LastUpdatedUser)
  VALUES (ClientSectionID, DATE(Date), IFNULL(Reconciled, 0), Narrative, NOW(), User)
  ON DUPLICATE KEY UPDATE Reconciled = VALUES(Reconciled), Narrative = VALUES(Narrative), LastUpdatedTime = NOW(), LastUpdatedUser = VALUES(LastUpdatedUser);
END //

CREATE OR REPLACE PROCEDURE uspUpdateReconciledNarrative(IN ClientSectionID INT, IN Date DATETIME, IN Narrative VARCHAR(255), IN User VARCHAR(10))
BEGIN
  INSERT INTO tblTimesheetClientException (ClientSectionID, Date, Narrative, LastUpdatedTime, LastUpdatedUser)
  VALUES (ClientSectionID, DATE(Date), Narrative, NOW(), User)
  ON DUPLICATE KEY UPDATE Narrative = VALUES(Narrative), LastUpdatedTime = NOW(), LastUpdatedUser = VALUES(LastUpdatedUser);
END //

-- Hours in the period by type (W worked, H paid holiday, U unpaid, S sickness, M maternity), then worked/sick/maternity hours in the
-- xWeeksForHolidayCalcs weeks before LastxWeeksBaseDate.
CREATE OR REPLACE PROCEDURE uspGetEmployeeAbsenceHours(IN ID VARCHAR(10), IN StartDate DATETIME, IN EndDate DATETIME, IN LastxWeeksBaseDate DATETIME,
  IN xWeeksForHolidayCalcs DECIMAL(9,2))
BEGIN
  DECLARE vFrom DATE DEFAULT DATE(LastxWeeksBaseDate) - INTERVAL ROUND(IFNULL(xWeeksForHolidayCalcs, 12) * 7) DAY;
  SELECT ID,
    CAST(SUM(IF(t.Type = 'W' AND t.Date BETWEEN DATE(StartDate) AND DATE(EndDate), TIME_TO_SEC(t.Total), 0)) / 3600 AS DECIMAL(10,2)),
    CAST(SUM(IF(t.Type = 'H' AND t.Date BETWEEN DATE(StartDate) AND DATE(EndDate), TIME_TO_SEC(t.Total), 0)) / 3600 AS DECIMAL(10,2)),
    CAST(SUM(IF(t.Type = 'U' AND t.Date BETWEEN DATE(StartDate) AND DATE(EndDate), TIME_TO_SEC(t.Total), 0)) / 3600 AS DECIMAL(10,2)),
    CAST(SUM(IF(t.Type = 'S' AND t.Date BETWEEN DATE(StartDate) AND DATE(EndDate), TIME_TO_SEC(t.Total), 0)) / 3600 AS DECIMAL(10,2)),
    CAST(SUM(IF(t.Type = 'M' AND t.Date BETWEEN DATE(StartDate) AND DATE(EndDate), TIME_TO_SEC(t.Total), 0)) / 3600 AS DECIMAL(10,2)),
    CAST(SUM(IF(t.Type = 'W' AND t.Date >= vFrom AND t.Date < DATE(LastxWeeksBaseDate), TIME_TO_SEC(t.Total), 0)) / 3600 AS DECIMAL(10,2)),
    CAST(SUM(IF(t.Type = 'S' AND t.Date >= vFrom AND t.Date < DATE(LastxWeeksBaseDate), TIME_TO_SEC(t.Total), 0)) / 3600 AS DECIMAL(10,2)),
    CAST(SUM(IF(t.Type = 'M' AND t.Date >= vFrom AND t.Date < DATE(LastxWeeksBaseDate), TIME_TO_SEC(t.Total), 0)) / 3600 AS DECIMAL(10,2))
  FROM tblTimesheet t WHERE t.EmployeeID = ID;
END //

-- Extra hours go on the client's open (not yet invoiced) job as a line at the job's hourly price; JobID/JobDetailID 0 find or add them.
-- ReturnCode 1 done, 0 no open job.
CREATE OR REPLACE PROCEDURE uspUpdateExtraHoursOnActiveInvoice(IN EmployeeID VARCHAR(10), IN Date DATETIME, IN OrgID VARCHAR(10), IN ClientSectionID INT,
  IN Narrative VARCHAR(255), IN Total TIME, IN UserID VARCHAR(10), IN StandardVATRate DECIMAL(9,4), IN JobID INT, IN JobDetailID INT,
  OUT UpdatedJobID INT, OUT UpdatedJobDetailID INT, OUT ReturnCode INT)
BEGIN
  DECLARE vSectionID INT;
  DECLARE vPrice DECIMAL(19,4);
  DECLARE vHours DECIMAL(18,4) DEFAULT TIME_TO_SEC(Total) / 3600;
  DECLARE vText VARCHAR(2048) DEFAULT CONCAT_WS(' ', Narrative, EmployeeID, DATE_FORMAT(Date, '%d/%m/%Y'));
  SET UpdatedJobID = NULLIF(JobID, 0);
  IF UpdatedJobID IS NULL THEN
    SELECT MAX(h.ID) INTO UpdatedJobID FROM tblJobHeader h
    WHERE h.Deleted = 0 AND IFNULL(h.InvoiceNumber, 0) = 0 AND h.TypeOfJob NOT IN ('Q', 'X') AND h.ClientID = OrgID
      AND (IFNULL(ClientSectionID, 0) = 0 OR h.ClientSectionID = ClientSectionID);
  END IF;
  IF UpdatedJobID IS NULL THEN
    SET ReturnCode = 0, UpdatedJobDetailID = NULL;
  ELSE
    SELECT s.ID INTO vSectionID FROM tblJobSection s WHERE s.JobHeaderID = UpdatedJobID ORDER BY s.ClientSectionID <=> ClientSectionID DESC, s.ID LIMIT 1;
    IF vSectionID IS NULL THEN
      INSERT INTO tblJobSection (JobHeaderID, Narrative, ClientSectionID, LastUpdatedTime, LastUpdatedUser) VALUES (UpdatedJobID, Narrative, ClientSectionID, NOW(), UserID);
      SET vSectionID = LAST_INSERT_ID();
    END IF;
    SELECT d.UnitPrice INTO vPrice FROM tblJobDetail d JOIN tblJobSection s ON s.ID = d.JobSectionID
    WHERE s.JobHeaderID = UpdatedJobID AND d.UnitPrice IS NOT NULL ORDER BY d.ID DESC LIMIT 1;
    SET vPrice = IFNULL(vPrice, 0);
    SELECT d.ID INTO UpdatedJobDetailID FROM tblJobDetail d JOIN tblJobSection s ON s.ID = d.JobSectionID
    WHERE d.ID = JobDetailID AND s.JobHeaderID = UpdatedJobID;
    IF UpdatedJobDetailID IS NULL THEN
      INSERT INTO tblJobDetail (JobSectionID, Status, Instructions, Quantity, UnitPrice, VATRate, ValueNet, ValueVAT, ValueGross, StaffID, InvoiceDate)
      VALUES (vSectionID, 'O', vText, vHours, vPrice, StandardVATRate, ROUND(vHours * vPrice, 2), ROUND(vHours * vPrice * StandardVATRate / 100, 2),
        ROUND(vHours * vPrice, 2) + ROUND(vHours * vPrice * StandardVATRate / 100, 2), EmployeeID, DATE(Date));
      SET UpdatedJobDetailID = LAST_INSERT_ID();
    ELSE
      UPDATE tblJobDetail d SET d.Instructions = vText, d.Quantity = vHours, d.UnitPrice = vPrice, d.VATRate = StandardVATRate, d.ValueNet = ROUND(vHours * vPrice, 2),
        d.ValueVAT = ROUND(vHours * vPrice * StandardVATRate / 100, 2), d.ValueGross = ROUND(vHours * vPrice, 2) + ROUND(vHours * vPrice * StandardVATRate / 100, 2)
      WHERE d.ID = UpdatedJobDetailID;
    END IF;
    SET ReturnCode = 1;
  END IF;
END //

-- Records a (part) redemption of a credit note against an invoice: the note's status and the detail's running redeemed amount (negative).
CREATE OR REPLACE PROCEDURE uspRedeemCreditNote(IN CreditNoteID INT, IN CreditNoteDetailID INT, IN InvoiceNumber INT, IN Amount DECIMAL(19,4), IN Status CHAR(1))
BEGIN
  UPDATE tblCreditNote c SET c.Status = Status, c.LastUpdatedTime = NOW() WHERE c.ID = CreditNoteID;
  UPDATE tblCreditNoteDetail d SET d.RedeemInvoiceNumber = InvoiceNumber, d.RedeemAmount = IFNULL(d.RedeemAmount, 0) + Amount, d.RedeemDate = NOW()
  WHERE d.ID = CreditNoteDetailID AND d.CreditNoteID = CreditNoteID;
END //

-- The branch's latest responsible-pharmacist sign-in (EndTime NULL while signed in) with its latest absence (AbsenceEnd NULL while away).
CREATE OR REPLACE PROCEDURE uspGetRespPharmacistStatus(IN BranchID INT)
BEGIN
  SELECT r.RPID, r.ID, r.StartTime, r.EndTime, a.ID, a.AbsenceStart, a.AbsenceEnd, a.Reason
  FROM tblRespPharmacist r
  LEFT JOIN tblRespPharmacistAbsence a ON a.ID = (SELECT MAX(x.ID) FROM tblRespPharmacistAbsence x WHERE x.RPRecordID = r.ID)
  WHERE r.BranchID = BranchID AND r.StartTime IS NOT NULL ORDER BY r.StartTime DESC, r.ID DESC LIMIT 1;
END //
DELIMITER ;
