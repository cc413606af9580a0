-- History lines of SOLMELIN.HistoryEvent against an organisation, third party and/or job; TypeofEntry is a one-letter kind.
CREATE TABLE IF NOT EXISTS tblHistory (
  ID INT AUTO_INCREMENT PRIMARY KEY, OrgID VARCHAR(50) NULL, ThirdPartyID VARCHAR(50) NULL, JobID INT NULL, HistoryUserID VARCHAR(50) NULL,
  Narrative TEXT NULL, TypeofEntry CHAR(1) NULL, FileName VARCHAR(500) NULL, EventTime DATETIME NOT NULL DEFAULT CURRENT_TIMESTAMP,
  LastUpdatedUser VARCHAR(50) NULL,
  KEY IX_tblHistory_Org (OrgID), KEY IX_tblHistory_Job (JobID)
);
