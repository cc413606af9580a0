-- Next of kin of an employee: another person (tblThirdParty) and the relationship.
CREATE TABLE IF NOT EXISTS tblEmployeeNextOfKin (
  EmployeeID VARCHAR(10) NOT NULL, NextOfKinID VARCHAR(10) NOT NULL, Relationship VARCHAR(100) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL,
  PRIMARY KEY (EmployeeID, NextOfKinID), KEY IX_tblEmployeeNextOfKin_Kin (NextOfKinID)
);
