-- A client (tblThirdParty) on a case with the client's employment on that case.
CREATE TABLE IF NOT EXISTS tblCaseClient (
  CaseID INT NOT NULL, ClientID VARCHAR(10) NOT NULL, EmploymentStatus CHAR(1) NULL, Profession VARCHAR(50) NULL, PayrollReference VARCHAR(15) NULL,
  PaymentPeriod CHAR(1) NULL, Salary DOUBLE NULL, EmployerID VARCHAR(10) NULL, AccountantID VARCHAR(10) NULL, StillOffWork CHAR(1) NULL, AbsentFrom DATETIME NULL,
  AbsentTo DATETIME NULL, EmployerContactID VARCHAR(10) NULL, AccountantContactID VARCHAR(10) NULL, AccountantRef VARCHAR(50) NULL,
  EmploymentPeriod VARCHAR(500) NULL, LastUpdatedTime DATETIME NULL, PRIMARY KEY (CaseID, ClientID), KEY IX_tblCaseClient_ClientID (ClientID)
);
