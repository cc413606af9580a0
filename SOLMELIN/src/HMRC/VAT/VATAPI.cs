/*
 * Wraps the HMRC VAT REST calls: sandbox test-user creation, obligations, liabilities, payments,
 * submitting and viewing returns, and fraud-header validation. Each public method builds its own
 * VELRIDEXWebClient and sets the Accept, JSON Content-Type and bearer headers, adding
 * Gov-Test-Scenario when requested. It passes the collection through
 * HMRCFraudHeaders.Addfraudheaders, sends the request and deserializes the body with
 * JavaScriptSerializer. All seven methods share one failure path: a WebException carrying a body
 * is parsed as errorResponse and rethrown as UnauthorisedException for four credential codes, or
 * as Exception otherwise. No instance state exists; only the process-wide Expect100Continue flag
 * is touched.
 */
using System;
using System.Web.Script.Serialization;
using NorteVo;
using System.Text;
using System.Security.Cryptography;
using System.IO;
using System.Net;
using Newtonsoft.Json.Linq;

namespace SOLMELIN.HMRC.VAT
{
    /// <summary>
    /// Holds only constants, so any instance serves; each call creates and disposes its own client
    /// inside a using block.
    /// </summary>
    public class VATAPI
    {
        /// <summary>
        /// Sandbox scenario names as literal strings; the request methods take their scenario
        /// through the TestScenario parameter and send that string unchanged.
        /// </summary>
        private const string testscenario_QUARTERLY_NONE_MET = "QUARTERLY_NONE_MET";
        private const string testscenario_QUARTERLY_ONE_MET = "QUARTERLY_ONE_MET";
        private const string testscenario_QUARTERLY_TWO_MET = "QUARTERLY_TWO_MET";
        private const string testscenario_QUARTERLY_THREE_MET = "QUARTERLY_THREE_MET";
        private const string testscenario_QUARTERLY_FOUR_MET = "QUARTERLY_FOUR_MET";
        private const string testscenario_MONTHLY_NONE_MET = "MONTHLY_NONE_MET";
        private const string testscenario_MONTHLY_ONE_MET = "MONTHLY_ONE_MET";
        private const string testscenario_MONTHLY_TWO_MET = "MONTHLY_TWO_MET";
        private const string testscenario_MONTHLY_THREE_MET = "MONTHLY_THREE_MET";
        private const string testscenario_VRN_INVALID = "VRN_INVALID";
        private const string testscenario_INVALID_PERIODKEY = "INVALID_PERIODKEY";
        private const string testscenario_INVALID_PAYLOAD = "INVALID_PAYLOAD";
        private const string testscenario_DUPLICATE_SUBMISSION = "DUPLICATE_SUBMISSION";
        private const string testscenario_DATE_RANGE_TOO_LARGE = "DATE_RANGE_TOO_LARGE";
        private const string testscenario_NOT_FOUND = "NOT_FOUND";
        private const string testscenario_SINGLE_LIABILITY = "SINGLE_LIABILITY";
        private const string testscenario_MULTIPLE_LIABILITIES = "MULTIPLE_LIABILITIES";
        private const string testscenario_SINGLE_PAYMENT = "SINGLE_PAYMENT";
        private const string testscenario_MULTIPLE_PAYMENTS = "MULTIPLE_PAYMENTS";

        /// <summary>
        /// Creates a sandbox user of the given type by POSTing a fixed list of service names, and
        /// returns the deserialized createUserResponse. type is both the body selector and the last
        /// URL segment, so only agents, individuals or organisations produce a body.
        /// </summary>
        public createUserResponse createTestUser(string mtdBASE_URL, string token, string type, string pUser, string pDeviceGUID, string pApplicationName, string pApplicationVersion, string pApplicationLicence, int pScreenWidth, int pScreenHeight, int pFormWidth, int pFormHeight)
        {

            try
            {
                byte[] byteArray = null;

                // Any other type leaves byteArray null. UploadData then throws an argument
                // exception, which is not a WebException and so leaves through the general catch.
                if (type == "agents")
                    byteArray = Encoding.Default.GetBytes("{\"serviceNames\": [ \"agent-services\" ] }");
                else if (type == "individuals")
                    byteArray = Encoding.Default.GetBytes("{\"serviceNames\": [ \"national-insurance\",\"self-assessment\",\"mtd-income-tax\",\"customs-services\" ] }");
                else if (type == "organisations")
                    byteArray = Encoding.Default.GetBytes("{\"serviceNames\": [ \"corporation-tax\",\"paye-for-employers\",\"submit-vat-returns\",\"national-insurance\",\"self-assessment\",\"submit-vat-returns\",\"mtd-income-tax\",\"mtd-vat\",\"lisa\",\"secure-electronic-transfer\",\"relief-at-source\",\"customs-services\" ] }");

                string response = string.Empty;

                // Static and process-wide: with it off, requests are sent without an Expect:
                // 100-continue header, and the setting stays in force for every later request in
                // the process.
                System.Net.ServicePointManager.Expect100Continue = false;

                using (VELRIDEXWebClient webClient = new VELRIDEXWebClient())
                {
                    // A null proxy makes the client connect directly instead of going through the
                    // system default proxy.
                    webClient.Proxy = null;
                    webClient.Headers.Add("Accept", @"application/vnd.hmrc.1.0+json");
                    webClient.Headers.Add("Content-Type", @"application/json");
                    webClient.Headers.Add("Authorization", @"Bearer " + token);
                    // This runs after the standard headers are added, so the collection handed in
                    // already holds them. The collection it returns then replaces the client's
                    // own.
                    webClient.Headers = HMRCFraudHeaders.Addfraudheaders(webClient.Headers, pUser, pDeviceGUID, pApplicationName, pApplicationVersion, pApplicationLicence, pScreenWidth, pScreenHeight, pFormWidth, pFormHeight);

                    // Send data 
                    byte[] resultBytes = webClient.UploadData(mtdBASE_URL + @"/create-test-user/" + type, "POST", byteArray);

                    //Deserialize JSON
                    System.Web.Script.Serialization.JavaScriptSerializer ser = new System.Web.Script.Serialization.JavaScriptSerializer();
                    // The reply bytes are decoded with Encoding.Default, the same encoding used to
                    // build the request body.
                    createUserResponse returndata = ser.Deserialize<createUserResponse>(Encoding.Default.GetString(resultBytes));
                    return returndata;

                }
            }
            catch (WebException rex)
            {
                // ret collects the text for the rethrown exception; it starts empty so the
                // per-error loop can append to it.
                string ret = "";

                // Something more serious happened
                // like for example you don't have network access
                // we cannot talk about a server exception here as
                // the server probably was never reached

                if (rex.Response == null)
                {
                    // The original WebException is kept as InnerException, so a caller can still
                    // inspect its Status.
                    ret = rex.Message;
                    throw new Exception(ret, rex);
                }

                // The error body is expected to be JSON; if it is not, the serializer's exception
                // propagates out of this catch block in place of the WebException.
                System.IO.Stream responseStream = rex.Response.GetResponseStream();
                System.IO.StreamReader Reader = new System.IO.StreamReader(responseStream);
                string jsonresponse = Reader.ReadToEnd();

                System.Web.Script.Serialization.JavaScriptSerializer ser = new System.Web.Script.Serialization.JavaScriptSerializer();

                errorResponse returndata = ser.Deserialize<errorResponse>(jsonresponse);

                // A null result falls back to the WebException message.
                if (returndata == null)
                {
                    ret = rex.Message;
                    throw new Exception(ret, rex);
                }

                // Example: two errors with messages "A" and "B" give ret "A B ", ending in a
                // space. The top-level Code is still checked below even when this branch was
                // taken.
                if (returndata.errors != null && returndata.errors.Count > 0)
                {
                    foreach (SOLMELIN.HMRC.Error item in returndata.errors)
                    {
                        ret = ret + item.message + " ";
                    }
                }
                else
                {
                    // Without an errors list, Code wins whenever it is non-empty; message is used
                    // only when Code is null or empty.
                    if (string.IsNullOrEmpty(returndata.Code))
                        ret = returndata.message;
                    else
                        ret = returndata.Code;
                }


                // These four codes mark credential problems. They are raised as
                // UnauthorisedException so a caller can tell them apart from other failures by
                // type.
                if (returndata.Code == "MISSING_CREDENTIALS" || returndata.Code == "INVALID_CREDENTIALS" || returndata.Code == "UNAUTHORIZED" || returndata.Code == "CLIENT_OR_AGENT_NOT_AUTHORISED")
                    throw new UnauthorisedException(ret, rex);

                // Every other service error becomes a plain Exception carrying the collected text.
                throw new Exception(ret, rex);
            }
            catch (Exception ex)
            {
                // Exceptions thrown inside the WebException handler are not caught here, because
                // sibling catch clauses do not cover each other. This clause only sees
                // non-WebException failures from the try block, such as a serializer error on a
                // successful reply.
                throw ex;
            }
        }

        /// <summary>
        /// Lists VAT obligations for a VRN, optionally filtered by a date range and by status, and
        /// returns the deserialized obligationsResponse. A from equal to default(DateTime) switches
        /// the date filter off, and to is then ignored.
        /// </summary>
        public obligationsResponse obligations(bool isTest,  string TestScenario, string mtdBASE_URL, string accesstoken, string refreshtoken, string vrn, DateTime from, DateTime to, string Status, string pUser, string pDeviceGUID, string pApplicationName, string pApplicationVersion, string pApplicationLicence, int pScreenWidth, int pScreenHeight, int pFormWidth, int pFormHeight)
        {

            try
            {
                string response = string.Empty;
                string apiUrl = string.Empty;
                // Andset records whether the query string has already been opened, so the status
                // parameter knows whether to join with & or start with ?.
                bool Andset = false;

                apiUrl = mtdBASE_URL + string.Format(@"organisations/vat/{0}/obligations", vrn);
                if (from != default(DateTime))
                {
                    // The span is capped at 365 days: with from and to 400 days apart, to becomes
                    // from plus 365 days. A to earlier than from gives a negative span and is sent
                    // unchanged.
                    if ((to - from).TotalDays > 365)
                    {
                        to = from.AddDays(365);
                    }
                    // The placeholders start at {1}, so vrn, passed as argument {0}, is not
                    // written into this fragment. The result reads ?from=yyyy-MM-dd&to=yyyy-MM-dd.
                    apiUrl += string.Format(@"?from={1}&to={2}", vrn, from.ToString("yyyy-MM-dd"), to.ToString("yyyy-MM-dd"));
                    Andset = true;

                }

                // A null Status adds nothing. Otherwise it is appended verbatim, so with no date
                // range the URL ends in ?status= followed by the value.
                if (Status != null)
                {
                    if (Andset)
                        apiUrl += "&";
                    else
                        apiUrl += "?";
                    apiUrl += "status=" + Status;
                }

                System.Net.ServicePointManager.Expect100Continue = false;

                using (VELRIDEXWebClient client = new VELRIDEXWebClient())
                {
                    client.Proxy = null;
                    client.Headers.Add("Accept", @"application/vnd.hmrc.1.0+json");
                    client.Headers.Add("Content-Type", @"application/json");

                    // The scenario header is added only when isTest is true and TestScenario is
                    // non-null; an empty string is still sent.
                    if (isTest)
                        if (TestScenario != null)
                            client.Headers.Add("Gov-Test-Scenario", TestScenario);

                    client.Headers.Add("Authorization", @"Bearer " + accesstoken);
                    client.Headers = HMRCFraudHeaders.Addfraudheaders(client.Headers, pUser, pDeviceGUID, pApplicationName, pApplicationVersion, pApplicationLicence, pScreenWidth, pScreenHeight, pFormWidth, pFormHeight);


                    // A GET; any non-success status surfaces as a WebException and goes to the
                    // handler below.
                    string sendResponse = client.DownloadString(apiUrl);
                    string correlationId = client.ResponseHeaders["X-CorrelationId"].ToString();

                    //Deserialize   and return
                    System.Web.Script.Serialization.JavaScriptSerializer ser = new System.Web.Script.Serialization.JavaScriptSerializer();
                    // JSON keys with no matching property are skipped, and properties missing from
                    // the JSON keep their defaults.
                    obligationsResponse returndata = ser.Deserialize<obligationsResponse>(sendResponse);

                    return returndata;
                }
            }
            catch (WebException rex)
            {
                string ret = "";

                // Something more serious happened
                // like for example you don't have network access
                // we cannot talk about a server exception here as
                // the server probably was never reached

                if (rex.Response == null)
                {
                    ret = rex.Message;
                    throw new Exception(ret, rex);
                }

                System.IO.Stream responseStream = rex.Response.GetResponseStream();
                System.IO.StreamReader Reader = new System.IO.StreamReader(responseStream);
                string jsonresponse = Reader.ReadToEnd();

                System.Web.Script.Serialization.JavaScriptSerializer ser = new System.Web.Script.Serialization.JavaScriptSerializer();

                // Same error parsing as createTestUser: the body is read as JSON into
                // errorResponse before any message is built.
                errorResponse returndata = ser.Deserialize<errorResponse>(jsonresponse);

                if (returndata == null)
                {
                    ret = rex.Message;
                    throw new Exception(ret, rex);
                }

                // Each service error message is followed by one space, so the final text ends with
                // a space.
                if (returndata.errors != null && returndata.errors.Count > 0)
                {
                    foreach (SOLMELIN.HMRC.Error item in returndata.errors)
                    {
                        ret = ret + item.message + " ";
                    }
                }
                else
                {
                    if (string.IsNullOrEmpty(returndata.Code))
                        ret = returndata.message;
                    else
                        ret = returndata.Code;
                }


                // Only returndata.Code decides the exception type, whichever branch produced the
                // message.
                if (returndata.Code == "MISSING_CREDENTIALS" || returndata.Code == "INVALID_CREDENTIALS" || returndata.Code == "UNAUTHORIZED" || returndata.Code == "CLIENT_OR_AGENT_NOT_AUTHORISED")
                    throw new UnauthorisedException(ret, rex);

                throw new Exception(ret, rex);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }


        /// <summary>
        /// Fetches VAT liabilities for a VRN between from and to and returns liabilitiesResponse.
        /// Unlike obligations, the range is always sent and is neither capped nor checked, so
        /// default dates go out formatted as they stand.
        /// </summary>
        public liabilitiesResponse retrieveVATliabilities(bool isTest, string TestScenario, string mtdBASE_URL, string accesstoken, string refreshtoken, string vrn, DateTime from, DateTime to, string pUser, string pDeviceGUID, string pApplicationName, string pApplicationVersion, string pApplicationLicence, int pScreenWidth, int pScreenHeight, int pFormWidth, int pFormHeight)
        {

            try
            {
                string response = string.Empty;

                System.Net.ServicePointManager.Expect100Continue = false;

                using (VELRIDEXWebClient client = new VELRIDEXWebClient())
                {
                    client.Proxy = null;
                    client.Headers.Add("Accept", @"application/vnd.hmrc.1.0+json");
                    client.Headers.Add("Content-Type", @"application/json");

                    if (isTest)
                        if (TestScenario != null)
                            client.Headers.Add("Gov-Test-Scenario", TestScenario);

                    // Authorization is added after the scenario header but before the fraud
                    // headers, so Addfraudheaders receives the bearer token too.
                    client.Headers.Add("Authorization", @"Bearer " + accesstoken);
                    client.Headers = HMRCFraudHeaders.Addfraudheaders(client.Headers, pUser, pDeviceGUID, pApplicationName, pApplicationVersion, pApplicationLicence, pScreenWidth, pScreenHeight, pFormWidth, pFormHeight);

                    // Here vrn fills {0} in the path and the two dates fill {1} and {2} as
                    // yyyy-MM-dd in the query.
                    string sendResponse = client.DownloadString(mtdBASE_URL + string.Format(@"organisations/vat/{0}/liabilities?from={1}&to={2}", vrn, from.ToString("yyyy-MM-dd"), to.ToString("yyyy-MM-dd")));
                    string correlationId = client.ResponseHeaders["X-CorrelationId"].ToString();

                    //Deserialize   and return
                    System.Web.Script.Serialization.JavaScriptSerializer ser = new System.Web.Script.Serialization.JavaScriptSerializer();
                    // The whole reply body is deserialized in one pass into liabilitiesResponse.
                    liabilitiesResponse returndata = ser.Deserialize<liabilitiesResponse>(sendResponse);

                    return returndata;
                }
            }
            catch (WebException rex)
            {
                string ret = "";

                // Something more serious happened
                // like for example you don't have network access
                // we cannot talk about a server exception here as
                // the server probably was never reached

                if (rex.Response == null)
                {
                    ret = rex.Message;
                    throw new Exception(ret, rex);
                }

                System.IO.Stream responseStream = rex.Response.GetResponseStream();
                System.IO.StreamReader Reader = new System.IO.StreamReader(responseStream);
                string jsonresponse = Reader.ReadToEnd();

                System.Web.Script.Serialization.JavaScriptSerializer ser = new System.Web.Script.Serialization.JavaScriptSerializer();

                // A body that deserializes to null leads to the WebException message in the next
                // step.
                errorResponse returndata = ser.Deserialize<errorResponse>(jsonresponse);

                if (returndata == null)
                {
                    ret = rex.Message;
                    throw new Exception(ret, rex);
                }

                if (returndata.errors != null && returndata.errors.Count > 0)
                {
                    foreach (SOLMELIN.HMRC.Error item in returndata.errors)
                    {
                        ret = ret + item.message + " ";
                    }
                }
                else
                {
                    if (string.IsNullOrEmpty(returndata.Code))
                        ret = returndata.message;
                    else
                        ret = returndata.Code;
                }


                // Credential codes become UnauthorisedException here exactly as in the other VAT
                // calls.
                if (returndata.Code == "MISSING_CREDENTIALS" || returndata.Code == "INVALID_CREDENTIALS" || returndata.Code == "UNAUTHORIZED" || returndata.Code == "CLIENT_OR_AGENT_NOT_AUTHORISED")
                    throw new UnauthorisedException(ret, rex);

                throw new Exception(ret, rex);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// Same request shape as retrieveVATliabilities, sent to the payments path and deserialized
        /// into paymentResponse, whose Payment items expose receivedDate.
        /// </summary>
        public paymentResponse retrieveVATPayments(bool isTest, string TestScenario, string mtdBASE_URL, string accesstoken, string refreshtoken, string vrn, DateTime from, DateTime to, string pUser, string pDeviceGUID, string pApplicationName, string pApplicationVersion, string pApplicationLicence, int pScreenWidth, int pScreenHeight, int pFormWidth, int pFormHeight)
        {

            try
            {
                string response = string.Empty;

                System.Net.ServicePointManager.Expect100Continue = false;

                using (VELRIDEXWebClient client = new VELRIDEXWebClient())
                {
                    client.Proxy = null;
                    client.Headers.Add("Accept", @"application/vnd.hmrc.1.0+json");
                    client.Headers.Add("Content-Type", @"application/json");

                    if (isTest)
                        if (TestScenario != null)
                            client.Headers.Add("Gov-Test-Scenario", TestScenario);

                    client.Headers.Add("Authorization", @"Bearer " + accesstoken);
                    client.Headers = HMRCFraudHeaders.Addfraudheaders(client.Headers, pUser, pDeviceGUID, pApplicationName, pApplicationVersion, pApplicationLicence, pScreenWidth, pScreenHeight, pFormWidth, pFormHeight);

                    // The range is passed straight through, with no 365-day cap as in obligations.
                    string sendResponse = client.DownloadString(mtdBASE_URL + string.Format(@"organisations/vat/{0}/payments?from={1}&to={2}", vrn, from.ToString("yyyy-MM-dd"), to.ToString("yyyy-MM-dd")));
                    string correlationId = client.ResponseHeaders["X-CorrelationId"].ToString();

                    //Deserialize   and return
                    System.Web.Script.Serialization.JavaScriptSerializer ser = new System.Web.Script.Serialization.JavaScriptSerializer();
                    // Payments whose received string is not yyyy-MM-dd load here without error,
                    // but throw later when receivedDate is read.
                    paymentResponse returndata = ser.Deserialize<paymentResponse>(sendResponse);

                    return returndata;
                }
            }
            catch (WebException rex)
            {
                string ret = "";

                // Something more serious happened
                // like for example you don't have network access
                // we cannot talk about a server exception here as
                // the server probably was never reached

                if (rex.Response == null)
                {
                    ret = rex.Message;
                    throw new Exception(ret, rex);
                }

                System.IO.Stream responseStream = rex.Response.GetResponseStream();
                System.IO.StreamReader Reader = new System.IO.StreamReader(responseStream);
                string jsonresponse = Reader.ReadToEnd();

                System.Web.Script.Serialization.JavaScriptSerializer ser = new System.Web.Script.Serialization.JavaScriptSerializer();

                // Same errorResponse parsing as the other handlers; a non-JSON body makes the
                // serializer throw from inside this block.
                errorResponse returndata = ser.Deserialize<errorResponse>(jsonresponse);

                if (returndata == null)
                {
                    ret = rex.Message;
                    throw new Exception(ret, rex);
                }

                if (returndata.errors != null && returndata.errors.Count > 0)
                {
                    foreach (SOLMELIN.HMRC.Error item in returndata.errors)
                    {
                        ret = ret + item.message + " ";
                    }
                }
                else
                {
                    if (string.IsNullOrEmpty(returndata.Code))
                        ret = returndata.message;
                    else
                        ret = returndata.Code;
                }


                // Only the four listed codes are treated as credential failures; any other Code,
                // including an empty one, becomes a plain Exception.
                if (returndata.Code == "MISSING_CREDENTIALS" || returndata.Code == "INVALID_CREDENTIALS" || returndata.Code == "UNAUTHORIZED" || returndata.Code == "CLIENT_OR_AGENT_NOT_AUTHORISED")
                    throw new UnauthorisedException(ret, rex);

                throw new Exception(ret, rex);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// POSTs a VAT return as JSON and returns the service's returnsResponse with the receipt
        /// headers attached. Failures go through the same errorResponse path as the read calls.
        /// </summary>
        public returnsResponse submitVATReturn(bool isTest, string TestScenario, string mtdBASE_URL, string accesstoken, string refreshtoken, string vrn, returnsRequest vatReturn, string pUser, string pDeviceGUID, string pApplicationName, string pApplicationVersion, string pApplicationLicence, int pScreenWidth, int pScreenHeight, int pFormWidth, int pFormHeight)
        {
            try
            {
                string response = string.Empty;

                System.Net.ServicePointManager.Expect100Continue = false;

                using (VELRIDEXWebClient client = new VELRIDEXWebClient())
                {
                    client.Proxy = null;
                    client.Headers.Add("Accept", @"application/vnd.hmrc.1.0+json");
                    client.Headers.Add("Content-Type", @"application/json");

                    if (isTest)
                        if (TestScenario != null)
                            client.Headers.Add("Gov-Test-Scenario", TestScenario);

                    client.Headers.Add("Authorization", @"Bearer " + accesstoken);
                    client.Headers = HMRCFraudHeaders.Addfraudheaders(client.Headers, pUser, pDeviceGUID, pApplicationName, pApplicationVersion, pApplicationLicence, pScreenWidth, pScreenHeight, pFormWidth, pFormHeight);

                    System.Web.Script.Serialization.JavaScriptSerializer ser2 = new System.Web.Script.Serialization.JavaScriptSerializer();
                    // JavaScriptSerializer writes each public property of returnsRequest under its
                    // own name, so the payload mirrors that class field for field.
                    string payload= ser2.Serialize(vatReturn);

                    // UploadString sends the payload with the POST method, and the reply body
                    // comes back as a string. Content-Type was already set to application/json
                    // above.
                    string sendResponse = client.UploadString(mtdBASE_URL + string.Format(@"organisations/vat/{0}/returns", vrn), "POST", payload);
                    string correlationId = client.ResponseHeaders["X-CorrelationId"].ToString();

                    //Deserialize JSON
                    System.Web.Script.Serialization.JavaScriptSerializer ser = new System.Web.Script.Serialization.JavaScriptSerializer();
                    returnsResponse returndata = ser.Deserialize<returnsResponse>(sendResponse);
                    // The receipt values exist only as response headers, so they are copied onto
                    // the deserialized body once the POST has completed.
                    returndata.ReceiptID = client.ResponseHeaders["Receipt-ID"].ToString();
                    returndata.ReceiptTimestamp = client.ResponseHeaders["Receipt-Timestamp"].ToString();
                    return returndata;
                }
            }
            catch (WebException rex)
            {
                string ret = "";

                // Something more serious happened
                // like for example you don't have network access
                // we cannot talk about a server exception here as
                // the server probably was never reached

                if (rex.Response == null)
                {
                    ret = rex.Message;
                    throw new Exception(ret, rex);
                }

                System.IO.Stream responseStream = rex.Response.GetResponseStream();
                System.IO.StreamReader Reader = new System.IO.StreamReader(responseStream);
                string jsonresponse = Reader.ReadToEnd();

                System.Web.Script.Serialization.JavaScriptSerializer ser = new System.Web.Script.Serialization.JavaScriptSerializer();

                // If deserialization succeeds but both errors and Code are empty, ret ends up as
                // returndata.message, which may itself be null.
                errorResponse returndata = ser.Deserialize<errorResponse>(jsonresponse);

                if (returndata == null)
                {
                    ret = rex.Message;
                    throw new Exception(ret, rex);
                }

                if (returndata.errors != null && returndata.errors.Count > 0)
                {
                    foreach (SOLMELIN.HMRC.Error item in returndata.errors)
                    {
                        ret = ret + item.message + " ";
                    }
                }
                else
                {
                    if (string.IsNullOrEmpty(returndata.Code))
                        ret = returndata.message;
                    else
                        ret = returndata.Code;
                }

                
                    // A rejected submission with a credential code becomes UnauthorisedException;
                    // validation errors fall through to Exception with their joined messages.
                    if (returndata.Code == "MISSING_CREDENTIALS" || returndata.Code == "INVALID_CREDENTIALS" || returndata.Code == "UNAUTHORIZED" || returndata.Code == "CLIENT_OR_AGENT_NOT_AUTHORISED")
                        throw new UnauthorisedException(ret, rex);

                    throw new Exception(ret, rex);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Fetches a submitted return for one periodKey. The reply is deserialized into
        /// returnsRequest, the same shape that submitVATReturn sends.
        /// </summary>
        public returnsRequest viewVATReturn(bool isTest, string TestScenario, string mtdBASE_URL, string accesstoken, string refreshtoken, string vrn, string periodKey,string pUser, string pDeviceGUID, string pApplicationName, string pApplicationVersion, string pApplicationLicence, int pScreenWidth, int pScreenHeight, int pFormWidth, int pFormHeight)
        {

            try
            {
                string response = string.Empty;

                System.Net.ServicePointManager.Expect100Continue = false;

                using (VELRIDEXWebClient client = new VELRIDEXWebClient())
                {
                    client.Proxy = null;
                    client.Headers.Add("Accept", @"application/vnd.hmrc.1.0+json");
                    client.Headers.Add("Content-Type", @"application/json");

                    if (isTest)
                        if (TestScenario != null)
                            client.Headers.Add("Gov-Test-Scenario", TestScenario);

                    client.Headers.Add("Authorization", @"Bearer " + accesstoken);
                    client.Headers = HMRCFraudHeaders.Addfraudheaders(client.Headers, pUser, pDeviceGUID, pApplicationName, pApplicationVersion, pApplicationLicence, pScreenWidth, pScreenHeight, pFormWidth, pFormHeight);

                    // The period key is URL-encoded, so reserved characters such as / become
                    // escapes and the key stays a single path segment.
                    string sendResponse = client.DownloadString(mtdBASE_URL + string.Format(@"organisations/vat/{0}/returns/{1}", vrn, WebUtility.UrlEncode(periodKey)));
                    string correlationId = client.ResponseHeaders["X-CorrelationId"].ToString();

                    //Deserialize   and return
                    System.Web.Script.Serialization.JavaScriptSerializer ser = new System.Web.Script.Serialization.JavaScriptSerializer();
                    // The reply is read into the request class, so any field the service returns
                    // beyond those properties is dropped.
                    returnsRequest returndata = ser.Deserialize<returnsRequest>(sendResponse);

                    return returndata;
                }
            }
            catch (WebException rex)
            {
                string ret = "";

                // Something more serious happened
                // like for example you don't have network access
                // we cannot talk about a server exception here as
                // the server probably was never reached

                if (rex.Response == null)
                {
                    ret = rex.Message;
                    throw new Exception(ret, rex);
                }

                System.IO.Stream responseStream = rex.Response.GetResponseStream();
                System.IO.StreamReader Reader = new System.IO.StreamReader(responseStream);
                string jsonresponse = Reader.ReadToEnd();

                System.Web.Script.Serialization.JavaScriptSerializer ser = new System.Web.Script.Serialization.JavaScriptSerializer();

                // Same errorResponse parsing as the other handlers.
                errorResponse returndata = ser.Deserialize<errorResponse>(jsonresponse);

                if (returndata == null)
                {
                    ret = rex.Message;
                    throw new Exception(ret, rex);
                }

                if (returndata.errors != null && returndata.errors.Count > 0)
                {
                    foreach (SOLMELIN.HMRC.Error item in returndata.errors)
                    {
                        ret = ret + item.message + " ";
                    }
                }
                else
                {
                    if (string.IsNullOrEmpty(returndata.Code))
                        ret = returndata.message;
                    else
                        ret = returndata.Code;
                }


                // The UnauthorisedException check happens after ret is built, so the exception
                // carries the joined messages, not only the code.
                if (returndata.Code == "MISSING_CREDENTIALS" || returndata.Code == "INVALID_CREDENTIALS" || returndata.Code == "UNAUTHORIZED" || returndata.Code == "CLIENT_OR_AGENT_NOT_AUTHORISED")
                    throw new UnauthorisedException(ret, rex);

                throw new Exception(ret, rex);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Sends a GET carrying the full fraud-prevention header set to the test validation path
        /// and returns the deserialized fraudResponse.
        /// </summary>
        public fraudResponse validateFraudHeaders(bool isTest, string TestScenario, string mtdBASE_URL, string accesstoken, string refreshtoken, string vrn, string periodKey,string pUser, string pDeviceGUID, string pApplicationName, string pApplicationVersion, string pApplicationLicence, int pScreenWidth, int pScreenHeight, int pFormWidth, int pFormHeight)
        {
           
            try
            {
                string response = string.Empty;

                System.Net.ServicePointManager.Expect100Continue = false;

                using (VELRIDEXWebClient client = new VELRIDEXWebClient())
                {
                    client.Proxy = null;
                    client.Headers.Add("Accept", @"application/vnd.hmrc.1.0+json");
                    client.Headers.Add("Content-Type", @"application/json");

                    if (isTest)
                        if (TestScenario != null)
                            client.Headers.Add("Gov-Test-Scenario", TestScenario);

                    client.Headers.Add("Authorization", @"Bearer " + accesstoken);
                    // The headers added here are what the endpoint inspects, so this call checks
                    // whatever Addfraudheaders produces from these parameters.
                    client.Headers = HMRCFraudHeaders.Addfraudheaders(client.Headers, pUser, pDeviceGUID, pApplicationName, pApplicationVersion, pApplicationLicence, pScreenWidth, pScreenHeight, pFormWidth, pFormHeight);

                    // The path is appended to mtdBASE_URL as given, with no query string; no
                    // correlation header is read from this reply.
                    string sendResponse = client.DownloadString(mtdBASE_URL + "test/fraud-prevention-headers/validate");

                    //Deserialize   and return
                    System.Web.Script.Serialization.JavaScriptSerializer ser = new System.Web.Script.Serialization.JavaScriptSerializer();
                    fraudResponse returndata = ser.Deserialize<fraudResponse>(sendResponse);

                    return returndata;
                }
            }
            catch (WebException rex)
            {
                string ret = "";

                // Something more serious happened
                // like for example you don't have network access
                // we cannot talk about a server exception here as
                // the server probably was never reached

                if (rex.Response == null)
                {
                    ret = rex.Message;
                    throw new Exception(ret, rex);
                }

                System.IO.Stream responseStream = rex.Response.GetResponseStream();
                System.IO.StreamReader Reader = new System.IO.StreamReader(responseStream);
                string jsonresponse = Reader.ReadToEnd();

                System.Web.Script.Serialization.JavaScriptSerializer ser = new System.Web.Script.Serialization.JavaScriptSerializer();

                // Same errorResponse parsing as the other handlers.
                errorResponse returndata = ser.Deserialize<errorResponse>(jsonresponse);

                if (returndata == null)
                {
                    ret = rex.Message;
                    throw new Exception(ret, rex);
                }

                if (returndata.errors != null && returndata.errors.Count > 0)
                {
                    foreach (SOLMELIN.HMRC.Error item in returndata.errors)
                    {
                        ret = ret + item.message + " ";
                    }
                }
                else
                {
                    if (string.IsNullOrEmpty(returndata.Code))
                        ret = returndata.message;
                    else
                        ret = returndata.Code;
                }


                // Credential codes still become UnauthorisedException on this test endpoint.
                if (returndata.Code == "MISSING_CREDENTIALS" || returndata.Code == "INVALID_CREDENTIALS" || returndata.Code == "UNAUTHORIZED" || returndata.Code == "CLIENT_OR_AGENT_NOT_AUTHORISED")
                    throw new UnauthorisedException(ret, rex);

                throw new Exception(ret, rex);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

    }
}
