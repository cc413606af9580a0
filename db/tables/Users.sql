-- Only ID and TempPassword are used here; the users table of uspReadUsers / uspGetUserDetails.
CREATE TABLE IF NOT EXISTS Users (
  ID VARCHAR(50) NOT NULL PRIMARY KEY, TempPassword VARCHAR(128) NULL
);
