-- Calendar appointments (scheduler layout); Custom_* tie an entry to its type ('Billing', 'Inspection', ...), linked record and branch.
CREATE TABLE IF NOT EXISTS tblAppointments (
  UniqueID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, Type INT NULL, StartDate DATETIME NULL, EndDate DATETIME NULL, AllDay TINYINT(1) NOT NULL DEFAULT 0,
  Subject VARCHAR(256) NULL, Location VARCHAR(256) NULL, Description VARCHAR(2048) NULL, Status INT NULL, Label INT NULL, ResourceID VARCHAR(1000) NULL,
  ReminderInfo TEXT NULL, RecurrenceInfo TEXT NULL, OutLookEntryID VARCHAR(255) NULL, Custom_AppointmentType VARCHAR(10) NULL, Custom_SubType VARCHAR(10) NULL,
  Custom_LinkedID VARCHAR(20) NULL, Custom_BranchID INT NULL, KEY IX_tblAppointments_Custom (Custom_AppointmentType, Custom_LinkedID)
);
