-- Specification lines: an item of the job spec list (parameter 10035) or free text, with a frequency ('N' = none).
CREATE TABLE IF NOT EXISTS tblJobSectionSpecDetail (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, SpecHeaderID INT NOT NULL, GroupName VARCHAR(50) NULL, Frequency VARCHAR(1) NULL, ItemID INT NULL,
  Details VARCHAR(250) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, KEY IX_tblJobSectionSpecDetail_Header (SpecHeaderID)
);
