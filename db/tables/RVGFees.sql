-- RVG fee table per fee date range: the 1.0 fee for a matter value up to ValueLimit.
CREATE TABLE IF NOT EXISTS tblRVGFees (
  ID INT AUTO_INCREMENT PRIMARY KEY, DateRange INT NOT NULL, ValueLimit DECIMAL(19,4) NOT NULL, Fee DECIMAL(19,4) NOT NULL,
  UNIQUE KEY UX_RVGFees (DateRange, ValueLimit)
);
