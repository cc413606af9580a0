-- Contacts (tblThirdParty) of an organisation.
CREATE TABLE IF NOT EXISTS tblOrgContact (
  OrgID VARCHAR(10) NOT NULL, ContactID VARCHAR(10) NOT NULL, PRIMARY KEY (OrgID, ContactID), KEY IX_tblOrgContact_Contact (ContactID)
);
