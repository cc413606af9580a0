INSERT INTO tblDatabaseVersion (Version) VALUES ('5.12');

INSERT INTO tblVATRates (EffectiveDate, StandardRate, ReducedRate) VALUES
  ('2008-12-01', 15.00, 5.00),
  ('2010-01-01', 17.50, 5.00),
  ('2011-01-04', 20.00, 5.00);
