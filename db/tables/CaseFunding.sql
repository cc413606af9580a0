-- Funding of a case, one per case; InsuranceID and MembershipOrganisationInsuranceID are tblInsurance rows.
CREATE TABLE IF NOT EXISTS tblCaseFunding (
  CaseID INT NOT NULL PRIMARY KEY, FundingUndertaken CHAR(1) NULL, CFA CHAR(1) NULL, CFADate DATETIME NULL, InsurancePolicyTaken CHAR(1) NULL,
  InsuranceID INT NULL, PreimiumsStaged CHAR(1) NULL, IncreasingPoint VARCHAR(255) NULL, MembershipOrganisationAgreement CHAR(1) NULL,
  MembershipOrganisationInsuranceID INT NULL, OtherFunding CHAR(1) NULL, OtherFundingDetails VARCHAR(255) NULL, ConsideredFreeLegalExpIns CHAR(1) NULL,
  BillingType CHAR(1) NULL, LastUpdatedTime DATETIME NULL
);
