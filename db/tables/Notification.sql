-- Notifications for a portal user (ThirdPartyID); deleting marks them Deleted.
CREATE TABLE IF NOT EXISTS tblNotification (
  ID INT AUTO_INCREMENT PRIMARY KEY, Type CHAR(1) NULL, ThirdPartyID VARCHAR(10) NULL, Subject VARCHAR(50) NULL, Message VARCHAR(1000) NULL,
  ExpiryTime DATETIME NULL, DeletedTime DATETIME NULL, DeletedUserID VARCHAR(10) NULL, AddedUserID VARCHAR(10) NULL, AddedTime DATETIME NOT NULL,
  Deleted TINYINT(1) NOT NULL DEFAULT 0, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, NotificationRead TINYINT(1) NULL,
  ForceConfirmation TINYINT(1) NOT NULL DEFAULT 0, PortalFilename VARCHAR(500) NULL, LinkedOrgID VARCHAR(10) NULL, KEY IX_tblNotification_ThirdPartyID (ThirdPartyID)
);
