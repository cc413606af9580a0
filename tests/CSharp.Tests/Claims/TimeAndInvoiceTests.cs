using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using SOLMELIN;
using Xunit;

namespace CSharp.Tests.Claims
{
    // S7: time recording, invoices with sections, lines and payments, prepayments and accruals, user time logs.
    public class TimeAndInvoiceTests
    {
        private static readonly string Conn = TestDb.Conn;

        [Fact]
        public void CaseInvoiceIsReadBackWithItsSectionsLinesAndPaymentsAndDeletedWhole()
        {
            InvoiceHeader invoice = new InvoiceHeader { BranchID = 1, Type = "I", Status = "Draft", Ref = "Costs", CaseID = TestDb.NewID(), InvoiceDate = new DateTime(2024, 7, 1),
                InvoiceNumber = 7001, PaymentTerms = 30, ISOCurrencyCode = "GBP", BaseISOCurrencyCode = "GBP" };
            invoice.AddUpdate(Conn, "U1");
            InvoiceSection section = new InvoiceSection { InvoiceHeaderID = invoice.ID, Description = "Profit costs" };
            section.AddUpdate(Conn, "U1");
            new InvoiceDetail { InvoiceSectionID = section.ID, Description1 = "Attendance", UnitPrice = 150m, Quantity = 2.5m, VATRate = 20m }.AddUpdate(Conn, "U1", 7001, invoice.InvoiceDate.Value, "GBP", "GBP");
            new InvoiceDetail { InvoiceSectionID = section.ID, Description1 = "Court fee", UnitPrice = 100m, Quantity = 1m, VATRate = 20m, TaxIncludedInUnitPrice = true }.AddUpdate(Conn, "U1", 7001, invoice.InvoiceDate.Value, "GBP", "GBP");
            new InvoicePayment { InvoiceHeaderID = invoice.ID, PaymentDate = new DateTime(2024, 7, 20), PaymentStatus = 'P', PaymentMethod = 'B', ValueNet = 375m, ValueVAT = 75m, ValueGross = 450m }
                .AddUpdate(Conn, "U1", 1, invoice.CaseID.Value, "C1", 7001, 0, 0, null, null);
            invoice.Status = "Issued";
            invoice.UpdateStatus(Conn, "U2");

            InvoiceHeader read = new InvoiceHeader { ID = invoice.ID };
            read.Read(Conn, "U1");
            Assert.Equal(new object[] { "I", "Issued", invoice.CaseID, 7001, 30, "GBP", "U1", "U2", false }, new object[] { read.Type, read.Status, read.CaseID, read.InvoiceNumber,
                read.PaymentTerms, read.ISOCurrencyCode, read.AddedUserID, read.LastUpdatedUser, read.Deleted });
            Assert.Null(read.Flag);
            List<InvoiceDetail> lines = Assert.Single(read.InvoiceSections).InvoiceDetails;
            Assert.Equal(new decimal?[] { 375m, 75m, 450m, 83.33m, 16.67m, 100m }, lines.SelectMany(l => new[] { l.ValueNet, l.ValueVAT, l.ValueGross }));
            Assert.Equal(lines[0].ValueGross, lines[0].BaseCurrencyValueGross);
            InvoicePayment paid = Assert.Single(read.InvoicePayments);
            Assert.Equal(new object[] { 'P', 'B', 450m, 0 }, new object[] { paid.PaymentStatus, paid.PaymentMethod, paid.ValueGross, paid.TransactionID });

            invoice.Delete(Conn);
            Assert.Empty(section.GetInvoiceDetails(Conn, section.ID));
            Assert.Empty(invoice.GetInvoicePayments(Conn, invoice.ID));
            InvoiceHeader gone = new InvoiceHeader { ID = invoice.ID };
            gone.Read(Conn, "U1");
            Assert.Null(gone.Type);
        }

        [Fact]
        public void TimeEntryCostsWholeUnitsAtTheChargingRateAndIsListedForItsCase()
        {
            int caseID = TestDb.NewID();
            Billing entry = new Billing { CaseID = caseID, FeeEarnerID = "FE1", StartTime = new DateTime(2024, 3, 1, 9, 0, 0), EndTime = new DateTime(2024, 3, 1, 9, 20, 0),
                ActiveTimeSeconds = 1000, TypeofEntry = "T", TypeOfWork = "Preparation", Narrative = "Drafting", beAMail = true, NonChargeable = true };
            try
            {
                entry.AddUpdate(Conn, "U1", 150m, 6);
                entry.Narrative = "Drafting witness statement";
                entry.AddUpdate(Conn, "U1", 150m, 6);

                Billing read = new Billing { ID = entry.ID };
                read.Read(Conn, "U1");
                Assert.Equal(new object[] { caseID, 3, 45m, 1200, "Drafting witness statement", "Preparation", true, true },
                    new object[] { read.CaseID, read.NoOfUnits, read.Cost, read.ElapsedTimeSeconds, read.Narrative, read.TypeOfWork, read.beAMail, read.NonChargeable });
                Assert.Equal(entry.ID, (int)Assert.Single(entry.RetrieveBillingByCaseID(Conn, caseID, default(DateTime)).Rows.Cast<DataRow>())["ID"]);
                Assert.Equal(0, entry.RetrieveBillingByCaseID(Conn, caseID, DateTime.Now.AddDays(1)).Rows.Count);
                Assert.Equal(0, entry.RetrieveBillingtoTransfer(Conn, caseID, default(DateTime)).Rows.Count);
            }
            finally
            {
                entry.Delete(Conn, "U1");
            }
            Assert.Equal(0, entry.RetrieveBillingByCaseID(Conn, caseID, default(DateTime)).Rows.Count);
        }

        [Fact]
        public void PrePaymentsAreReadAndDeletedPerExpenseOnly()
        {
            int expenseID = TestDb.NewID(), incomeID = TestDb.NewID();
            PrePayAccrual spec = new PrePayAccrual();
            try
            {
                foreach (int year in new[] { 2025, 2024 })
                    new PrePayAccrual { Type = "P", ExpenseID = expenseID, TransactionValue = 1200m, FinYearStart = new DateTime(year, 4, 1), NoOfDays = 90, Value = 295.89m }.AddUpdate(Conn, "U1");
                PrePayAccrual accrual = new PrePayAccrual { Type = "A", IncomeId = incomeID, TransactionDate = new DateTime(2024, 3, 31), Value = 40m };
                accrual.AddUpdate(Conn, "U1");

                List<PrePayAccrual> forExpense = spec.ReadByID(Conn, expenseID, 0, 0);
                Assert.Equal(new[] { 2024, 2025 }, forExpense.Select(p => p.FinYearStart.Year));
                Assert.All(forExpense, p => Assert.Equal(295.89m, p.Value));

                spec.DeleteByID(Conn, expenseID, 0, 0);
                Assert.Empty(spec.ReadByID(Conn, expenseID, 0, 0));
                PrePayAccrual read = new PrePayAccrual { ID = accrual.ID };
                read.Read(Conn, "U1");
                Assert.Equal(new object[] { "A", incomeID, 0, 40m, "U1" }, new object[] { read.Type, read.IncomeId, read.ExpenseID, read.Value, read.LastUpdatedUser });
            }
            finally
            {
                spec.DeleteByID(Conn, expenseID, 0, 0);
                spec.DeleteByID(Conn, 0, incomeID, 0);
            }
        }

        [Fact]
        public void UserTimeLogEntryIsClosedByAnUpdate()
        {
            UserTimeLog log = new UserTimeLog { Type = "W", StartTime = new DateTime(2024, 3, 1, 9, 0, 0) };
            log.AddUpdate(Conn, "U" + TestDb.NewID());
            try
            {
                log.EndTime = new DateTime(2024, 3, 1, 17, 30, 0);
                log.AddUpdate(Conn, "U9");
                UserTimeLog read = new UserTimeLog { ID = log.ID };
                read.Read(Conn, "U9");
                Assert.StartsWith("U", read.UserID);
                Assert.NotEqual("U9", read.UserID);
                Assert.Equal(new object[] { "W", log.StartTime, log.EndTime, "U9" }, new object[] { read.Type, read.StartTime, read.EndTime, read.LastUpdatedUser });
            }
            finally
            {
                log.Delete(Conn);
            }
            UserTimeLog gone = new UserTimeLog { ID = log.ID };
            gone.Read(Conn, "U9");
            Assert.Null(gone.UserID);
        }
    }
}
