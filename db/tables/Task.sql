-- Tasks and reminders; Status/Type/Priority are one-letter codes, Overdue and AutoReminder 'Y'/'N'.
CREATE TABLE IF NOT EXISTS tblTask (
  ID INT AUTO_INCREMENT PRIMARY KEY, Status CHAR(1) NULL, Type CHAR(1) NULL, UserID VARCHAR(50) NULL, LinkedReference VARCHAR(20) NULL,
  Task VARCHAR(1000) NULL, Priority CHAR(1) NULL, StartDate DATETIME NULL, DueDate DATETIME NULL, CompletedDate DATETIME NULL,
  Overdue CHAR(1) NULL, AutoReminder CHAR(1) NULL, ReminderDate DATETIME NULL, UpdateTime DATETIME NULL, UpdateUser VARCHAR(50) NULL,
  CompletedUser VARCHAR(50) NULL, ExpireOnOpen TINYINT(1) NOT NULL DEFAULT 0, AppointmentID INT NULL,
  KEY IX_tblTask_Type (Type, Status), KEY IX_tblTask_Linked (LinkedReference), KEY IX_tblTask_User (UserID)
);
