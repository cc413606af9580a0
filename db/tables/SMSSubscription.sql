-- SMS reminders (e.g. MOTReminder) of a vehicle's event date; Status Active, Expired, Converted or Archived.
CREATE TABLE IF NOT EXISTS tblSMSSubscription (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, Status VARCHAR(10) NOT NULL DEFAULT 'Active', EventDate DATETIME NULL, VRN VARCHAR(10) NULL, Make VARCHAR(50) NULL,
  Model VARCHAR(50) NULL, Type VARCHAR(15) NOT NULL, Mobile VARCHAR(20) NULL, Name VARCHAR(50) NULL, LinkedJobID INT NULL, LinkedClientID VARCHAR(10) NULL,
  LastSentDate DATETIME NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, KEY IX_tblSMSSubscription (Type, Status, EventDate)
);
