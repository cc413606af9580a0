using System;
using System.Diagnostics;
using System.Web;
using System.Windows.Forms;
using SOLMELIN.oAuth;

namespace SOLMELIN
{
    /// <summary>HMRC authorisation: the user grants access in the browser at base_URL oauth/authorize, pastes the address HMRC sent the
    /// browser back to (redirect_uri with code or error), and the code is exchanged for tokens. After ShowDialog accesstoken is null unless access was granted.</summary>
    public class frmHMRCAuthorise : Form
    {
        public bool isTest { get; set; }
        public string base_URL { get; set; }
        public string redirect_uri { get; set; }
        public string client_id { get; set; }
        public string client_secret { get; set; }
        public string grant_type { get; set; }
        public string scope { get; set; }
        public string userId { get; set; }
        public string password { get; set; }
        public string accesstoken { get; private set; }
        public string refreshtoken { get; private set; }
        public string errorcode { get; private set; }

        readonly Label lblSignIn = new Label { Left = 12, Top = 12, Width = 560, Height = 36 };
        readonly LinkLabel lnkAuthorise = new LinkLabel { Left = 12, Top = 52, Width = 560, Height = 36 };
        readonly TextBox txtReturnedAddress = new TextBox { Left = 12, Top = 112, Width = 560 };
        readonly Button btnOK = new Button { Text = "OK", Left = 416, Top = 146, Width = 75 };
        readonly Button btnCancel = new Button { Text = "Cancel", Left = 497, Top = 146, Width = 75, DialogResult = DialogResult.Cancel };

        public frmHMRCAuthorise()
        {
            Text = "Authorise access to HMRC";
            ClientSize = new System.Drawing.Size(584, 181);
            FormBorderStyle = FormBorderStyle.FixedDialog;
            StartPosition = FormStartPosition.CenterParent;
            AcceptButton = btnOK;
            CancelButton = btnCancel;
            Controls.AddRange(new Control[] { lblSignIn, lnkAuthorise, new Label { Text = "Address your browser was sent back to after granting access (or the code):", Left = 12, Top = 94, Width = 560 }, txtReturnedAddress, btnOK, btnCancel });
            lnkAuthorise.LinkClicked += (s, e) => Process.Start(AuthoriseURL);
            btnOK.Click += (s, e) => Exchange();
            btnCancel.Click += (s, e) => errorcode = "access_denied";
        }

        string AuthoriseURL => base_URL + "oauth/authorize?response_type=code&client_id=" + Uri.EscapeDataString(client_id ?? "")
            + "&scope=" + Uri.EscapeDataString(scope ?? "") + "&redirect_uri=" + Uri.EscapeDataString(redirect_uri ?? "");

        protected override void OnLoad(EventArgs e)
        {
            lblSignIn.Text = isTest ? "Sign in with the HMRC test user " + userId + ", password " + password + ", and grant access."
                : "Sign in with your Government Gateway user ID " + userId + " and grant access.";
            lnkAuthorise.Text = AuthoriseURL;
            base.OnLoad(e);
        }

        /// <summary>Reads code (or error) from the returned address, or takes the text as the code, and gets the tokens through oAuthAPI.</summary>
        void Exchange()
        {
            string returned = txtReturnedAddress.Text.Trim();
            var query = HttpUtility.ParseQueryString(returned.Contains("?") ? returned.Substring(returned.IndexOf('?') + 1) : returned.Contains("=") ? returned : "");
            string code = query.Count > 0 ? query["code"] : returned;
            errorcode = query["error"];
            if (!string.IsNullOrEmpty(code))
            {
                try
                {
                    tokenResponse tokens = new oAuthAPI().GetToken(code, base_URL, client_id, client_secret, redirect_uri);
                    accesstoken = tokens.access_token;
                    refreshtoken = tokens.refresh_token;
                }
                catch (Exception ex)
                {
                    errorcode = ex.Message;
                }
            }
            else if (errorcode == null) errorcode = "no_code";
            DialogResult = DialogResult.OK;
        }
    }
}
