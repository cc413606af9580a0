DELIMITER //
-- Confirms the user's batch: their unconfirmed income and expenses become confirmed entries.
CREATE OR REPLACE PROCEDURE uspCompleteUserBatch(IN UserID VARCHAR(10))
BEGIN
  UPDATE tblIncome i SET i.ConfirmedEntry = 'Y', i.LastUpdatedTime = NOW(), i.LastUpdatedUser = UserID WHERE i.UserID = UserID AND i.ConfirmedEntry = 'N';
  UPDATE tblExpense e SET e.ConfirmedEntry = 'Y', e.LastUpdatedTime = NOW(), e.LastUpdatedUser = UserID WHERE e.UserID = UserID AND e.ConfirmedEntry = 'N';
END //

-- The date timesheets are double locked to, kept as setting TimesheetDoubleLockedDate (yyyy-mm-dd); NULL when never locked.
CREATE OR REPLACE PROCEDURE uspGetTimesheetDoubleLockedDate(OUT LockedDate DATETIME)
BEGIN
  SET LockedDate = (SELECT CAST(s.SettingValue AS DATETIME) FROM tblSettings s WHERE s.SettingName = 'TimesheetDoubleLockedDate');
END //

-- Posts (status 5) then double locks (status 9) every timesheet entry up to LockedDate; the lock date cannot move back.
CREATE OR REPLACE PROCEDURE uspDoubleLockTimesheets(IN LockedDate DATETIME, IN UserID VARCHAR(10))
BEGIN
  DECLARE d DATETIME;
  CALL uspGetTimesheetDoubleLockedDate(d);
  IF d IS NOT NULL AND CAST(LockedDate AS DATE) < d THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'Timesheets are already double locked to a later date';
  END IF;
  UPDATE tblTimesheet t SET t.Status = 5, t.LastUpdatedTime = NOW(), t.LastUpdatedUser = UserID, t.RowVersion = fnNextRowVersion()
  WHERE t.Date <= CAST(LockedDate AS DATE) AND t.Status < 5;
  UPDATE tblTimesheet t SET t.Status = 9, t.LastUpdatedTime = NOW(), t.LastUpdatedUser = UserID, t.RowVersion = fnNextRowVersion()
  WHERE t.Date <= CAST(LockedDate AS DATE) AND t.Status < 9;
  INSERT INTO tblSettings (SettingName, SettingValue) VALUES ('TimesheetDoubleLockedDate', DATE_FORMAT(LockedDate, '%Y-%m-%d'))
  ON DUPLICATE KEY UPDATE SettingValue = VALUES(SettingValue);
END //

CREATE OR REPLACE PROCEDURE uspGetCustomerServiceByOrg(IN OrgID VARCHAR(10))
BEGIN
  SELECT c.ID, c.Type, c.SubType, c.Priority, c.Status, c.OpenDate, c.CloseDate, c.OrgID, c.OrgContactID, c.RaisedBy, c.AllocatedTo, c.OtherRef, c.Subject,
    c.Details, c.ClosureDetails, c.LastUpdatedTime, c.LastUpdatedUser
  FROM tblCustomerService c WHERE c.OrgID = TRIM(OrgID) ORDER BY c.OpenDate DESC, c.ID DESC;
END //
-- Vehicles not yet sold.
CREATE OR REPLACE PROCEDURE uspGetVehicles_Current()
BEGIN
  SELECT v.Registration FROM tblVehicle v WHERE v.SaleDate IS NULL OR v.SaleDate > NOW() ORDER BY v.Registration;
END //

-- Current hourly-paid employees of the branch (all when BranchID <= 0) whose current standard rate is below the national minimum wage for their age today, with
-- the new rates; overtime rates scale with the standard rate where ChangeOTn is set. Mode Update ends each current rate yesterday and starts the new one today.
CREATE OR REPLACE PROCEDURE uspBatchUpdatePayRates(IN BranchID INT, IN BatchNumber INT, IN Mode VARCHAR(10), IN ChangeOT1 TINYINT(1), IN ChangeOT2 TINYINT(1),
  IN ChangeOT3 TINYINT(1), IN ChangeOT4 TINYINT(1), IN UserID VARCHAR(10))
BEGIN
  DROP TEMPORARY TABLE IF EXISTS tmpPayRate;
  CREATE TEMPORARY TABLE tmpPayRate AS
    SELECT x.*, ROUND(IF(ChangeOT1, x.HourlyRateOT1 * x.NewRateStd / x.HourlyRateStd, x.HourlyRateOT1), 4) AS NewRateOT1,
      ROUND(IF(ChangeOT2, x.HourlyRateOT2 * x.NewRateStd / x.HourlyRateStd, x.HourlyRateOT2), 4) AS NewRateOT2,
      ROUND(IF(ChangeOT3, x.HourlyRateOT3 * x.NewRateStd / x.HourlyRateStd, x.HourlyRateOT3), 4) AS NewRateOT3,
      ROUND(IF(ChangeOT4, x.HourlyRateOT4 * x.NewRateStd / x.HourlyRateStd, x.HourlyRateOT4), 4) AS NewRateOT4
    FROM (SELECT r.ID AS PayRateID, t.ID AS EmployeeID, CONCAT_WS(' ', t.Forename, t.Surname) AS Name, TIMESTAMPDIFF(YEAR, t.DateOfBirth, CURDATE()) AS Age,
        r.HourlyRateStd, r.HourlyRateOT1, r.HourlyRateOT2, r.HourlyRateOT3, r.HourlyRateOT4,
        (SELECT w.PayRate FROM tblMinimumWageRate w WHERE w.EffectiveDate <= CURDATE() AND w.Apprentice = t.Apprentice
           AND (w.AgeUpTo IS NULL OR w.AgeUpTo >= TIMESTAMPDIFF(YEAR, t.DateOfBirth, CURDATE()))
         ORDER BY w.EffectiveDate DESC, w.AgeUpTo IS NULL, w.AgeUpTo LIMIT 1) AS NewRateStd
      FROM tblEmployeePayRate r JOIN tblThirdParty t ON t.ID = r.EmployeeID
      WHERE r.EffectiveEndDate IS NULL AND r.EffectiveStartDate < CURDATE() AND r.HourlyRateStd > 0 AND (t.DateFinished IS NULL OR t.DateFinished >= CURDATE())
        AND (IFNULL(BranchID, 0) <= 0 OR t.BranchID = BranchID)) x
    WHERE x.NewRateStd > x.HourlyRateStd;
  IF Mode = 'Update' THEN
    UPDATE tblEmployeePayRate r JOIN tmpPayRate p ON p.PayRateID = r.ID
    SET r.EffectiveEndDate = CURDATE() - INTERVAL 1 DAY, r.LastUpdatedTime = NOW(), r.LastUpdatedUser = UserID;
    INSERT INTO tblEmployeePayRate (EmployeeID, EffectiveStartDate, AnnualSalary, HourlyRateStd, HourlyRateOT1, HourlyRateOT2, HourlyRateOT3, HourlyRateOT4,
      Narrative, ApprovedDate, ApprovedBy, LastUpdatedTime, LastUpdatedUser)
    SELECT p.EmployeeID, CURDATE(), NULL, p.NewRateStd, p.NewRateOT1, p.NewRateOT2, p.NewRateOT3, p.NewRateOT4, CONCAT('Minimum wage batch ', BatchNumber), NOW(), UserID,
      NOW(), UserID FROM tmpPayRate p;
  END IF;
  SELECT p.EmployeeID, p.Name, p.Age, p.HourlyRateStd, p.NewRateStd, p.HourlyRateOT1, p.NewRateOT1, p.HourlyRateOT2, p.NewRateOT2, p.HourlyRateOT3, p.NewRateOT3,
    p.HourlyRateOT4, p.NewRateOT4 FROM tmpPayRate p ORDER BY p.Name;
  DROP TEMPORARY TABLE tmpPayRate;
END //
DELIMITER ;
