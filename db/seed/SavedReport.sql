-- The report types of MyEnums.SavedReport_*: e-mail/SMS texts are RTF, the analyses dashboards, the documents templates.
INSERT INTO SavedReportType (ReportID, ReportType, IsTemplate, IsRTF, IsDashboard) VALUES
 ('EMFT', 'Email Footer', 0, 1, 0), ('SMSFT', 'SMS Footer', 0, 1, 0), ('APAE', 'Application Accept Email', 0, 1, 0),
 ('APRE', 'Application Reject Email', 0, 1, 0), ('INV', 'Invoice', 1, 0, 0), ('STMT', 'Account Statement', 1, 0, 0),
 ('PO', 'Purchase Order', 1, 0, 0), ('QUO', 'Quotation', 1, 0, 0), ('RPO', 'Request PO', 1, 0, 0), ('SOW', 'Statement Of Works', 1, 0, 0),
 ('CRN', 'Credit Note', 1, 0, 0), ('EXA1', 'Expense Analysis 1', 0, 0, 1), ('INCA1', 'Income Analysis 1', 0, 0, 1),
 ('PRDA1', 'Product Sales Analysis 1', 0, 0, 1);
