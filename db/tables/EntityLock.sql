-- Locks on a named entity (a form or the branch) per branch, taken by uspLockRecord with RecordType 'Entity'.
CREATE TABLE IF NOT EXISTS tblEntityLock (
  BranchID INT NOT NULL, EntityName VARCHAR(50) NOT NULL, LockUser VARCHAR(10) NOT NULL, LockedTime DATETIME NOT NULL, PRIMARY KEY (BranchID, EntityName)
);
