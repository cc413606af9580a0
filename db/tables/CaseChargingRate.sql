-- A case's own charging rates: for one user, or for every user where UserID is NULL.
CREATE TABLE IF NOT EXISTS tblCaseChargingRate (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, CaseID INT NOT NULL, UserID VARCHAR(50) NULL, ChargingRate DECIMAL(19,4) NOT NULL, KEY IX_tblCaseChargingRate (CaseID, UserID)
);
