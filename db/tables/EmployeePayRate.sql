-- Pay rates of an employee from EffectiveStartDate; EffectiveEndDate is the day before the next rate starts (NULL for the current one).
CREATE TABLE IF NOT EXISTS tblEmployeePayRate (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, EmployeeID VARCHAR(10) NOT NULL, EffectiveStartDate DATE NOT NULL, EffectiveEndDate DATE NULL,
  AnnualSalary DECIMAL(19,4) NULL, HourlyRateStd DECIMAL(19,4) NULL, HourlyRateOT1 DECIMAL(19,4) NULL, HourlyRateOT2 DECIMAL(19,4) NULL,
  HourlyRateOT3 DECIMAL(19,4) NULL, HourlyRateOT4 DECIMAL(19,4) NULL, Narrative VARCHAR(1024) NULL, ApprovedDate DATETIME NULL, ApprovedBy VARCHAR(10) NULL,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, KEY IX_tblEmployeePayRate_Employee (EmployeeID, EffectiveStartDate)
);
