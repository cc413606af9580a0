using System;
using System.Collections.Generic;
using SOLMELIN;
using Xunit;

namespace CSharp.Tests.SOLMELINTests
{
    // AddCaseBillingStage works out the claim before it saves; with no database the save fails and the worked-out values stay on the stage.
    public class LAACaseBillingStageTests
    {
        private const string NoDatabase = "";
        private static readonly VATRates Vat = new VATRates { Standard = 20 };

        private static Transaction T(string pType, decimal pNet, decimal pVat)
        {
            return new Transaction { ID = 1, CodeUnitOfWorkType = pType, ValueNET = pNet, ValueVAT = pVat, ValueGross = pNet + pVat };
        }

        private static readonly List<Transaction> Work = new List<Transaction>
        {
            T("Attendance", 200m, 40m), T("Preparation", 100.125m, 20.03m), T("Travel", 50m, 10m), T("Waiting", 30m, 6m),
            T("Mileage", 12m, 0m), T("Travel Disbursement", 8m, 1.6m), T("Disbursement", 20m, 4m)
        };

        private static LAACaseBillingStage Bill(string pLimitType, decimal pLimit, PoliceStationSchemeFees pSchemeFees = default(PoliceStationSchemeFees), List<DateRange> pDateRanges = null)
        {
            LAACaseBillingStage stage = new LAACaseBillingStage { CaseID = 5, ClaimCode = "INVC", RepresentationOrderDate = new DateTime(2024, 3, 1), StandardFeeCategory = "1A" };
            List<LaaClaimCodeLimit> limits = new List<LaaClaimCodeLimit>
            {
                new LaaClaimCodeLimit { ClaimCodeRule = "INV", Area = "LON", DateRange = 2, Type = "ActualCosts", Limit = 1m },
                new LaaClaimCodeLimit { ClaimCodeRule = "INV", Area = "LON", DateRange = 3, Type = pLimitType, Limit = pLimit }
            };
            Assert.Throws<InvalidOperationException>(() => stage.AddCaseBillingStage(NoDatabase, "U1", Work, limits, "LON", pDateRanges, 3, "INV", Vat, pSchemeFees));
            return stage;
        }

        [Fact]
        public void FixedFeeClaimIsCappedAtTheLimit()
        {
            LAACaseBillingStage stage = Bill("FixedFee", 350m);

            Assert.Equal(false, stage.ThresholdExceeded);
            Assert.Equal(350m, stage.ClaimedValueNet);
            Assert.Equal(70m, stage.ClaimedValueVAT);
            Assert.Equal(420m, stage.ClaimedValueGross);
            Assert.Equal(300.125m, stage.CostsValueNet);
            Assert.Equal(60.03m, stage.CostsValueVAT);
            Assert.Equal(40m, stage.DisbursementsNet);
            Assert.Equal(5.6m, stage.DisbursementsVAT);
            Assert.Equal(50m, stage.TravelNet);
            Assert.Equal(30m, stage.WaitingNet);
            Assert.Equal(300.125m, stage.CoreCosts);
        }

        [Fact]
        public void ActualCostsUnderTheLimitClaimCostsTravelAndWaitingWithVatRoundedAwayFromZero()
        {
            LAACaseBillingStage stage = Bill("ActualCosts", 1000m);

            Assert.Equal(380.125m, stage.ClaimedValueNet);
            Assert.Equal(76.03m, stage.ClaimedValueVAT);
            Assert.Equal(456.155m, stage.ClaimedValueGross);
        }

        [Theory]
        [InlineData(300.125, false, 180, 36)]
        [InlineData(300, true, 380.125, 76.03)]
        public void PoliceStationFixedFeeUntilCoreCostsPassTheEscapeThreshold(decimal pThreshold, bool pExceeded, decimal pNet, decimal pVat)
        {
            LAACaseBillingStage stage = Bill("PSFees", 0m, new PoliceStationSchemeFees { FixedFeeNet = 180m, EscapeFeeThresholdNet = pThreshold });

            Assert.Equal(pThreshold, stage.ThresholdNet);
            Assert.Equal(pExceeded, stage.ThresholdExceeded);
            Assert.Equal(pNet, stage.ClaimedValueNet);
            Assert.Equal(pVat, stage.ClaimedValueVAT);
        }

        [Fact]
        public void MagistratesCourtFeeNeedsAFeeDateRangeHoldingTheRepresentationOrderDate()
        {
            List<DateRange> ranges = new List<DateRange>
            {
                new DateRange { ID = 8, Type = MyEnums.Parm_DateRanges_LAAFeeSetsAndLimits, StartDate = new DateTime(2022, 9, 30), EndDate = new DateTime(2024, 2, 29) },
                new DateRange { ID = 9, Type = MyEnums.Parm_DateRanges_RVGFees, StartDate = new DateTime(2024, 1, 1), EndDate = new DateTime(2030, 1, 1) }
            };
            LAACaseBillingStage stage = new LAACaseBillingStage { RepresentationOrderDate = new DateTime(2024, 3, 1), StandardFeeCategory = "1A" };
            List<LaaClaimCodeLimit> limits = new List<LaaClaimCodeLimit> { new LaaClaimCodeLimit { ClaimCodeRule = "PRO", Area = "LON", DateRange = 3, Type = "MagCourtFees" } };

            Exception ex = Assert.Throws<Exception>(() => stage.AddCaseBillingStage(NoDatabase, "U1", Work, limits, "LON", ranges, 3, "PRO", Vat, default(PoliceStationSchemeFees)));
            Assert.Contains("representation order date", ex.Message);
        }

        [Fact]
        public void UnknownLimitTypeIsRefused()
        {
            LAACaseBillingStage stage = new LAACaseBillingStage();
            List<LaaClaimCodeLimit> limits = new List<LaaClaimCodeLimit> { new LaaClaimCodeLimit { ClaimCodeRule = "INV", Area = "LON", DateRange = 3, Type = "Hourly" } };

            Exception ex = Assert.Throws<Exception>(() => stage.AddCaseBillingStage(NoDatabase, "U1", Work, limits, "LON", null, 3, "INV", Vat, default(PoliceStationSchemeFees)));
            Assert.Contains("Unknown ClaimCodeRule Fee Type", ex.Message);
            Assert.Null(stage.ClaimedValueNet);
        }
    }
}
