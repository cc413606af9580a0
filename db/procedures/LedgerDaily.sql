DELIMITER //
-- Writes one figure of a day's till summary as the branch's memo entry of that type and day.
CREATE OR REPLACE PROCEDURE LedgerDailyMemo(IN BranchID INT, IN EntryDate DATE, IN TypeOfEntry VARCHAR(10), IN Gross DECIMAL(19,4), IN VAT DECIMAL(19,4),
  IN Description VARCHAR(255), IN UserID VARCHAR(10), IN ISOCode CHAR(3), IN BaseCode CHAR(3))
BEGIN
  INSERT INTO tblMemoEntry (BranchID, TypeOfEntry, EntryDate, NetAmount, VATAmount, GrossAmount, Description, LastUpdated, UserID, ISOCurrencyCode,
    BaseISOCurrencyCode, BaseCurrencyNetAmount, BaseCurrencyVATAmount, BaseCurrencyGrossAmount)
  VALUES (BranchID, TypeOfEntry, EntryDate, IFNULL(Gross, 0) - IFNULL(VAT, 0), IFNULL(VAT, 0), IFNULL(Gross, 0), Description, NOW(), UserID, ISOCode,
    BaseCode, LedgerBaseValue(IFNULL(Gross, 0) - IFNULL(VAT, 0), ISOCode, BaseCode, EntryDate), LedgerBaseValue(IFNULL(VAT, 0), ISOCode, BaseCode, EntryDate),
    LedgerBaseValue(IFNULL(Gross, 0), ISOCode, BaseCode, EntryDate))
  ON DUPLICATE KEY UPDATE NetAmount = VALUES(NetAmount), VATAmount = VALUES(VATAmount), GrossAmount = VALUES(GrossAmount),
    Description = VALUES(Description), LastUpdated = NOW(), UserID = VALUES(UserID), ISOCurrencyCode = VALUES(ISOCurrencyCode),
    BaseISOCurrencyCode = VALUES(BaseISOCurrencyCode), BaseCurrencyNetAmount = VALUES(BaseCurrencyNetAmount),
    BaseCurrencyVATAmount = VALUES(BaseCurrencyVATAmount), BaseCurrencyGrossAmount = VALUES(BaseCurrencyGrossAmount);
END //

-- The day's summary as memo entries; the cash sales carry the VAT ratio (the VAT rate, in percent, included in them) as their description,
-- the coupon sales the income entry ID, the end float the comments.
CREATE OR REPLACE PROCEDURE uspUpdateDailySalesSummaryData(IN BranchID INT, IN Date DATETIME, IN StartFloat DECIMAL(19,4), IN CashPayouts DECIMAL(19,4),
  IN VATRatio VARCHAR(10), IN IncomeEntryID VARCHAR(10), IN CashSale DECIMAL(19,4), IN CouponSale DECIMAL(19,4), IN CardSale DECIMAL(19,4),
  IN CashInHand DECIMAL(19,4), IN EndFloat DECIMAL(19,4), IN Comments VARCHAR(255), IN UserID VARCHAR(10), IN ISOCurrencyCode CHAR(3),
  IN BaseISOCurrencyCode CHAR(3))
BEGIN
  DECLARE d DATE DEFAULT DATE(Date);
  DECLARE r DECIMAL(19,6) DEFAULT IF(TRIM(VATRatio) REGEXP '^[0-9]+(\\.[0-9]+)?$', TRIM(VATRatio), 0);
  CALL LedgerDailyMemo(BranchID, d, 'StartFloat', StartFloat, 0, NULL, UserID, ISOCurrencyCode, BaseISOCurrencyCode);
  CALL LedgerDailyMemo(BranchID, d, 'CashPayout', CashPayouts, 0, NULL, UserID, ISOCurrencyCode, BaseISOCurrencyCode);
  CALL LedgerDailyMemo(BranchID, d, 'CashSale', CashSale, ROUND(IFNULL(CashSale, 0) * r / (100 + r), 2), VATRatio, UserID, ISOCurrencyCode,
    BaseISOCurrencyCode);
  CALL LedgerDailyMemo(BranchID, d, 'CouponSale', CouponSale, 0, IncomeEntryID, UserID, ISOCurrencyCode, BaseISOCurrencyCode);
  CALL LedgerDailyMemo(BranchID, d, 'CardSale', CardSale, 0, NULL, UserID, ISOCurrencyCode, BaseISOCurrencyCode);
  CALL LedgerDailyMemo(BranchID, d, 'CashInHand', CashInHand, 0, NULL, UserID, ISOCurrencyCode, BaseISOCurrencyCode);
  CALL LedgerDailyMemo(BranchID, d, 'EndFloat', EndFloat, 0, Comments, UserID, ISOCurrencyCode, BaseISOCurrencyCode);
END //

CREATE OR REPLACE PROCEDURE LedgerDailyMemoRead(IN BranchID INT, IN EntryDate DATE, IN TypeOfEntry VARCHAR(10))
BEGIN
  SELECT m.NetAmount, m.VATAmount, m.GrossAmount, m.Description, m.LastUpdated, m.UserID, m.ISOCurrencyCode, m.EntryDate
  FROM tblMemoEntry m WHERE m.BranchID = BranchID AND m.TypeOfEntry = TypeOfEntry AND m.EntryDate = EntryDate;
END //

-- Seven sets, in the order GetDailySalesSummaryData fills its slots.
CREATE OR REPLACE PROCEDURE uspGetDailySalesSummaryData(IN BranchID INT, IN Date DATETIME, IN ViewAdjustments TINYINT(1))
BEGIN
  CALL LedgerDailyMemoRead(BranchID, Date, 'StartFloat');
  CALL LedgerDailyMemoRead(BranchID, Date, 'CashPayout');
  CALL LedgerDailyMemoRead(BranchID, Date, 'CashSale');
  CALL LedgerDailyMemoRead(BranchID, Date, 'CouponSale');
  CALL LedgerDailyMemoRead(BranchID, Date, 'CardSale');
  CALL LedgerDailyMemoRead(BranchID, Date, 'CashInHand');
  CALL LedgerDailyMemoRead(BranchID, Date, 'EndFloat');
END //
DELIMITER ;
