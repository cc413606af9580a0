-- Insurance policies (005 Insurance); tblCaseInsurance and tblCaseFunding tie them to cases.
CREATE TABLE IF NOT EXISTS tblInsurance (
  ID INT AUTO_INCREMENT PRIMARY KEY, InsuranceCompanyID VARCHAR(10) NULL, PolicyNumber VARCHAR(20) NULL, PolicyType CHAR(1) NULL, PolicyExcess FLOAT NULL,
  PolicyStartDate DATETIME NULL, PolicyEndDate DATETIME NULL, ClaimRefNo VARCHAR(50) NULL, ClaimHandler VARCHAR(10) NULL, LegalExpenses CHAR(1) NULL,
  Cover CHAR(1) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL, LevelOfCover FLOAT NULL
);
