-- Products offered with another: a link applies where its category, subcategory and product code are NULL or match.
CREATE TABLE IF NOT EXISTS tblProductLink (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, Type CHAR(1) NULL, Status VARCHAR(10) NULL, Sequence INT NOT NULL DEFAULT 0,
  ProductCategoryID VARCHAR(10) NULL, ProductSubCategoryID VARCHAR(10) NULL, ProductCode VARCHAR(20) NULL, LinkedProductCode VARCHAR(20) NOT NULL,
  DefaultQuantity DECIMAL(18,4) NOT NULL DEFAULT 1, LastUpdatedUser VARCHAR(10) NULL, LastUpdatedTime DATETIME NULL
);
