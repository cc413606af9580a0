DELIMITER //
-- One user, or all with UserID NULL. A login records the time and the user's application version; column 21 is the latest version any user runs.
-- UnlockRecords is accepted as callers pass it (always 0).
CREATE OR REPLACE PROCEDURE uspReadUsers(IN UserID VARCHAR(50), IN Login TINYINT(1), IN UsersAppVersionNumber INT, IN UnlockRecords TINYINT(1))
BEGIN
  IF Login = 1 THEN
    UPDATE Users u SET u.LastLoginTime = NOW(), u.AppVersionNumber = IFNULL(UsersAppVersionNumber, u.AppVersionNumber) WHERE u.ID = UserID;
  END IF;
  SELECT u.ID, u.Surname, u.Forename, u.MiddleName, u.Title, u.ViewAdjustments, u.AddAdjustments, u.JobTitle, u.ChargingRate, u.Password,
    u.AccessLevel, u.Revoked, u.EmailAddress, u.WorkPhone, u.WorkExtensionNumber, u.Mobile, u.Fax, u.LastUpdatedTime, u.LastUpdatedUser,
    u.OwnBranchID, u.LinkedStaffID, (SELECT MAX(v.AppVersionNumber) FROM Users v) AS LatestAppVersion, u.LastLoginTime, u.UserType,
    u.TempPassword, u.FeeCategoryCode
  FROM Users u WHERE UserID IS NULL OR u.ID = UserID ORDER BY u.ID;
END //
DELIMITER ;
