-- Sections of a job; ParentID is the job's client section.
CREATE TABLE IF NOT EXISTS tblJobSection (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, JobHeaderID INT NOT NULL, Narrative VARCHAR(250) NULL, ClientSectionID INT NULL, Notes VARCHAR(2048) NULL,
  Number1 DECIMAL(11,4) NULL, Number2 DECIMAL(11,4) NULL, Number3 DECIMAL(11,4) NULL, Number4 DECIMAL(11,4) NULL, Number5 DECIMAL(11,4) NULL, Number6 DECIMAL(11,4) NULL,
  OrgID VARCHAR(10) NULL, PersonID VARCHAR(10) NULL, ParentID INT NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL,
  KEY IX_tblJobSection_Job (JobHeaderID)
);
