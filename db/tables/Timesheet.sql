-- Daily timesheet entries of an employee, at a client site; Type W worked, H paid holiday, U unpaid holiday, S sickness, M maternity;
-- Status 1 open, 5 and above locked; RowVersion changes on every write (as SQL Server's rowversion).
CREATE TABLE IF NOT EXISTS tblTimesheet (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, EmployeeID VARCHAR(10) NOT NULL, Type CHAR(1) NOT NULL DEFAULT 'W', StartTime DATETIME NULL, EndTime DATETIME NULL,
  Date DATE NOT NULL, OrgID VARCHAR(10) NULL, ClientSectionID INT NULL, Narrative VARCHAR(255) NULL, Rate CHAR(3) NULL, BreaksTotal TIME NULL, DailyTotal TIME NULL,
  Total TIME NULL, Status SMALLINT NOT NULL DEFAULT 1, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, RowVersion BINARY(8) NULL,
  Reconciled TINYINT(1) NOT NULL DEFAULT 0, ReconciledNarrative VARCHAR(255) NULL, ReconciledUser VARCHAR(10) NULL, ReconciledTime DATETIME NULL,
  KEY IX_tblTimesheet_Employee (EmployeeID, Date), KEY IX_tblTimesheet_Section (ClientSectionID, Date)
);
CREATE SEQUENCE IF NOT EXISTS seqRowVersion;
