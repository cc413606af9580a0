-- Selling price of a product, one row per currency.
CREATE TABLE IF NOT EXISTS tblProductPrice (
  ProductCode VARCHAR(20) NOT NULL, ISOCurrencyCode CHAR(3) NOT NULL, BaseISOCurrencyCode CHAR(3) NULL, SellingPrice DECIMAL(19,4) NOT NULL DEFAULT 0,
  MinimumCharge DECIMAL(19,4) NOT NULL DEFAULT 0, TaxIncludedInSellingPrice TINYINT(1) NOT NULL DEFAULT 0, LastUpdatedUser VARCHAR(10) NULL,
  LastUpdatedTime DATETIME NULL, PRIMARY KEY (ProductCode, ISOCurrencyCode)
);
