-- Staff absences; AbsenceType H paid holiday, U unpaid holiday, S sickness, M maternity (as tblTimesheet.Type); each has an 'Absence' appointment.
CREATE TABLE IF NOT EXISTS tblEmployeeAbsence (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, EmployeeID VARCHAR(10) NOT NULL, AbsenceType CHAR(1) NOT NULL, AbsenceStartDate DATETIME NOT NULL,
  AbsenceEndDate DATETIME NOT NULL, AbsenceDays DECIMAL(9,2) NULL, AbsenceHours TIME NULL, TimesheetID INT NULL, Notes VARCHAR(250) NULL,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, KEY IX_tblEmployeeAbsence_Employee (EmployeeID, AbsenceStartDate)
);
