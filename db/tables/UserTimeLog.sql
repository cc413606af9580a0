-- A user's logged times; Type 'S' is a shift (signed in at StartTime, out at EndTime).
CREATE TABLE IF NOT EXISTS tblUserTimeLog (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, UserID VARCHAR(50) NOT NULL, Type CHAR(1) NOT NULL, StartTime DATETIME NULL, EndTime DATETIME NULL,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL, KEY IX_tblUserTimeLog_User (UserID, StartTime)
);
