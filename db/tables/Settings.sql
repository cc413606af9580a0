-- One row per setting read by uspGetSettings; credentials are TDES-encrypted in SettingValue.
CREATE TABLE IF NOT EXISTS tblSettings (
  SettingName VARCHAR(100) NOT NULL PRIMARY KEY, SettingValue VARCHAR(1000) NULL, SecondaryValue VARCHAR(255) NULL,
  IntValue INT NULL, DecimalValue DECIMAL(18,4) NULL, StringValue VARCHAR(1000) NULL
);
