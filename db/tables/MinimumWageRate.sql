-- National minimum wage: the hourly rate from EffectiveDate for ages up to AgeUpTo, or for apprentices.
CREATE TABLE IF NOT EXISTS tblMinimumWageRate (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, EffectiveDate DATE NOT NULL, AgeUpTo INT NULL, PayRate DECIMAL(19,4) NOT NULL, Apprentice TINYINT(1) NOT NULL DEFAULT 0
);
