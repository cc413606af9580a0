/*
 * Creates an agent invitation by POSTing a JSON request to agents/{arn}/invitations under the
 * given base URL, with the token sent as a Bearer credential, and turns error replies into
 * exceptions. It returns true on success and never returns false. An error reply that parses into
 * an error object becomes an UnauthorisedException for four credential codes, or a plain Exception
 * otherwise; either way the WebException is kept as the inner exception.
 */
using System.Collections.Generic;
using Newtonsoft.Json;
using RestSharp;
using NorteVo;
using System;
using System.Web.Script.Serialization;
using System.IO;
using System.Net;
using System.Text;

namespace SOLMELIN.HMRC.Agents
{
    public class AgentAPI
    {
        public bool createNewAuthorisation(string mtdBASE_URL, string token, string arn, authorisationRequest request)
        {
            try
            {
                string log = string.Empty;
                // This setting is process-wide: it turns off the Expect: 100-continue handshake
                // for every later ServicePoint request in the application, not only this one.
                ServicePointManager.Expect100Continue = false;
                using (var wb = new VELRIDEXWebClient())
                {
                    wb.Proxy = null;
                    wb.Headers.Add("Accept", "application/vnd.hmrc.1.0+json");
                    wb.Headers.Add("Content-Type", "application/json");
                    wb.Headers.Add("Authorization", "Bearer " + token);
                    // Overwrites whatever the caller put in service, which changes the request
                    // object that was passed in.
                    request.service = new List<string> { "MTD-VAT" };
                    JavaScriptSerializer json = new JavaScriptSerializer();
                    string msg1 = json.Serialize(request);
                    // The path has no leading slash, so mtdBASE_URL must end with one: a base
                    // ending in "/" plus arn "X1" gives ".../agents/X1/invitations".
                    string response = wb.UploadString(mtdBASE_URL + string.Format("agents/{0}/invitations", arn), "POST", msg1);

                    // A response without a Location header makes the indexer return null, and
                    // ToString then throws, so true is only returned when the header is present.
                    string location = wb.ResponseHeaders["Location"].ToString();
                    return true;
                }
            }
            catch (WebException hmrcApiEx)
            {
                string c = "";
                if (hmrcApiEx.Response == null)
                {
                    c = hmrcApiEx.Message;
                    throw new Exception(c, hmrcApiEx);
                }
                Stream respStr = hmrcApiEx.Response.GetResponseStream();
                StreamReader readStr = new StreamReader(respStr);
                string resp = readStr.ReadToEnd();
                // deserialize json error response
                JavaScriptSerializer json = new JavaScriptSerializer();
                errorResponse error = json.Deserialize<errorResponse>(resp);
                if (error == null)
                {
                    c = hmrcApiEx.Message;
                    throw new Exception(c, hmrcApiEx);
                }
                if (error.errors != null && error.errors.Count > 0)
                {
                    foreach (Error e in error.errors)
                    {
                        // Each message gets a trailing space, so "A" and "B" give "A B ".
                        c = c + e.message + " ";
                    }
                }
                else
                {
                    if (string.IsNullOrEmpty(error.Code))
                        c = error.message;
                    else
                        c = error.Code;
                }

                // Specific Exceptions -- 
                if (error.Code == "MISSING_CREDENTIALS" || error.Code == "INVALID_CREDENTIALS" || error.Code == "UNAUTHORIZED" || error.Code == "CLIENT_OR_AGENT_NOT_AUTHORISED")
                    throw new UnauthorisedException(c, hmrcApiEx);

                throw new Exception(c, hmrcApiEx);
            }
            catch (Exception ex)
            {
                // Only non-WebException failures from the try reach this clause; exceptions thrown
                // inside the WebException handler above are not caught by this sibling clause.
                throw ex;
            }
        }
    }
}
