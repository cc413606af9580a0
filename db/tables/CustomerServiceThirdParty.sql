-- Third parties linked to a customer service case.
CREATE TABLE IF NOT EXISTS tblCustomerServiceThirdParty (
  CustomerServiceID INT NOT NULL, ThirdPartyID VARCHAR(10) NOT NULL, PRIMARY KEY (CustomerServiceID, ThirdPartyID)
);
