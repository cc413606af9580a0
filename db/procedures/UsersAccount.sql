DELIMITER //
-- A (non-Insight) user's record in the 44 columns User.GetDetails reads; a login records the time and the user's application version.
-- InOut, StartTime and AlreadySignedInMins come from the user's shifts (tblUserTimeLog type 'S'): the open one and today's closed ones.
CREATE OR REPLACE PROCEDURE uspGetUserDetails(IN UserID VARCHAR(50), IN Login TINYINT(1), IN UsersAppVersionNumber INT)
BEGIN
  DECLARE mins INT;
  SELECT IFNULL(SUM(TIMESTAMPDIFF(MINUTE, l.StartTime, l.EndTime)), 0) INTO mins FROM tblUserTimeLog l
  WHERE l.UserID = UserID AND l.Type = 'S' AND l.EndTime IS NOT NULL AND l.StartTime >= CURDATE();
  IF Login = 1 THEN
    UPDATE Users u SET u.LastLoginTime = NOW(), u.AppVersionNumber = IFNULL(UsersAppVersionNumber, u.AppVersionNumber) WHERE u.ID = UserID;
  END IF;
  SELECT u.ID, u.Surname, u.Forename, u.MiddleName, u.Title, u.FeeEarner, u.Supervisor, u.JobTitle, CAST(u.ChargingRate AS DECIMAL(19,4)) AS ChargingRate,
    u.Password, u.AccessLevel, u.Revoked, u.EmailAddress, u.WorkPhone, u.WorkExtensionNumber, u.Mobile, u.Fax, u.AlternateID, u.AlternatePassword,
    u.OwnBranchID, u.LastUpdatedTime, u.LastUpdatedUser, NULLIF(u.DefaultCaseType, '') AS DefaultCaseType, u.Grade, u.GradeNotes,
    (SELECT MIN(r.UniqueID) FROM tblResource r WHERE r.ResourceType = 'User' AND r.ResourceID2 = u.ID) AS ResourceID, u.PendLettersAndEmails,
    u.LastPasswordChangeTime, u.ForcePasswordChange, IF(t.ID IS NULL, 'Out', 'In') AS `InOut`, u.IsAManager, u.SecureID, u.Certificate,
    (SELECT MAX(v.AppVersionNumber) FROM Users v) AS LatestAppVersion, t.StartTime,
    mins AS AlreadySignedInMins,
    u.AccessToken, u.RefreshToken, u.AccessTokenValidUntil, u.RefreshTokenValidUntil, u.LastLoginTime, u.UserType, u.TempPassword, u.FeeCategoryCode
  FROM Users u
  LEFT JOIN tblUserTimeLog t ON t.ID = (SELECT MAX(o.ID) FROM tblUserTimeLog o WHERE o.UserID = u.ID AND o.Type = 'S' AND o.EndTime IS NULL)
  WHERE u.ID = UserID;
END //

-- Signs a user in to ('In') or out of a shift. StartTime returns the open shift's start; AlreadySignedInMins the minutes of today's closed shifts.
CREATE OR REPLACE PROCEDURE uspStartStopUserTimeLog(IN `InOut` VARCHAR(3), IN UserID VARCHAR(50), OUT AlreadySignedInMins INT, OUT StartTime DATETIME)
BEGIN
  DECLARE openID INT;
  SELECT MAX(l.ID) INTO openID FROM tblUserTimeLog l WHERE l.UserID = UserID AND l.Type = 'S' AND l.EndTime IS NULL;
  IF `InOut` = 'In' THEN
    IF openID IS NULL THEN
      INSERT INTO tblUserTimeLog (UserID, Type, StartTime, LastUpdatedTime, LastUpdatedUser) VALUES (UserID, 'S', NOW(), NOW(), UserID);
      SET openID = LAST_INSERT_ID();
    END IF;
    SELECT l.StartTime INTO StartTime FROM tblUserTimeLog l WHERE l.ID = openID;
  ELSE
    UPDATE tblUserTimeLog l SET l.EndTime = NOW(), l.LastUpdatedTime = NOW(), l.LastUpdatedUser = UserID
    WHERE l.UserID = UserID AND l.Type = 'S' AND l.EndTime IS NULL;
    SET StartTime = NULL;
  END IF;
  SELECT IFNULL(SUM(TIMESTAMPDIFF(MINUTE, l.StartTime, l.EndTime)), 0) INTO AlreadySignedInMins FROM tblUserTimeLog l
  WHERE l.UserID = UserID AND l.Type = 'S' AND l.EndTime IS NOT NULL AND l.StartTime >= CURDATE();
END //

-- Old and new passwords come as SHA-512 hashes; the old one must match the current (TempPassword, else Password).
-- Returncode 0 = changed, -1 = no such user or revoked, -2 = wrong old password. CMCPortalUser is accepted as callers pass it (always 0).
CREATE OR REPLACE PROCEDURE uspChangeUserPassword(IN ID VARCHAR(50), IN CMCPortalUser TINYINT(1), IN OldPassword VARCHAR(128), IN NewPassword VARCHAR(128),
  OUT Returncode INT)
BEGIN
  DECLARE cur VARCHAR(128);
  IF NOT EXISTS (SELECT 1 FROM Users u WHERE u.ID = ID AND u.Revoked <> 'Y') THEN
    SET Returncode = -1;
  ELSE
    SELECT IFNULL(NULLIF(u.TempPassword, ''), u.Password) INTO cur FROM Users u WHERE u.ID = ID;
    IF NOT (cur <=> OldPassword) THEN
      SET Returncode = -2;
    ELSE
      UPDATE Users u SET u.TempPassword = NewPassword, u.LastPasswordChangeTime = NOW(), u.ForcePasswordChange = 0, u.LastUpdatedTime = NOW(), u.LastUpdatedUser = ID
      WHERE u.ID = ID;
      SET Returncode = 0;
    END IF;
  END IF;
END //

-- Every function with the user's access to it: F full, R read only, N none (no grant).
CREATE OR REPLACE PROCEDURE uspGetUserFunctionAccess(IN UserID VARCHAR(50))
BEGIN
  SELECT f.ID, f.FunctionName, f.SystemID, IFNULL(a.AccessType, 'N') AS AccessType
  FROM tblUserFunction f LEFT JOIN tblUserFunctionAccess a ON a.FunctionID = f.ID AND a.UserID = UserID ORDER BY f.SystemID, f.ID;
END //

-- Code, the user's fee category, the rate for the case type (else the user's own), the case type's name (parameter code 3).
CREATE OR REPLACE PROCEDURE uspGetUsersAuthorisedCaseTypes(IN UserID VARCHAR(50))
BEGIN
  SELECT c.CaseType, IFNULL(u.FeeCategoryCode, '') AS FeeCategoryCode, CAST(IFNULL(c.ChargingRate, IFNULL(u.ChargingRate, 0)) AS DECIMAL(19,4)) AS ChargingRate,
    IFNULL((SELECT MIN(p.CharValue) FROM tblParameters p WHERE p.Code = 3 AND p.ID = c.CaseType), c.CaseType) AS Description
  FROM tblUserCaseType c JOIN Users u ON u.ID = c.UserID WHERE c.UserID = UserID ORDER BY c.CaseType;
END //

-- The user's main address first, then the others.
CREATE OR REPLACE PROCEDURE uspGetUsersEmailAddresses(IN UserID VARCHAR(50))
BEGIN
  SELECT x.EmailAddress FROM (
    SELECT 0 AS k, u.EmailAddress FROM Users u WHERE u.ID = UserID AND IFNULL(u.EmailAddress, '') <> ''
    UNION ALL SELECT 1, e.EmailAddress FROM tblUserEmailAddress e WHERE e.UserID = UserID) x
  GROUP BY x.EmailAddress ORDER BY MIN(x.k), x.EmailAddress;
END //

-- The users this user acts for.
CREATE OR REPLACE PROCEDURE uspGetUserDelegates(IN UserID VARCHAR(50))
BEGIN
  SELECT d.UserID FROM tblUserDelegate d WHERE d.DelegateUserID = UserID ORDER BY d.UserID;
END //

CREATE OR REPLACE PROCEDURE uspGetUserTeams(IN UserID VARCHAR(50))
BEGIN
  SELECT t.ID, t.Name, t.Active FROM tblTeam t JOIN tblTeamMember m ON m.TeamID = t.ID WHERE m.UserID = UserID ORDER BY t.Name;
END //

CREATE OR REPLACE PROCEDURE uspGetUserSignature(IN UserID VARCHAR(50))
BEGIN
  SELECT u.Signature FROM Users u WHERE u.ID = UserID;
END //

-- The case's rate for this user, else its rate for every user; no row when the case has neither.
CREATE OR REPLACE PROCEDURE uspGetCaseChargingRate(IN CaseID INT, IN UserID VARCHAR(50))
BEGIN
  SELECT r.ChargingRate FROM tblCaseChargingRate r WHERE r.CaseID = CaseID AND (r.UserID = UserID OR r.UserID IS NULL)
  ORDER BY r.UserID IS NULL LIMIT 1;
END //

-- Open cases (not CLOSED or COPIED) the user is fee earner or supervisor of, and the user's tasks not complete (status C).
CREATE OR REPLACE PROCEDURE uspGetUserCaseAndTaskCount(IN UserID VARCHAR(50), OUT TotalFECases INT, OUT TotalSupervisorCases INT, OUT TotalTasks INT)
BEGIN
  SELECT COUNT(*) INTO TotalFECases FROM tblCase c WHERE c.FeeEarnerID = UserID AND c.Status NOT IN ('CLOSED', 'COPIED');
  SELECT COUNT(*) INTO TotalSupervisorCases FROM tblCase c WHERE c.SupervisorID = UserID AND c.Status NOT IN ('CLOSED', 'COPIED');
  SELECT COUNT(*) INTO TotalTasks FROM tblTask t WHERE t.UserID = UserID AND IFNULL(t.Status, '') <> 'C';
END //

CREATE OR REPLACE PROCEDURE uspUpdateUserAccessToken(IN UserID VARCHAR(50), IN AccessToken VARCHAR(500), IN RefreshToken VARCHAR(500),
  IN AccessTokenValidUntil DATETIME, IN RefreshTokenValidUntil DATETIME)
BEGIN
  UPDATE Users u SET u.AccessToken = AccessToken, u.RefreshToken = RefreshToken, u.AccessTokenValidUntil = AccessTokenValidUntil,
    u.RefreshTokenValidUntil = RefreshTokenValidUntil
  WHERE u.ID = UserID;
END //

-- The user whose main or further address this is (not revoked users).
CREATE OR REPLACE PROCEDURE uspGetUserIDByEmailAddress(IN EmailAddress VARCHAR(255))
BEGIN
  SELECT u.ID, IFNULL(u.Forename, '') AS Forename, IFNULL(u.Surname, '') AS Surname FROM Users u
  WHERE u.Revoked <> 'Y' AND (u.EmailAddress = EmailAddress OR EXISTS (SELECT 1 FROM tblUserEmailAddress e WHERE e.UserID = u.ID AND e.EmailAddress = EmailAddress))
  ORDER BY u.EmailAddress = EmailAddress DESC, u.ID LIMIT 1;
END //

CREATE OR REPLACE PROCEDURE uspUpdateUserCaseLastEmailAddress(IN UserID VARCHAR(50), IN CaseID INT, IN EmailAddress VARCHAR(100))
BEGIN
  IF EXISTS (SELECT 1 FROM tblUserCaseLastEmailAddress l WHERE l.UserID = UserID AND l.CaseID = CaseID) THEN
    UPDATE tblUserCaseLastEmailAddress l SET l.EmailAddress = EmailAddress, l.LastUpdatedTime = NOW() WHERE l.UserID = UserID AND l.CaseID = CaseID;
  ELSE
    INSERT INTO tblUserCaseLastEmailAddress (UserID, CaseID, EmailAddress, LastUpdatedTime) VALUES (UserID, CaseID, EmailAddress, NOW());
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspGetUserCaseLastEmailAddress(IN UserID VARCHAR(50), IN CaseID INT, OUT EmailAddress VARCHAR(100))
BEGIN
  SET EmailAddress = (SELECT l.EmailAddress FROM tblUserCaseLastEmailAddress l WHERE l.UserID = UserID AND l.CaseID = CaseID);
END //
DELIMITER ;
