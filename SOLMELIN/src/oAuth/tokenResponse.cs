/*
 * Receives the token endpoint's reply, with expires_in held as text rather than a number.
 */
namespace SOLMELIN.oAuth
{
    public class tokenResponse
    {
        public string access_token { get; set; }
        public string refresh_token { get; set; }
        public string expires_in { get; set; }
        public string scope { get; set; }
        public string token_type { get; set; }
    }
}
