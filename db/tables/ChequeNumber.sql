-- Next cheque number of each branch.
CREATE TABLE IF NOT EXISTS tblChequeNumber (BranchID INT NOT NULL PRIMARY KEY, NextNumber INT NOT NULL);
