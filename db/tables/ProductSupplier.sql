-- Supplier cost prices of a product; BaseCurrencyCostPrice is the cost in the base currency at the rate of the day it was saved.
CREATE TABLE IF NOT EXISTS tblProductSupplier (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, ProductCode VARCHAR(20) NOT NULL, SupplierID VARCHAR(10) NULL, CostPrice DECIMAL(19,4) NOT NULL DEFAULT 0,
  SupplierProductCode VARCHAR(20) NULL, Notes VARCHAR(254) NULL, LastUpdatedUser VARCHAR(10) NULL, LastUpdatedTime DATETIME NULL,
  MinimumCharge DECIMAL(19,4) NOT NULL DEFAULT 0, ISOCurrencyCode CHAR(3) NULL, BaseCurrencyCostPrice DECIMAL(19,4) NULL, BaseISOCurrencyCode CHAR(3) NULL,
  KEY IX_tblProductSupplier_Product (ProductCode), KEY IX_tblProductSupplier_Supplier (SupplierID)
);
