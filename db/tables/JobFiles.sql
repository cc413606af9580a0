-- Files of a job header ('In') or of a job line ('Out').
CREATE TABLE IF NOT EXISTS tblJobFiles (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, JobHeaderID INT NULL, JobDetailID INT NULL, FileType VARCHAR(10) NULL, FileName VARCHAR(100) NULL,
  FullFilePath VARCHAR(255) NULL, KEY IX_tblJobFiles_Header (JobHeaderID), KEY IX_tblJobFiles_Detail (JobDetailID)
);
