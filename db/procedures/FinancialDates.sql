DELIMITER //
CREATE OR REPLACE PROCEDURE uspReadFinancialDates()
BEGIN
  SELECT f.YearName, f.YearStart, f.YearEnd, f.Q1Start, f.Q2Start, f.Q3Start, f.Q4Start FROM tblFinancialDates f ORDER BY f.YearStart;
END //

CREATE OR REPLACE PROCEDURE uspInsertFinancialDates(IN YearName VARCHAR(10), IN YearStart DATETIME, IN YearEnd DATETIME, IN Q1Start DATETIME,
  IN Q2Start DATETIME, IN Q3Start DATETIME, IN Q4Start DATETIME, IN `User` VARCHAR(50))
BEGIN
  INSERT INTO tblFinancialDates (YearName, YearStart, YearEnd, Q1Start, Q2Start, Q3Start, Q4Start, LastUpdatedTime, LastUpdatedUser)
  VALUES (YearName, YearStart, YearEnd, Q1Start, Q2Start, Q3Start, Q4Start, NOW(), `User`);
END //
DELIMITER ;
