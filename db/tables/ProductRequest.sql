-- Products requested for a client; Status a one-letter code, processing fields set when handled.
CREATE TABLE IF NOT EXISTS tblProductRequest (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, ClientID VARCHAR(10) NULL, ClientSectionID INT NULL, Narrative VARCHAR(1024) NULL, ProductCode VARCHAR(20) NULL,
  Quantity DECIMAL(18,4) NULL, Status CHAR(1) NULL, RequestedDate DATETIME NULL, RequestedComments VARCHAR(1024) NULL, RequiredBy DATETIME NULL,
  ProcessedBy VARCHAR(10) NULL, ProcessedDate DATETIME NULL, ProcessedComments VARCHAR(1024) NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(10) NULL,
  KEY IX_tblProductRequest_Client (ClientID)
);
