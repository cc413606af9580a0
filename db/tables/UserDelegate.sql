-- DelegateUserID works on UserID's behalf.
CREATE TABLE IF NOT EXISTS tblUserDelegate (UserID VARCHAR(50) NOT NULL, DelegateUserID VARCHAR(50) NOT NULL, PRIMARY KEY (UserID, DelegateUserID), KEY IX_tblUserDelegate (DelegateUserID));
