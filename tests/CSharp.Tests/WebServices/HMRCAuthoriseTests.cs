using System;
using System.Linq;
using System.Net;
using System.Runtime.ExceptionServices;
using System.Windows.Forms;
using SOLMELIN;
using SOLMELIN.HMRC.VAT;
using SOLMELIN.oAuth;
using Xunit;

namespace CSharp.Tests.WebServices
{
    // S20: the HMRC authorise dialog shown modally under Xvfb and driven as a user would against the web stand-in.
    [Collection("Forms")]
    public class HMRCAuthoriseTests
    {
        private readonly string mClient = "auth-" + WebStub.Digits(9);

        /// <summary>Shows the dialog as 004's HMRCAuthorise does and lets pUser act on it once it is shown.</summary>
        private frmHMRCAuthorise Authorise(Action<frmHMRCAuthorise> pUser)
        {
            frmHMRCAuthorise lForm = new frmHMRCAuthorise { isTest = true, base_URL = WebStub.Url, redirect_uri = WebStub.Redirect, client_id = mClient, client_secret = "secret", grant_type = "authorization_code", scope = "read:vat write:vat", userId = "tester", password = "pw" };
            Exception lError = null;
            lForm.Shown += (s, e) => { try { pUser(lForm); } catch (Exception ex) { lError = ex; lForm.Close(); } };
            lForm.ShowDialog();
            lForm.Dispose();
            if (lError != null) ExceptionDispatchInfo.Capture(lError).Throw();
            return lForm;
        }

        private static T Find<T>(Form pForm, Func<T, bool> pWhich = null) where T : Control => pForm.Controls.OfType<T>().Single(pWhich ?? (c => true));

        /// <summary>Opens the authorise link's address as a browser would and gives back the address HMRC sends it on to.</summary>
        private static string Browse(frmHMRCAuthorise pForm)
        {
            HttpWebRequest lRequest = (HttpWebRequest)WebRequest.Create(Find<LinkLabel>(pForm).Text);
            lRequest.AllowAutoRedirect = false;
            using (WebResponse lResponse = lRequest.GetResponse()) return lResponse.Headers["Location"];
        }

        private static void Paste(frmHMRCAuthorise pForm, string pText, string pButton)
        {
            Find<TextBox>(pForm).Text = pText;
            Find<Button>(pForm, b => b.Text == pButton).PerformClick();
        }

        [Fact]
        public void S20_GrantedAccessAddressGivesUsableTokens()
        {
            frmHMRCAuthorise lForm = Authorise(f => Paste(f, Browse(f), "OK"));

            Assert.Equal(DialogResult.OK, lForm.DialogResult);
            Assert.Null(lForm.errorcode);
            string lVrn = WebStub.Digits(9);
            obligationsResponse lOpen = new VATAPI().obligations(false, null, WebStub.Url, lForm.accesstoken, null, lVrn, new DateTime(2018, 4, 1), new DateTime(2018, 6, 30), "O", "tester", "device-1", "Insight", "3.4", "LIC-1", 1920, 1080, 800, 600);
            Assert.Equal("18A2", Assert.Single(lOpen.obligations).periodKey);
            Assert.NotNull(new oAuthAPI().RefreshToken(lForm.refreshtoken, WebStub.Url, mClient, "secret", WebStub.Redirect).access_token);
        }

        [Fact]
        public void DeniedAccessAddressSetsErrorcodeAndNoToken()
        {
            frmHMRCAuthorise lForm = Authorise(f => Paste(f, WebStub.Redirect + "?error=access_denied&error_description=user+denied", "OK"));

            Assert.Equal("access_denied", lForm.errorcode);
            Assert.Null(lForm.accesstoken);
        }

        [Fact]
        public void CancelSetsErrorcodeAndNoToken()
        {
            frmHMRCAuthorise lForm = Authorise(f => Paste(f, Browse(f), "Cancel"));

            Assert.Equal(DialogResult.Cancel, lForm.DialogResult);
            Assert.Equal("access_denied", lForm.errorcode);
            Assert.Null(lForm.accesstoken);
        }

        [Fact]
        public void PastedCodeIsExchangedOnlyOnce()
        {
            string lCode = null;
            Assert.NotNull(Authorise(f => { string a = Browse(f); lCode = a.Substring(a.IndexOf("code=") + 5); Paste(f, lCode, "OK"); }).accesstoken);
            frmHMRCAuthorise lForm = Authorise(f => Paste(f, lCode, "OK"));

            Assert.Contains("400", lForm.errorcode);
            Assert.Null(lForm.accesstoken);
        }
    }
}
