-- A defendant (tblThirdParty) on a case with the defendant's nominated solicitor (DNS: organisation, contact, reference).
CREATE TABLE IF NOT EXISTS tblCaseDefendant (
  CaseID INT NOT NULL, DefendantID VARCHAR(10) NOT NULL, DNSID VARCHAR(10) NULL, DNSContactID VARCHAR(10) NULL, DNSRef VARCHAR(50) NULL,
  LastUpdatedTime DATETIME NULL, PRIMARY KEY (CaseID, DefendantID)
);
