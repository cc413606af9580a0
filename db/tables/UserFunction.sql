-- Functions of the program (FunctionName as SOLMELIN.MyEnums FunctionAccess_*) whose use is granted per user (tblUserFunctionAccess).
CREATE TABLE IF NOT EXISTS tblUserFunction (ID INT NOT NULL PRIMARY KEY, FunctionName VARCHAR(100) NOT NULL, SystemID VARCHAR(10) NOT NULL);
