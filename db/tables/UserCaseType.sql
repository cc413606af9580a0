-- Case types (parameter code 3) a user may work on, with the user's charging rate for each (NULL: the user's own rate).
CREATE TABLE IF NOT EXISTS tblUserCaseType (UserID VARCHAR(50) NOT NULL, CaseType VARCHAR(10) NOT NULL, ChargingRate DECIMAL(19,4) NULL, PRIMARY KEY (UserID, CaseType));
