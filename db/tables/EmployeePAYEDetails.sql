-- PAYE and bank details of an employee (one row each).
CREATE TABLE IF NOT EXISTS tblEmployeePAYEDetails (
  EmployeeID VARCHAR(10) NOT NULL PRIMARY KEY, TaxCode VARCHAR(9) NULL, NICode CHAR(1) NULL, WeekMonthOne TINYINT(1) NOT NULL DEFAULT 0,
  PaidasDirector TINYINT(1) NOT NULL DEFAULT 0, AggregatedEarnings TINYINT(1) NOT NULL DEFAULT 0, P11DRequired TINYINT(1) NOT NULL DEFAULT 0,
  PaymentMethod CHAR(1) NULL, AccountName VARCHAR(100) NULL, AccountNumber VARCHAR(20) NULL, SortCode VARCHAR(10) NULL, BankName VARCHAR(100) NULL,
  BankAddress VARCHAR(250) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL
);
