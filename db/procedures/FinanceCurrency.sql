DELIMITER //
-- The rate in force on EffectiveDate: the latest one dated on or before it; 1 for the base currency itself, NULL when none is stored.
CREATE OR REPLACE PROCEDURE uspGetExchangeRate(IN BaseISOCurrencyCode CHAR(3), IN EffectiveDate DATETIME, OUT ExchangeRate DECIMAL(19,4), IN ISOCurrencyCode CHAR(3))
BEGIN
  IF BaseISOCurrencyCode = ISOCurrencyCode THEN
    SET ExchangeRate = 1;
  ELSE
    SET ExchangeRate = (SELECT r.Rate FROM tblExchangeRate r WHERE r.BaseISOCurrencyCode = BaseISOCurrencyCode AND r.ISOCurrencyCode = ISOCurrencyCode
      AND r.EffectiveDate <= EffectiveDate ORDER BY r.EffectiveDate DESC LIMIT 1);
  END IF;
END //

CREATE OR REPLACE PROCEDURE uspReadExchangeRates()
BEGIN
  SELECT r.ID, r.BaseISOCurrencyCode, r.ISOCurrencyCode, CAST(r.EffectiveDate AS DATETIME) AS EffectiveDate, r.Rate
  FROM tblExchangeRate r ORDER BY r.BaseISOCurrencyCode, r.ISOCurrencyCode, r.EffectiveDate;
END //

-- Recomputes the base-currency values of entries in a foreign currency from the rate in force on their date.
CREATE OR REPLACE PROCEDURE uspUpdateBaseCurrencyValues(IN UserID VARCHAR(10))
BEGIN
  UPDATE tblIncome i SET i.BaseCurrencyValueNet = LedgerBaseValue(i.ValueNet, i.ISOCurrencyCode, i.BaseISOCurrencyCode, IFNULL(i.InvoiceDate, i.DateAdded)),
    i.BaseCurrencyValueVAT = LedgerBaseValue(i.ValueVAT, i.ISOCurrencyCode, i.BaseISOCurrencyCode, IFNULL(i.InvoiceDate, i.DateAdded)),
    i.BaseCurrencyValueGross = LedgerBaseValue(i.ValueGross, i.ISOCurrencyCode, i.BaseISOCurrencyCode, IFNULL(i.InvoiceDate, i.DateAdded))
  WHERE i.ISOCurrencyCode <> i.BaseISOCurrencyCode;
  UPDATE tblExpense e SET e.BaseCurrencyValueNet = LedgerBaseValue(e.ValueNet, e.ISOCurrencyCode, e.BaseISOCurrencyCode, IFNULL(e.InvoiceDate, e.DateAdded)),
    e.BaseCurrencyValueVAT = LedgerBaseValue(e.ValueVAT, e.ISOCurrencyCode, e.BaseISOCurrencyCode, IFNULL(e.InvoiceDate, e.DateAdded)),
    e.BaseCurrencyValueGross = LedgerBaseValue(e.ValueGross, e.ISOCurrencyCode, e.BaseISOCurrencyCode, IFNULL(e.InvoiceDate, e.DateAdded))
  WHERE e.ISOCurrencyCode <> e.BaseISOCurrencyCode;
  UPDATE tblMemoEntry m SET m.BaseCurrencyNetAmount = LedgerBaseValue(m.NetAmount, m.ISOCurrencyCode, m.BaseISOCurrencyCode, m.EntryDate),
    m.BaseCurrencyVATAmount = LedgerBaseValue(m.VATAmount, m.ISOCurrencyCode, m.BaseISOCurrencyCode, m.EntryDate),
    m.BaseCurrencyGrossAmount = LedgerBaseValue(m.GrossAmount, m.ISOCurrencyCode, m.BaseISOCurrencyCode, m.EntryDate)
  WHERE m.ISOCurrencyCode <> m.BaseISOCurrencyCode;
END //

DELIMITER ;
