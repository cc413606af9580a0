-- Absence requests made by staff (portal); Status P pending, A approved, D declined.
CREATE TABLE IF NOT EXISTS tblAbsenceRequest (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, EmployeeID VARCHAR(10) NOT NULL, RequestTime DATETIME NULL, AbsenceStartDate DATETIME NULL,
  AbsenceEndDate DATETIME NULL, AbsenceDays INT NULL, Status CHAR(1) NOT NULL DEFAULT 'P', RequestNotes VARCHAR(1024) NULL, ReviewNotes VARCHAR(1024) NULL,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, KEY IX_tblAbsenceRequest_Employee (EmployeeID, Status)
);
