-- Case headers as far as 005 reads them: status (SOLMELIN.MyEnums Status_*), fee earner and supervisor.
CREATE TABLE IF NOT EXISTS tblCase (
  ID INT NOT NULL AUTO_INCREMENT PRIMARY KEY, Status VARCHAR(20) NOT NULL DEFAULT 'NEW', FeeEarnerID VARCHAR(50) NULL, SupervisorID VARCHAR(50) NULL,
  KEY IX_tblCase_FeeEarner (FeeEarnerID), KEY IX_tblCase_Supervisor (SupervisorID)
);
