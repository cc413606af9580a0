-- Mobile devices registered by staff (clock-in app); one active device per employee.
CREATE TABLE IF NOT EXISTS tblEmployeeDevice (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, EmployeeID VARCHAR(10) NOT NULL, DeviceID CHAR(36) NOT NULL, ActivatedTime DATETIME NULL,
  Active TINYINT(1) NOT NULL DEFAULT 1, DeactivatedTime DATETIME NULL, DeactivatedUser VARCHAR(10) NULL, KEY IX_tblEmployeeDevice_Employee (EmployeeID, Active)
);
