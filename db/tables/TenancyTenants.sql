-- Tenants (organisation IDs) of a tenancy.
CREATE TABLE IF NOT EXISTS tblTenancyTenants (
  TenancyDetailsID INT NOT NULL, TenantID VARCHAR(10) NOT NULL, LastUpdatedTime DATETIME NULL, LastUpdatedUser VARCHAR(50) NULL,
  PRIMARY KEY (TenancyDetailsID, TenantID)
);
