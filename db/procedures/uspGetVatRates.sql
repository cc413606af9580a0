DELIMITER //
-- The rates in force today first, then the ones they replaced.
CREATE OR REPLACE PROCEDURE uspGetVatRates()
BEGIN
  SELECT v.ID, v.EffectiveDate, v.StandardRate, v.ReducedRate
  FROM tblVATRates v WHERE v.EffectiveDate <= CURDATE() ORDER BY v.EffectiveDate DESC LIMIT 2;
END //
DELIMITER ;
