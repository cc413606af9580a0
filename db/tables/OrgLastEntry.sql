-- Values last entered for a client (OrgType C) or supplier (S); NonVat/ECSupply 'Y'/'N'.
CREATE TABLE IF NOT EXISTS tblOrgLastEntry (
  OrgType CHAR(1) NOT NULL, OrgID VARCHAR(10) NOT NULL, LastVATRate DECIMAL(9,4) NULL, LastNonVat CHAR(1) NULL, LastECSupply CHAR(1) NULL,
  LastType VARCHAR(50) NULL, LastDepartment VARCHAR(50) NULL, LastISOCurrencyCode CHAR(3) NULL, LastTypeOfDocument VARCHAR(100) NULL,
  LastSubjectMatter VARCHAR(100) NULL, LastPropertyID INT NULL, PRIMARY KEY (OrgType, OrgID)
);
