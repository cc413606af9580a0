-- UK national minimum wage from April 2023 (AgeUpTo 999 = the top band; apprentice rows have no band).
INSERT INTO tblMinimumWageRate (EffectiveDate, AgeUpTo, PayRate, Apprentice) VALUES
  ('2023-04-01', 17, 5.28, 0), ('2023-04-01', 20, 7.49, 0), ('2023-04-01', 22, 10.18, 0), ('2023-04-01', 999, 10.42, 0), ('2023-04-01', NULL, 5.28, 1),
  ('2024-04-01', 17, 6.40, 0), ('2024-04-01', 20, 8.60, 0), ('2024-04-01', 999, 11.44, 0), ('2024-04-01', NULL, 6.40, 1),
  ('2025-04-01', 17, 7.55, 0), ('2025-04-01', 20, 10.00, 0), ('2025-04-01', 999, 12.21, 0), ('2025-04-01', NULL, 7.55, 1);

-- The functions whose access is granted per user (SOLMELIN.MyEnums FunctionAccess_*), in case management (system 1).
INSERT INTO tblUserFunction (ID, FunctionName, SystemID) VALUES
  (1, 'AddFinancialTransactions', '1'), (2, 'MaintainLetters', '1'), (3, 'ViewDashboards', '1'), (4, 'ViewbeADashboards', '1'), (5, 'LAABilling', '1'),
  (6, 'MaintainParameters', '1'), (7, 'MaintainUsers', '1'), (8, 'MaintainStatusList', '1'), (9, 'ImportExportData', '1'), (10, 'MaintainDynamicData', '1'),
  (11, 'MaintainCustomDates', '1'), (12, 'CaseTools', '1'), (13, 'ViewAnalysisReports', '1'), (14, 'ViewBillingReports', '1'), (15, 'ViewFinancialReports', '1'),
  (16, 'ViewReferrerReport', '1'), (17, 'MaintainAdvancedParameters', '1'), (18, 'ProcessIncomingDocs', '1'), (19, 'BetaFeature1', '1'), (20, 'BetaFeature2', '1'),
  (21, 'BetaFeature3', '1');
