DELIMITER //
-- A value in the base currency: as it is when the currencies agree, else divided by the rate in force on the day (NULL without one).
CREATE OR REPLACE FUNCTION LedgerBaseValue(Amount DECIMAL(19,4), ISOCode CHAR(3), BaseCode CHAR(3), OnDate DATETIME) RETURNS DECIMAL(19,4)
BEGIN
  DECLARE r DECIMAL(19,6) DEFAULT NULL;
  DECLARE CONTINUE HANDLER FOR SQLEXCEPTION SET r = NULL;
  IF Amount IS NULL OR ISOCode IS NULL OR BaseCode IS NULL OR ISOCode = BaseCode THEN
    RETURN Amount;
  END IF;
  CALL uspGetExchangeRate(BaseCode, OnDate, r, ISOCode);
  RETURN IF(IFNULL(r, 0) = 0, NULL, ROUND(Amount / r, 4));
END //

-- One row: how many prepayments/accruals an expense or income is spread by.
CREATE OR REPLACE PROCEDURE LedgerPrePayAccrualCount(IN ExpenseID INT, IN IncomeID INT)
BEGIN
  DECLARE n INT;
  SELECT COUNT(*) INTO n FROM tblPrePayAccrual a
  WHERE (ExpenseID IS NOT NULL AND a.ExpenseID = ExpenseID) OR (IncomeID IS NOT NULL AND a.IncomeID = IncomeID);
  SELECT n AS PrePayAccruals;
END //

-- The product lines of an expense, with the product's codes, in the positions Expense.Read reads.
CREATE OR REPLACE PROCEDURE LedgerExpenseProducts(IN ExpenseID INT)
BEGIN
  SELECT p.ID, p.ProductCode, p.Location, p.UnitPrice, p.Quantity, p.ValueNET, p.ValueVAT, p.ValueGross, p.VATRate, p.TaxIncludedInSellingPrice,
    pr.AlternativeID, pr.BarcodeNumber, pr.Manufacturer, p.ExpenseID, p.ProductSupplierID
  FROM tblExpenseProduct p LEFT JOIN tblProduct pr ON pr.ProductCode = p.ProductCode
  WHERE p.ExpenseID = ExpenseID ORDER BY p.ID;
END //
-- The name of an organisation, else of a person, by ID.
CREATE OR REPLACE FUNCTION LedgerPartyName(PartyID VARCHAR(10)) RETURNS VARCHAR(1000)
BEGIN
  RETURN IFNULL((SELECT o.Name FROM tblOrganisation o WHERE o.ID = PartyID),
    (SELECT TRIM(CONCAT_WS(' ', t.Title, t.Forename, t.Surname)) FROM tblThirdParty t WHERE t.ID = PartyID));
END //

-- A property's name (its nickname, else its first address line).
CREATE OR REPLACE FUNCTION LedgerPropertyName(PropertyID INT) RETURNS VARCHAR(255)
BEGIN
  RETURN (SELECT IFNULL(NULLIF(p.NickName, ''), p.AddressLine1) FROM tblProperty p WHERE p.ID = PropertyID);
END //
DELIMITER ;
