-- Customer service cases (complaints, queries) of an organisation.
CREATE TABLE IF NOT EXISTS tblCustomerService (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, Type VARCHAR(20) NULL, SubType VARCHAR(20) NULL, Priority INT NULL, Status VARCHAR(20) NULL, OpenDate DATETIME NULL,
  CloseDate DATETIME NULL, OrgID VARCHAR(10) NULL, OrgContactID VARCHAR(10) NULL, RaisedBy VARCHAR(10) NULL, AllocatedTo VARCHAR(10) NULL, OtherRef VARCHAR(50) NULL,
  Subject VARCHAR(250) NULL, Details VARCHAR(2048) NULL, ClosureDetails VARCHAR(2048) NULL, BranchID INT NULL, LastUpdatedTime DATETIME NULL,
  LastUpdatedUser VARCHAR(10) NULL, OtherInfo VARCHAR(2048) NULL, KEY IX_tblCustomerService_Org (OrgID)
);
