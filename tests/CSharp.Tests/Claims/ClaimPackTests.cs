using System;
using System.Collections.Generic;
using System.Linq;
using SOLMELIN;
using SOLMELIN.OIC.Classes;
using Xunit;

namespace CSharp.Tests.Claims
{
    // S5: claim packs with judgments, settlement and interim settlement packs with their losses, OIC claim packs.
    public class ClaimPackTests
    {
        private static readonly string Conn = TestDb.Conn;
        private static readonly User Tester = new User { ID = "tester" };

        private static ClaimPackDetail Item(int pType, decimal pNet, decimal pVat)
        {
            return new ClaimPackDetail { Updated = true, ClaimType = pType, NetValue = pNet, VATValue = pVat, GrossValue = pNet + pVat, Comments = "item " + pType };
        }

        [Fact]
        public void ClaimPackJudgmentRulesOnClaimedItemsAndListsThoseStillOpen()
        {
            ClaimPack pack = new ClaimPack { PackType = "C", CaseID = TestDb.NewID(), Comments = "claim", ClaimPackDetails = new List<ClaimPackDetail> { Item(1, 1000m, 200m), Item(2, 300m, 0m) } };
            ClaimPackJudgment judgment = new ClaimPackJudgment { TypeOfJudgment = "Default", PaymentStatus = "O", JudgmentGivenDate = new DateTime(2024, 5, 2) };
            try
            {
                pack.Update(Conn, Tester);
                judgment.ClaimPackJudgmentDetails = new List<ClaimPackJudgmentDetail> { new ClaimPackJudgmentDetail { Updated = true, ClaimPackDetailsID = pack.ClaimPackDetails[0].ID, Outcome = "Awarded", NetValue = 900m, GrossValue = 1080m, VATValue = 180m } };
                judgment.Update(Conn, Tester, pack.ID);

                ClaimPack read = new ClaimPack { CaseID = pack.CaseID, PackType = "C" };
                Assert.True(read.Read(Conn));
                Assert.Equal(pack.ID, read.ID);
                Assert.Equal(new[] { 1000m, 300m }, read.ClaimPackDetails.Select(d => d.NetValue));
                Assert.Equal("O", Assert.Single(read.ClaimPackJudgments).PaymentStatus);

                ClaimPackJudgment readJudgment = new ClaimPackJudgment();
                Assert.True(readJudgment.Read(Conn, pack.ID));
                Assert.Equal(new DateTime(2024, 5, 2), readJudgment.JudgmentGivenDate);
                List<ClaimPackJudgmentDetail> lines = readJudgment.ClaimPackJudgmentDetails;
                Assert.Equal(new[] { "J", "C" }, lines.Select(l => l.Source));
                Assert.Equal(new[] { 1080m, 0m }, lines.Select(l => l.GrossValue));
                Assert.Equal(new[] { 1200m, 300m }, lines.Select(l => l.ClaimedGrossValue));
                Assert.Equal(0, lines[1].ID);
                Assert.Equal(2, lines[1].ClaimType);
            }
            finally
            {
                pack.Delete(Conn, Tester);
            }
            Assert.False(new ClaimPack { CaseID = pack.CaseID, PackType = "C" }.Read(Conn));
            Assert.Empty(judgment.ReadDetails(Conn, judgment.ID));
        }

        [Fact]
        public void DeletingAClaimedItemDropsTheJudgmentsOutcomeForIt()
        {
            ClaimPack pack = new ClaimPack { PackType = "D", CaseID = TestDb.NewID(), ClaimPackDetails = new List<ClaimPackDetail> { Item(1, 50m, 10m) } };
            try
            {
                pack.Update(Conn, Tester);
                ClaimPackJudgment judgment = new ClaimPackJudgment { ClaimPackJudgmentDetails = new List<ClaimPackJudgmentDetail> {
                    new ClaimPackJudgmentDetail { Updated = true, ClaimPackDetailsID = pack.ClaimPackDetails[0].ID, Outcome = "Dismissed" } } };
                judgment.Update(Conn, Tester, pack.ID);

                pack.ClaimPackDetails[0].Deleted = true;
                pack.Update(Conn, Tester);

                Assert.Empty(pack.ReadDetails(Conn, pack.ID));
                Assert.Empty(judgment.ReadDetails(Conn, judgment.ID));
            }
            finally
            {
                pack.Delete(Conn, Tester);
            }
        }

        [Fact]
        public void SettlementPackKeepsLossesAndReplacesDisbursementsOnEachSave()
        {
            int caseID = TestDb.NewID();
            SettlementPack pack = new SettlementPack { CaseID = caseID, S2LossComments = "losses", AgreementReached = true, DateOfAgreement = new DateTime(2024, 6, 1),
                AgreedGrossAmount = 2500m, InterimPaymentReceived = 300m, CRUReference = "CRU1",
                S2Losses = new List<LossDetails> { new LossDetails { added = true, LossType = 3, GrossValue = 800m, GrossValueAfterContrib = 600m } },
                Disbursements = new List<Disbursement> { new Disbursement { DisbursementDetails = "Medical report", AmountClaimed = 180m }, new Disbursement { DisbursementDetails = "Court fee", AmountClaimed = 25m } } };
            try
            {
                pack.Update(Conn, Tester);
                pack.Disbursements = new List<Disbursement> { new Disbursement { DisbursementDetails = "Engineer", AmountClaimed = 90m, Notes = "agreed" } };
                pack.Update(Conn, Tester);

                SettlementPack read = new SettlementPack { CaseID = caseID };
                read.Read(Conn);
                Assert.Equal("losses", read.S2LossComments);
                Assert.True(read.AgreementReached);
                Assert.Equal(new DateTime(2024, 6, 1), read.DateOfAgreement);
                Assert.Equal(2500m, read.AgreedGrossAmount);
                Assert.Equal(300m, read.InterimPaymentReceived);
                Assert.Equal(600m, Assert.Single(read.S2Losses).GrossValueAfterContrib);
                Assert.Empty(read.CPLosses);
                Disbursement d = Assert.Single(read.Disbursements);
                Assert.Equal(new object[] { "1", "Engineer", 90m, 0m, "agreed" }, new object[] { d.DisbursementID, d.DisbursementDetails, d.AmountClaimed, d.AmountPaid, d.Notes });
            }
            finally
            {
                TestDb.Exec("DELETE FROM tblCaseSettlementPack WHERE CaseID = @p0; DELETE FROM tblCaseDisbursement WHERE CaseID = @p0; DELETE FROM LossDetails WHERE CaseID = @p0", caseID);
            }
        }

        [Fact]
        public void InterimPackIsPerPackAndDeletingItTakesItsLosses()
        {
            int caseID = TestDb.NewID();
            InterimSettlementPack first = new InterimSettlementPack { CaseID = caseID, PackID = 1, ReasonsForInterimPaymentRequest = "rehab", ValueOfInterimRequest = 1500m, PaymentDecision = "Agreed",
                InterimLosses = new List<LossDetails> { new LossDetails { added = true, GrossValue = 1500m } }, InterimOffer = new List<LossDetails> { new LossDetails { added = true, GrossValue = 1000m } } };
            InterimSettlementPack second = new InterimSettlementPack { CaseID = caseID, PackID = 2, ReasonsForInterimPaymentRequest = "hire" };
            try
            {
                first.Update(Conn, Tester);
                second.Update(Conn, Tester);

                InterimSettlementPack read = new InterimSettlementPack { CaseID = caseID, PackID = 1 };
                Assert.True(read.Read(Conn));
                Assert.Equal(new object[] { "rehab", 1500m, "Agreed" }, new object[] { read.ReasonsForInterimPaymentRequest, read.ValueOfInterimRequest, read.PaymentDecision });
                Assert.Equal(1000m, Assert.Single(read.InterimOffer).GrossValue);

                first.Delete(Conn);
                InterimSettlementPack gone = new InterimSettlementPack { CaseID = caseID, PackID = 1 };
                Assert.False(gone.Read(Conn));
                Assert.Empty(gone.InterimLosses);
                Assert.True(new InterimSettlementPack { CaseID = caseID, PackID = 2 }.Read(Conn));
            }
            finally
            {
                second.Delete(Conn);
            }
        }

        [Fact]
        public void OICClaimPackWithoutPackTypeIsSavedAndReadWithItsLosses()
        {
            OICClaimPack pack = new OICClaimPack { CaseID = TestDb.NewID(), ClaimComments = "whiplash", InterimPaymentAmount = 250m, CourtProceedings = true, Payee = "Client",
                ClaimLosses = new List<LossDetails> { new LossDetails { added = true, LossType = 1, GrossValue = 840m } } };
            try
            {
                pack.Update(Conn, Tester, 'W', 'X');
                pack.ClaimComments = "whiplash and loss of earnings";
                pack.Update(Conn, Tester, 'W', 'X');

                OICClaimPack read = new OICClaimPack { CaseID = pack.CaseID };
                read.Read(Conn, 'W', 'X');
                Assert.Equal("whiplash and loss of earnings", read.ClaimComments);
                Assert.Equal(250m, read.InterimPaymentAmount);
                Assert.True(read.CourtProceedings);
                Assert.Null(read.CourtDecisions);
                Assert.Equal("Client", read.Payee);
                Assert.Equal(840m, Assert.Single(read.ClaimLosses).GrossValue);
                Assert.Empty(read.ClaimOffer);
            }
            finally
            {
                TestDb.Exec("DELETE FROM tblOICClaimPack WHERE CaseID = @p0; DELETE FROM LossDetails WHERE CaseID = @p0", pack.CaseID);
            }
        }
    }
}
