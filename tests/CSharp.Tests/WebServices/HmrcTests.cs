using System;
using System.Linq;
using SOLMELIN.HMRC;
using SOLMELIN.HMRC.Agents;
using SOLMELIN.HMRC.Hello;
using SOLMELIN.HMRC.VAT;
using SOLMELIN.oAuth;
using Xunit;

namespace CSharp.Tests.WebServices
{
    public class HmrcTests
    {
        private readonly VATAPI mVat = new VATAPI();
        private readonly string mVrn = WebStub.Digits(9);

        private obligationsResponse Obligations(string pToken, DateTime pFrom, DateTime pTo, string pStatus)
        {
            return mVat.obligations(false, null, WebStub.Url, pToken, null, mVrn, pFrom, pTo, pStatus, "tester", "device-1", "Insight", "3.4", "LIC-1", 1920, 1080, 800, 600);
        }

        private static returnsRequest Return(string pPeriodKey, double pSales, double pReclaimed)
        {
            return new returnsRequest { periodKey = pPeriodKey, vatDueSales = pSales, totalVatDue = pSales, vatReclaimedCurrPeriod = pReclaimed, netVatDue = Math.Abs(pSales - pReclaimed), totalValueSalesExVAT = 500, totalValuePurchasesExVAT = 250, finalised = true };
        }

        private returnsResponse Submit(string pToken, returnsRequest pReturn)
        {
            return mVat.submitVATReturn(false, null, WebStub.Url, pToken, null, mVrn, pReturn, "tester", "device-1", "Insight", "3.4", "LIC-1", 1920, 1080, 800, 600);
        }

        [Fact]
        public void SubmittedReturnIsReadBackAndMeetsItsObligation()
        {
            string lToken = WebStub.UserToken("vat-" + mVrn).access_token;
            obligationsResponse lOpen = Obligations(lToken, new DateTime(2018, 4, 1), new DateTime(2018, 12, 31), "O");
            Assert.Equal(new[] { "18A2", "18A3", "18A4" }, lOpen.obligations.Select(o => o.periodKey));
            Assert.Equal(new DateTime(2018, 8, 6), lOpen.obligations[0].dueDate);

            returnsResponse lReceipt = Submit(lToken, Return("18A2", 120.25, 20));
            Assert.False(string.IsNullOrEmpty(lReceipt.ReceiptID));
            Assert.False(string.IsNullOrEmpty(lReceipt.formBundleNumber));

            returnsRequest lRead = mVat.viewVATReturn(false, null, WebStub.Url, lToken, null, mVrn, "18A2", "tester", "device-1", "Insight", "3.4", "LIC-1", 1920, 1080, 800, 600);
            Assert.Equal(120.25, lRead.vatDueSales);
            Assert.Equal(100.25, lRead.netVatDue);
            Assert.True(lRead.finalised);
            Obligation lMet = Assert.Single(Obligations(lToken, new DateTime(2018, 4, 1), new DateTime(2018, 12, 31), "F").obligations);
            Assert.Equal("18A2", lMet.periodKey);
            Assert.Equal(DateTime.UtcNow.Date, lMet.receivedDate);
        }

        [Fact]
        public void AgentInvitationForAVatClientIsAccepted()
        {
            string lToken = WebStub.UserToken("agent-" + mVrn).access_token;
            authorisationRequest lRequest = new authorisationRequest { clientIdType = "vrn", clientId = mVrn, knownFact = "2018-04-01" };
            Assert.True(new AgentAPI().createNewAuthorisation(WebStub.Url, lToken, "AARN" + WebStub.Digits(7), lRequest));
        }

        [Fact]
        public void ExpiredTokenIsUnauthorisedUntilRefreshed()
        {
            string lClient = "refresh-" + mVrn;
            tokenResponse lToken = WebStub.UserToken(lClient);
            WebStub.Post("_admin/oauth/expire?access_token=" + lToken.access_token, "");
            Assert.Throws<UnauthorisedException>(() => Obligations(lToken.access_token, new DateTime(2019, 1, 1), new DateTime(2019, 3, 31), null));

            tokenResponse lRefreshed = new oAuthAPI().RefreshToken(lToken.refresh_token, WebStub.Url, lClient, "secret", WebStub.Redirect);
            Assert.Equal("14400", lRefreshed.expires_in);
            Assert.NotEqual(lToken.refresh_token, lRefreshed.refresh_token);
            Assert.Equal("19A1", Assert.Single(Obligations(lRefreshed.access_token, new DateTime(2019, 1, 1), new DateTime(2019, 3, 31), null).obligations).periodKey);
            Assert.Contains("Hello User", new HelloAPI().helloUser(WebStub.Url, lRefreshed.access_token, "tester", "device-1", "Insight", "3.4", "LIC-1", 1920, 1080, 800, 600));
        }

        [Fact]
        public void ApplicationTokenCreatesATestOrganisationWithAVrn()
        {
            tokenResponse lToken = new oAuthAPI().GetToken(WebStub.Url + "oauth/token", "app-" + mVrn, "secret");
            Assert.Null(lToken.refresh_token);
            createUserResponse lUser = mVat.createTestUser(WebStub.Url, lToken.access_token, "organisations", "tester", "device-1", "Insight", "3.4", "LIC-1", 1920, 1080, 800, 600);
            Assert.Matches(@"^\d{9}$", lUser.vrn);
            Assert.NotNull(lUser.organisationDetails.name);
        }

        [Fact]
        public void ObligationRangeOverAYearIsCutTo365Days()
        {
            string lToken = WebStub.UserToken("range-" + mVrn).access_token;
            obligationsResponse lResult = Obligations(lToken, new DateTime(2018, 1, 1), new DateTime(2019, 12, 31), null);
            Assert.Equal(new DateTime(2019, 1, 1), lResult.obligations.Max(o => o.startDate));
        }

        [Fact]
        public void RefusedReturnGivesHmrcsReasonsNotUnauthorised()
        {
            string lToken = WebStub.UserToken("refused-" + mVrn).access_token;
            returnsRequest lWrong = Return("18A3", 100, 10);
            lWrong.totalVatDue = 90;
            Exception lError = Assert.Throws<Exception>(() => Submit(lToken, lWrong));
            Assert.Contains("totalVatDue should be equal to vatDueSales + vatDueAcquisitions", lError.Message);

            Submit(lToken, Return("18A3", 100, 10));
            Assert.Equal("DUPLICATE_SUBMISSION", Assert.Throws<Exception>(() => Submit(lToken, Return("18A3", 100, 10))).Message);
        }

        [Fact]
        public void FraudPreventionHeadersAreAllSent()
        {
            tokenResponse lToken = new oAuthAPI().GetToken(WebStub.Url + "oauth/token", "fraud-" + mVrn, "secret");
            fraudResponse lResult = mVat.validateFraudHeaders(true, null, WebStub.Url, lToken.access_token, null, mVrn, null, "tester", "device-1", "Insight", "3.4", "LIC-1", 1920, 1080, 800, 600);
            Assert.Empty(lResult.errors);
            Assert.NotEqual("INVALID_HEADERS", lResult.code);
        }
    }
}
