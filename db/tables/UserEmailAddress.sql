-- A user's further email addresses (besides Users.EmailAddress).
CREATE TABLE IF NOT EXISTS tblUserEmailAddress (UserID VARCHAR(50) NOT NULL, EmailAddress VARCHAR(255) NOT NULL, PRIMARY KEY (UserID, EmailAddress), KEY IX_tblUserEmailAddress (EmailAddress));
