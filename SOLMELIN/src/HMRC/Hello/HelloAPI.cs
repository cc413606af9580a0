/*
 * Calls the hello/user endpoint with a bearer token and returns the response body as a raw string.
 * HTTP failures become a plain Exception whose message is the server's status description, or the
 * transport message when no reply arrived.
 */
using System;
using System.Web.Script.Serialization;
using NorteVo;
using System.Net;

namespace SOLMELIN.HMRC.Hello
{
    public class HelloAPI
    {
        public string helloUser(string mtdBASE_URL, string token, string pUser, string pDeviceGUID, string pApplicationName, string pApplicationVersion, string pApplicationLicence, int pScreenWidth, int pScreenHeight, int pFormWidth, int pFormHeight)
        {
            try
            {
                string response = string.Empty;

                System.Net.ServicePointManager.Expect100Continue = false;

                using (VELRIDEXWebClient client = new VELRIDEXWebClient())
                {
                    client.Proxy = null;
                    client.Headers.Add("Accept", @"application/vnd.hmrc.1.0+json");
                    client.Headers.Add("Authorization", @"Bearer " + token);
                    // mtdBASE_URL is joined by plain concatenation, so it must already end with a
                    // slash.
                    string sendResponse = client.DownloadString(mtdBASE_URL + "hello/user");

                    return sendResponse;
                }
            }
            catch (WebException e)
            {
                // Only failures that got an HTTP reply carry a status description; connection or
                // name-resolution failures leave Response null.
                HttpWebResponse resp = e.Response as HttpWebResponse;
                if (resp == null)
                    throw new Exception(e.Message, e);
                throw new Exception(resp.StatusDescription, e);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
    }
}
