using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using SOLMELIN;
using Xunit;

namespace CSharp.Tests.Claims
{
    // S6: LAA billing stages claim recorded work under the claim code's limit (the fee schedules of db/seed/LAA.sql), batches take stages, CRM7 claims, RVG fees.
    public class LAABillingTests
    {
        private static readonly string Conn = TestDb.Conn;
        private static readonly VATRates Vat = new VATRates { Standard = 20 };

        private static int Work(int pCaseID, string pType, decimal pCost, bool pNonChargeable = false)
        {
            return new Billing { CaseID = pCaseID, FeeEarnerID = "FE1", EndTime = new DateTime(2024, 3, 1, 10, 0, 0), TypeOfWork = pType, Cost = pCost,
                NonChargeable = pNonChargeable, Narrative = pType }.AddUpdate(Conn, "U1", 0m, 6);
        }

        private static List<Transaction> ToClaim(int pCaseID)
        {
            return new Billing().RetrieveBillingtoTransfer(Conn, pCaseID, default(DateTime)).Rows.Cast<DataRow>().Select(r => new Transaction { ID = (int)r["ID"],
                CodeUnitOfWorkType = (string)r["TypeOfWork"], ValueNET = (decimal)r["Cost"], ValueVAT = (decimal)r["Cost"] / 5, ValueGross = (decimal)r["Cost"] * 1.2m }).ToList();
        }

        private static DataTable Ids(params int[] pIds)
        {
            DataTable t = new DataTable();
            t.Columns.Add("ID", typeof(int));
            foreach (int id in pIds) t.Rows.Add(id);
            return t;
        }

        private static void CleanUp(int pCaseID)
        {
            TestDb.Exec("DELETE FROM tblCRM7Details WHERE CaseID = @p0; DELETE FROM LAACaseBillingStage WHERE CaseID = @p0; DELETE FROM tblBilling WHERE CaseID = @p0", pCaseID);
        }

        [Fact]
        public void BillingStageClaimsTheCasesChargeableWorkCappedAtTheClaimCodeLimit()
        {
            int caseID = TestDb.NewID();
            try
            {
                Work(caseID, "Attendance", 200m); Work(caseID, "Preparation", 150m); Work(caseID, "Travel", 50m); Work(caseID, "Attendance", 99m, true);
                LAACaseBillingStage lister = new LAACaseBillingStage();
                DataRow current = lister.GetLAACaseBillingStages(Conn, "Case", true, false, caseID, 0, null).Rows[0];
                Assert.Equal(new object[] { 0, "Current", 350m, 50m }, new[] { current["ID"], current["BillingStage"], current["CostsValueNET"], current["TravelNet"] });

                LAACaseBillingStage stage = new LAACaseBillingStage { CaseID = caseID, ClaimCode = "INVC", BillingStage = "Final", FeeEarner = "FE1" };
                stage.AddCaseBillingStage(Conn, "U1", ToClaim(caseID), null, "LON", null, 1, "FIXED", Vat, default(PoliceStationSchemeFees));

                LAACaseBillingStage read = new LAACaseBillingStage { ID = stage.ID };
                read.Read(Conn);
                Assert.Equal(new decimal?[] { 350m, 70m, 420m, 350m, 50m, 350m }, new[] { read.ClaimedValueNet, read.ClaimedValueVAT, read.ClaimedValueGross, read.CostsValueNet, read.TravelNet, read.CoreCosts });
                Assert.Equal(400m, read.ActualValueNet);
                Assert.Equal("INVC", read.ClaimCode);
                Assert.Null(read.BilledBatchNumber);
                Assert.Empty(ToClaim(caseID));
                DataTable stages = lister.GetLAACaseBillingStages(Conn, "Case", true, false, caseID, 0, null);
                Assert.Equal(new object[] { 0, stage.ID }, stages.Rows.Cast<DataRow>().Select(r => r["ID"]));
                Assert.Equal(0m, stages.Rows[0]["CostsValueNET"]);
            }
            finally
            {
                CleanUp(caseID);
            }
        }

        [Theory]
        [InlineData(300, false, 250)]
        [InlineData(500, false, 450)]
        [InlineData(900, true, 900)]
        public void MagistratesCourtStageClaimsTheSeededStandardFeeUntilTheCostsPassTheHigherLimit(decimal pCosts, bool pExceeded, decimal pClaimed)
        {
            int caseID = TestDb.NewID();
            try
            {
                Work(caseID, "Attendance", pCosts);
                List<DateRange> ranges = new List<DateRange> { new DateRange { ID = 1, Type = MyEnums.Parm_DateRanges_LAAFeeSetsAndLimits, StartDate = new DateTime(2020, 1, 1), EndDate = new DateTime(2030, 12, 31) } };
                LAACaseBillingStage stage = new LAACaseBillingStage { CaseID = caseID, ClaimCode = "PROM", BillingStage = "Final", FeeEarner = "FE1", RepresentationOrderDate = new DateTime(2024, 3, 1), StandardFeeCategory = "1A" };
                stage.AddCaseBillingStage(Conn, "U1", ToClaim(caseID), null, "LON", ranges, 1, "MAGCOURT", Vat, default(PoliceStationSchemeFees));

                LAACaseBillingStage read = new LAACaseBillingStage { ID = stage.ID };
                read.Read(Conn);
                Assert.Equal(new object[] { pExceeded, pClaimed, pClaimed / 5 }, new object[] { read.ThresholdExceeded, read.ClaimedValueNet, read.ClaimedValueVAT });
            }
            finally
            {
                CleanUp(caseID);
            }
        }

        [Fact]
        public void DeletingAStageFreesItsWorkAndDropsItsCRM7Claim()
        {
            int caseID = TestDb.NewID();
            try
            {
                int work = Work(caseID, "Attendance", 120m);
                LAACaseBillingStage stage = new LAACaseBillingStage { CaseID = caseID, BillingStage = "Interim" };
                stage.AddUpdate(Conn, "U1", Ids(work));
                Assert.Empty(ToClaim(caseID));

                CRM7Details crm7 = new CRM7Details { CaseID = caseID, CaseBillingStageID = stage.ID, Category = "2", Cat2_CrackedTrial = true, PPECount = 40,
                    DateApplicationReceived = new DateTime(2024, 2, 1), RelevantCaseInfo = new string('x', 3000), Status = "Draft", UpliftPercentage = 50 };
                crm7.AddUpdate(Conn, "U1");
                CRM7Details read = new CRM7Details { ID = crm7.ID };
                read.Read(Conn, "U1");
                Assert.Equal(new object[] { caseID, stage.ID, "2", true, false, 40, new DateTime(2024, 2, 1), 3000, "Draft", 50, "U1" },
                    new object[] { read.CaseID, read.CaseBillingStageID, read.Category, read.Cat2_CrackedTrial, read.Cat1_GuiltyPlea, read.PPECount,
                        read.DateApplicationReceived, read.RelevantCaseInfo.Length, read.Status, read.UpliftPercentage, read.LastUpdatedUser });
                DataRow listed = Assert.Single(crm7.GetCRM7List(Conn, caseID).Rows.Cast<DataRow>());
                Assert.Equal("Interim", listed["BillingStage"]);

                stage.Delete(Conn);
                Assert.Equal(work, Assert.Single(ToClaim(caseID)).ID);
                Assert.Equal(0, crm7.GetCRM7List(Conn, caseID).Rows.Count);
            }
            finally
            {
                CleanUp(caseID);
            }
        }

        [Fact]
        public void BatchTakesItsStagesAndDeletingItReleasesThem()
        {
            int caseID = TestDb.NewID();
            LAABatch batch = new LAABatch { Status = "Open", SubmissionPeriod = new DateTime(2024, 4, 1), AreaOfLaw = "CRIME LOWER", BilledDate = new DateTime(2024, 4, 5),
                TransactionCount = 2, ValueNet = 500m, ValueVAT = 100m, ValueGross = 600m };
            try
            {
                LAACaseBillingStage a = new LAACaseBillingStage { CaseID = caseID, ClaimedValueNet = 200m }, b = new LAACaseBillingStage { CaseID = caseID, ClaimedValueNet = 300m };
                a.AddUpdate(Conn, "U1", Ids(0));
                b.AddUpdate(Conn, "U1", Ids(0));
                batch.AddUpdate(Conn, "U1", Ids(a.ID, b.ID));

                LAACaseBillingStage read = new LAACaseBillingStage { ID = b.ID };
                read.Read(Conn);
                Assert.Equal(batch.ID, read.BilledBatchNumber);
                Assert.Equal(new DateTime(2024, 4, 5), read.BilledDate);
                Assert.Equal(new DateTime(2024, 4, 1), read.SubmissionMonth);
                Assert.Equal(2, a.GetLAACaseBillingStages(Conn, "Batch", false, false, 0, batch.ID, null).Rows.Count);
                Assert.Equal(0, a.GetLAACaseBillingStages(Conn, "Case", false, false, caseID, 0, null).Rows.Count);
                LAABatch readBatch = new LAABatch { ID = batch.ID };
                readBatch.Read(Conn);
                Assert.Equal(new object[] { "Open", "CRIME LOWER", 2, 600m }, new object[] { readBatch.Status, readBatch.AreaOfLaw, readBatch.TransactionCount, readBatch.ValueGross });
                DataTable batches = batch.GetLAABatches(Conn, true);
                Assert.Equal(new object[] { 0, "Current" }, new[] { batches.Rows[0]["ID"], batches.Rows[0]["Status"] });
                Assert.Contains(batches.Rows.Cast<DataRow>(), r => (int)r["ID"] == batch.ID);

                batch.Delete(Conn);
                Assert.Equal(2, a.GetLAACaseBillingStages(Conn, "Case", false, false, caseID, 0, null).Rows.Count);
                Assert.DoesNotContain(batch.GetLAABatches(Conn, false).Rows.Cast<DataRow>(), r => (int)r["ID"] == batch.ID);
            }
            finally
            {
                batch.Delete(Conn);
                CleanUp(caseID);
            }
        }

        [Fact]
        public void RVGFeeIsTheFirstValueStepHoldingTheAmountAtTheRate()
        {
            List<DateRange> ranges = new List<DateRange> { new DateRange { ID = 1, Type = MyEnums.Parm_DateRanges_RVGFees, StartDate = new DateTime(2021, 1, 1), EndDate = new DateTime(2030, 12, 31) } };
            (List<RVGFee> cache, decimal fee) = new RVGFee().GetRVGFee(ranges, null, Conn, 700m, 1.3m, new DateTime(2024, 1, 10));
            Assert.Equal(114.40m, fee);
            Assert.Equal(new[] { 500m, 1000m, 1500m, 2000m, 3000m, 4000m, 5000m }, cache.Select(c => c.Limit));
            Assert.Equal(165.10m, new RVGFee().GetRVGFee(ranges, cache, Conn, 1500m, 1.3m, new DateTime(2024, 1, 10)).Item2);
            Assert.Equal(434.20m, new RVGFee().GetRVGFee(ranges, cache, Conn, 9000m, 1.3m, new DateTime(2024, 1, 10)).Item2);
        }
    }
}
