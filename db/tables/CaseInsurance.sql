-- The insurance of a case's client (ClientID) or of another person on the case (PersonID: defendant, ...).
CREATE TABLE IF NOT EXISTS tblCaseInsurance (
  ID INT AUTO_INCREMENT PRIMARY KEY, CaseID INT NOT NULL, InsuranceID INT NOT NULL, ClientID VARCHAR(10) NULL, PersonID VARCHAR(10) NULL,
  KEY IX_tblCaseInsurance_Case (CaseID), KEY IX_tblCaseInsurance_Insurance (InsuranceID)
);
