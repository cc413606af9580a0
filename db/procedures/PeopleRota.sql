DELIMITER //
-- The site's rota dates, latest first (date in column 2).
CREATE OR REPLACE PROCEDURE uspGetClientSectionRotaDates(IN ClientSectionID INT)
BEGIN
  SELECT r.ClientSectionID, COUNT(DISTINCT r.EmployeeID) AS Employees, r.EffectiveFrom
  FROM tblRota r WHERE r.ClientSectionID = ClientSectionID GROUP BY r.ClientSectionID, r.EffectiveFrom ORDER BY r.EffectiveFrom DESC;
END //

CREATE OR REPLACE PROCEDURE uspGetEmployeeRotaDates(IN EmployeeID VARCHAR(10))
BEGIN
  SELECT DISTINCT r.EffectiveFrom FROM tblRota r WHERE r.EmployeeID = EmployeeID ORDER BY r.EffectiveFrom DESC;
END //

-- The even week of the site's rota at EffectiveFrom becomes a copy of its odd week.
CREATE OR REPLACE PROCEDURE uspCopyOddWeekOrgRota(IN ClientSectionID INT, IN EffectiveFrom DATETIME, IN UserID VARCHAR(10))
BEGIN
  DELETE r FROM tblRota r WHERE r.ClientSectionID = ClientSectionID AND r.EffectiveFrom = DATE(EffectiveFrom) AND r.WeekType = 'E';
  INSERT INTO tblRota (ClientSectionID, EffectiveFrom, EmployeeID, WeekType, DayOfWeek, Hours, Rate, Narrative, LastUpdatedTime, LastUpdatedUser)
  SELECT r.ClientSectionID, r.EffectiveFrom, r.EmployeeID, 'E', r.DayOfWeek, r.Hours, r.Rate, r.Narrative, NOW(), UserID
  FROM tblRota r WHERE r.ClientSectionID = ClientSectionID AND r.EffectiveFrom = DATE(EffectiveFrom) AND r.WeekType = 'O';
END //

-- Starts a new rota at EffectiveFrom as a copy of the one in force before it; a rota already on that date is an error.
CREATE OR REPLACE PROCEDURE uspCopyRotaToNewEffectiveDate(IN ClientSectionId INT, IN EffectiveFrom DATETIME, IN UserID VARCHAR(10))
BEGIN
  IF EXISTS (SELECT 1 FROM tblRota r WHERE r.ClientSectionID = ClientSectionId AND r.EffectiveFrom = DATE(EffectiveFrom)) THEN
    SIGNAL SQLSTATE '45000' SET MESSAGE_TEXT = 'A rota already exists for this effective date';
  END IF;
  INSERT INTO tblRota (ClientSectionID, EffectiveFrom, EmployeeID, WeekType, DayOfWeek, Hours, Rate, Narrative, LastUpdatedTime, LastUpdatedUser)
  SELECT r.ClientSectionID, DATE(EffectiveFrom), r.EmployeeID, r.WeekType, r.DayOfWeek, r.Hours, r.Rate, r.Narrative, NOW(), UserID
  FROM tblRota r WHERE r.ClientSectionID = ClientSectionId
    AND r.EffectiveFrom = (SELECT MAX(p.EffectiveFrom) FROM tblRota p WHERE p.ClientSectionID = ClientSectionId AND p.EffectiveFrom < DATE(EffectiveFrom));
END //

-- Removes the site's rota of that date for the branch's employees (employees with no branch go too).
CREATE OR REPLACE PROCEDURE uspDeleteRotaByDate(IN BranchID INT, IN ClientSectionId INT, IN EffectiveFrom DATETIME, IN UserID VARCHAR(10))
BEGIN
  DELETE r FROM tblRota r LEFT JOIN tblThirdParty e ON e.ID = r.EmployeeID
  WHERE r.ClientSectionID = ClientSectionId AND r.EffectiveFrom = DATE(EffectiveFrom)
    AND (IFNULL(BranchID, 0) = 0 OR e.BranchID IS NULL OR e.BranchID = BranchID);
END //

-- Work entries (Type W, status 1) for the week from the rota in force each day, odd or even ISO week, for the branch's employees (or one site);
-- a day the employee already has an entry for at that site, or any absence entry, is left alone.
CREATE OR REPLACE PROCEDURE uspCreateWeeklyTimesheet(IN BranchID INT, IN WeekStartingDate DATETIME, IN ClientSectionID INT, IN UserID VARCHAR(10))
BEGIN
  INSERT INTO tblTimesheet (EmployeeID, Type, Date, OrgID, ClientSectionID, Narrative, Rate, DailyTotal, Total, Status, LastUpdatedTime, LastUpdatedUser, RowVersion)
  SELECT r.EmployeeID, 'W', d.Day, s.OrgID, s.ID, IFNULL(r.Narrative, s.Title), r.Rate, r.Hours, r.Hours, 1, NOW(), UserID, fnNextRowVersion()
  FROM (SELECT DATE(WeekStartingDate) + INTERVAL n.N DAY AS Day
        FROM (SELECT 0 AS N UNION ALL SELECT 1 UNION ALL SELECT 2 UNION ALL SELECT 3 UNION ALL SELECT 4 UNION ALL SELECT 5 UNION ALL SELECT 6) n) d
  JOIN tblClientSection s ON IFNULL(ClientSectionID, 0) = 0 OR s.ID = ClientSectionID
  JOIN tblRota r ON r.ClientSectionID = s.ID AND r.DayOfWeek = WEEKDAY(d.Day) + 1 AND r.WeekType = IF(WEEK(d.Day, 3) % 2 = 1, 'O', 'E')
    AND r.EffectiveFrom = (SELECT MAX(p.EffectiveFrom) FROM tblRota p WHERE p.ClientSectionID = s.ID AND p.EffectiveFrom <= d.Day)
  LEFT JOIN tblThirdParty e ON e.ID = r.EmployeeID
  WHERE (IFNULL(BranchID, 0) = 0 OR e.BranchID IS NULL OR e.BranchID = BranchID)
    AND NOT EXISTS (SELECT 1 FROM tblTimesheet t WHERE t.EmployeeID = r.EmployeeID AND t.Date = d.Day AND (t.ClientSectionID = s.ID OR t.Type <> 'W'));
END //

-- Employees rota'd to work on the bank holiday get it as paid holiday (Type H) for those hours instead of open work entries.
CREATE OR REPLACE PROCEDURE uspCreateBankHolidayTimesheets(IN BranchID INT, IN BankHolidayDate DATETIME, IN UserID VARCHAR(10))
BEGIN
  DECLARE vDay DATE DEFAULT DATE(BankHolidayDate);
  DELETE t FROM tblTimesheet t JOIN tblRota r ON r.EmployeeID = t.EmployeeID AND r.ClientSectionID = t.ClientSectionID
    LEFT JOIN tblThirdParty e ON e.ID = t.EmployeeID
  WHERE t.Date = vDay AND t.Type = 'W' AND t.Status < 5 AND (IFNULL(BranchID, 0) = 0 OR e.BranchID IS NULL OR e.BranchID = BranchID);
  INSERT INTO tblTimesheet (EmployeeID, Type, Date, OrgID, ClientSectionID, Narrative, Rate, DailyTotal, Total, Status, LastUpdatedTime, LastUpdatedUser, RowVersion)
  SELECT r.EmployeeID, 'H', vDay, s.OrgID, s.ID, 'Bank Holiday', r.Rate, r.Hours, r.Hours, 1, NOW(), UserID, fnNextRowVersion()
  FROM tblRota r JOIN tblClientSection s ON s.ID = r.ClientSectionID LEFT JOIN tblThirdParty e ON e.ID = r.EmployeeID
  WHERE r.DayOfWeek = WEEKDAY(vDay) + 1 AND r.WeekType = IF(WEEK(vDay, 3) % 2 = 1, 'O', 'E')
    AND r.EffectiveFrom = (SELECT MAX(p.EffectiveFrom) FROM tblRota p WHERE p.ClientSectionID = r.ClientSectionID AND p.EffectiveFrom <= vDay)
    AND (IFNULL(BranchID, 0) = 0 OR e.BranchID IS NULL OR e.BranchID = BranchID)
    AND NOT EXISTS (SELECT 1 FROM tblTimesheet t WHERE t.EmployeeID = r.EmployeeID AND t.Date = vDay AND t.ClientSectionID = s.ID);
END //
DELIMITER ;
