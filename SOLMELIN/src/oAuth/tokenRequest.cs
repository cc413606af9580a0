/*
 * Holds the values RequestToken posts to auth_uri. A null or empty scope, redirect_uri,
 * refresh_token or code is left out of the form.
 */
namespace SOLMELIN.oAuth
{
    public class tokenRequest
    {
        public string auth_uri { get; set; }
        public string client_id { get; set; }
        public string client_secret { get; set; }
        public string grant_type { get; set; }
        public string redirect_uri { get; set; }
        public string code { get; set; }
        public string refresh_token { get; set; }
        public string scope { get; set; }
    }
}
