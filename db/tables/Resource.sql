-- Calendar (scheduler) resources; a user's resource has ResourceType 'User' and ResourceID2 the user ID.
CREATE TABLE IF NOT EXISTS tblResource (
  UniqueID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, ResourceID TEXT NULL, ResourceName VARCHAR(50) NULL, Color INT NULL, Image LONGBLOB NULL,
  ResourceID2 VARCHAR(1024) NULL, ResourceType VARCHAR(10) NULL
);
