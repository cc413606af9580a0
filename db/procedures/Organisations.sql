DELIMITER //
-- Organisations by name (exact, or containing Name; '' matches all), type (NULL = any) and status ('All' = any); columns in the order GetExistingOrgs reads.
CREATE OR REPLACE PROCEDURE uspGetExistingOrgs(IN Name VARCHAR(50), IN TypeOfOrg VARCHAR(10), IN ExactMatch TINYINT(1), IN Status VARCHAR(10))
BEGIN
  SELECT o.TypeOfOrganisation, o.ID, o.Name, o.AddressLine1, o.AddressLine2, o.AddressLine3, o.AddressLine4, o.AddressLine5, o.Postcode, o.Phone,
    o.Source, o.VATRegistered, o.VATNo, o.ISOCurrencyCode, o.ISOLanguageCode, o.OurAccountNo, o.Status, o.Fax, o.EmailAddress, o.TemplateType,
    o.PaymentTerms, o.PaymentTermsRecurrenceInfo, o.ISOCountryCode, o.Homepage, o.DiscountGroup, o.UserField1, o.UserField2, o.UserField3,
    o.UserField4, o.UserField5, o.AlternativeRef, o.TelOptIn, o.SMSOptIn, o.EmailOptIn
  FROM tblOrganisation o
  WHERE (IF(ExactMatch = 1, o.Name = Name, o.Name LIKE CONCAT('%', IFNULL(Name, ''), '%')))
    AND (TypeOfOrg IS NULL OR o.TypeOfOrganisation = TypeOfOrg) AND (Status IS NULL OR Status = 'All' OR o.Status = Status)
  ORDER BY o.Name;
END //
DELIMITER ;
