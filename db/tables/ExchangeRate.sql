-- Monthly exchange rates (HMRC) of each currency against a base currency, one per effective date.
CREATE TABLE IF NOT EXISTS tblExchangeRate (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, BaseISOCurrencyCode CHAR(3) NOT NULL, ISOCurrencyCode CHAR(3) NOT NULL, EffectiveDate DATE NOT NULL,
  Rate DECIMAL(19,4) NOT NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL,
  UNIQUE KEY UX_tblExchangeRate (BaseISOCurrencyCode, ISOCurrencyCode, EffectiveDate)
);
