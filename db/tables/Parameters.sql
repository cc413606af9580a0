-- System parameters keyed by Code, ID and SubID (code 50 = branches, 10047 = currencies, ...).
CREATE TABLE IF NOT EXISTS tblParameters (
  Code INT NOT NULL, ID VARCHAR(50) NOT NULL, SubID VARCHAR(50) NULL, CharValue VARCHAR(255) NULL, IntValue INT NULL, RealValue FLOAT NULL,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL, TextValue TEXT NULL, DateRange INT NULL,
  KEY IX_tblParameters (Code, ID, SubID)
);
