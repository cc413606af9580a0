-- Discount percentage of a discount group (parameter 10075) on a product category (parameter 10036).
CREATE TABLE IF NOT EXISTS tblDiscountRate (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, DiscountGroup VARCHAR(20) NOT NULL, Category VARCHAR(20) NOT NULL, DiscountPercentage DECIMAL(9,4) NOT NULL DEFAULT 0,
  LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL, UNIQUE KEY UX_tblDiscountRate (DiscountGroup, Category)
);
