-- Specification headers of a job section.
CREATE TABLE IF NOT EXISTS tblJobSectionSpecHeader (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, JobSectionID INT NOT NULL, Narrative VARCHAR(250) NULL, Notes VARCHAR(2048) NULL,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, KEY IX_tblJobSectionSpecHeader_Section (JobSectionID)
);
