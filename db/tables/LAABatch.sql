-- An LAA submission batch; its billing stages carry its ID in BilledBatchNumber.
CREATE TABLE IF NOT EXISTS tblLAABatch (
  ID INT AUTO_INCREMENT PRIMARY KEY, Status VARCHAR(10) NULL, SubmissionPeriod DATETIME NULL, AreaOfLaw VARCHAR(50) NULL, BilledDate DATETIME NULL,
  TransactionCount INT NULL, ValueNet DECIMAL(19,4) NULL, ValueVAT DECIMAL(19,4) NULL, ValueGross DECIMAL(19,4) NULL, ActualValueNet DECIMAL(19,4) NULL,
  ActualValueVAT DECIMAL(19,4) NULL, ActualValueGross DECIMAL(19,4) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL
);
