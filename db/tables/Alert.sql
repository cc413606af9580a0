-- Pop-up alerts for a user and/or case (005 Alert).
CREATE TABLE IF NOT EXISTS tblAlert (
  ID INT AUTO_INCREMENT PRIMARY KEY, CaseID INT NULL, UserID VARCHAR(50) NULL, TimeAdded DATETIME NOT NULL, ExpiryTime DATETIME NULL,
  Caption VARCHAR(50) NULL, Text VARCHAR(250) NULL, ImageIndex INT NOT NULL DEFAULT 0, Displayed TINYINT(1) NOT NULL DEFAULT 0,
  KEY IX_tblAlert_UserID (UserID), KEY IX_tblAlert_CaseID (CaseID)
);
