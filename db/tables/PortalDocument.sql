-- Documents uploaded through the web portal for an entity (Type + LinkedID), with the task raised to review them.
CREATE TABLE IF NOT EXISTS tblPortalDocument (
  ID INT AUTO_INCREMENT PRIMARY KEY, Type VARCHAR(10) NULL, LinkedID VARCHAR(20) NULL, FolderName VARCHAR(250) NULL, DocumentName VARCHAR(250) NULL,
  Status VARCHAR(10) NULL, DocumentType VARCHAR(50) NULL, TaskID INT NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL,
  KEY IX_tblPortalDocument_Linked (Type, LinkedID)
);
