DELIMITER //
-- Stores the rate of a currency against the base currency from EffectiveDate, replacing the one already held for that date.
CREATE OR REPLACE PROCEDURE uspUpdateExchangeRate(IN BaseISOCurrencyCode CHAR(3), IN ISOCurrencyCode CHAR(3), IN EffectiveDate DATETIME, IN Rate DECIMAL(19,4),
  IN UserID VARCHAR(50))
BEGIN
  IF EXISTS (SELECT 1 FROM tblExchangeRate x WHERE x.BaseISOCurrencyCode = BaseISOCurrencyCode AND x.ISOCurrencyCode = ISOCurrencyCode
      AND x.EffectiveDate = DATE(EffectiveDate)) THEN
    UPDATE tblExchangeRate x SET x.Rate = Rate, x.LastUpdatedTime = NOW(), x.LastUpdatedUser = UserID
    WHERE x.BaseISOCurrencyCode = BaseISOCurrencyCode AND x.ISOCurrencyCode = ISOCurrencyCode AND x.EffectiveDate = DATE(EffectiveDate);
  ELSE
    INSERT INTO tblExchangeRate (BaseISOCurrencyCode, ISOCurrencyCode, EffectiveDate, Rate, LastUpdatedTime, LastUpdatedUser)
    VALUES (BaseISOCurrencyCode, ISOCurrencyCode, DATE(EffectiveDate), Rate, NOW(), UserID);
  END IF;
END //

-- Newest rates first, then by age band (apprentice rows, with no band, first): GetMinimumWage takes the first that applies.
CREATE OR REPLACE PROCEDURE uspGetMinimumWageRates()
BEGIN
  SELECT m.ID, m.EffectiveDate, m.AgeUpTo, m.PayRate, m.Apprentice FROM tblMinimumWageRate m ORDER BY m.EffectiveDate DESC, m.AgeUpTo, m.ID;
END //
DELIMITER ;
