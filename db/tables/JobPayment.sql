-- Payments against a job, in its currency and in the base currency.
CREATE TABLE IF NOT EXISTS tblJobPayment (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, JobHeaderID INT NOT NULL, PaymentDate DATETIME NULL, PaymentStatus VARCHAR(1) NULL, PaymentMethod VARCHAR(1) NULL,
  PaymentRef VARCHAR(50) NULL, ISOCurrencyCode CHAR(3) NULL, ValueNet DECIMAL(19,4) NULL, ValueVAT DECIMAL(19,4) NULL, ValueGross DECIMAL(19,4) NULL,
  BaseISOCurrencyCode CHAR(3) NULL, BaseValueNet DECIMAL(19,4) NULL, BaseValueVAT DECIMAL(19,4) NULL, BaseValueGross DECIMAL(19,4) NULL,
  BankedDate DATETIME NULL, BankAccountID INT NULL, KEY IX_tblJobPayment_Job (JobHeaderID)
);
