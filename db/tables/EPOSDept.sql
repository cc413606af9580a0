-- Departments of the EPOS system, keyed by the EPOS department ID.
CREATE TABLE IF NOT EXISTS tblEPOSDept (DeptID INT NOT NULL PRIMARY KEY, DeptName VARCHAR(50) NULL, LastUpdatedTime DATETIME NULL);
