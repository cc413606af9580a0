/*
 * Calls two web APIs with plain .NET web clients and returns what they send back. helloUser sends
 * a bearer token to the hello/user path and returns the raw response text. getMOTHistory asks for
 * a registration's MOT tests and deserializes the JSON array. Both bypass any proxy and turn a
 * WebException into a plain Exception that keeps the original as its inner exception. Its message
 * is the HTTP status description when a response exists, otherwise the exception message.
 */
using Newtonsoft.Json;
using System;
using System.Net;



namespace SOLMELIN.MOTHistory
{
    public class MOTAPI
    {
        public string helloUser( string mtdBASE_URL, string token )
        {
            try
            {
                string responseString = string.Empty;

                // This is a process-wide setting: it turns off the Expect: 100-continue handshake
                // for every later request in the program.
                ServicePointManager.Expect100Continue = false;

                using ( WebClient client = new NorteVo.VELRIDEXWebClient() )
                {
                    // Bypass any local web proxy
                    client.Proxy = null;

                    // This call is with user restricted scope - 'Hello User'
                    client.Headers.Add( "Accept", "application/vnd.hmrc.1.0+json" );
                    client.Headers.Add( "Authorization", "Bearer "+token );

                    // The base URL is joined without a separator, so it must end with a slash.
                    responseString = client.DownloadString( mtdBASE_URL + "hello/user" );
                    return responseString;
                }
            }
            catch ( WebException ex )
            {
                HttpWebResponse webResponse = (HttpWebResponse)ex.Response;

                throw new System.Exception( webResponse != null ? webResponse.StatusDescription : ex.Message, ex );

            }
            catch ( Exception ex )
            {
                throw ex;
            }
        }


        public motHistoryResponse getMOTHistory( string mtdBASE_URL, string vrn )
        {
            try
            {
                WebRequest req = WebRequest.Create(mtdBASE_URL + "trade/vehicles/mot-tests?registration=" + vrn);
                req.Proxy = null;
                req.Headers.Add( "x-api-key", "YOUR_API_KEY" );
                req.ContentType = "application/json";
                req.Method = "GET";
                // GetResponse throws WebException for error status codes, and the catch below
                // converts it.
                HttpWebResponse resp = (HttpWebResponse)req.GetResponse();

                string json;
                using ( var sr = new System.IO.StreamReader( resp.GetResponseStream() ) )
                {
                    json = sr.ReadToEnd();
                }

                System.Collections.Generic.List<string> errors = new System.Collections.Generic.List<string>();
                // The reply is expected to be a JSON array. The error handler records the failing
                // member, or the error context when there is no member. It then marks the error
                // handled, so a bad member is skipped and deserialization carries on.
                System.Collections.Generic.List<motHistoryResponse> oResponses = JsonConvert.DeserializeObject<System.Collections.Generic.List<motHistoryResponse>>( json,
                                          new JsonSerializerSettings
                                          {
                                              NullValueHandling = NullValueHandling.Ignore,
                                              Error = delegate ( object sender, Newtonsoft.Json.Serialization.ErrorEventArgs earg ) // Log any serialisation errors
                                              {
                                                  if ( earg.ErrorContext.Member == null )
                                                      errors.Add( earg.ErrorContext.ToString() );
                                                  else
                                                      errors.Add( earg.ErrorContext.Member.ToString() );

                                                  earg.ErrorContext.Handled = true;
                                              },
                                          } );

                // Only the first entry is returned. An empty array makes this index throw
                // ArgumentOutOfRangeException, which the general catch rethrows.
                motHistoryResponse oResponse = oResponses[0];

                return oResponse;
            }
            catch ( WebException ex )
            {
                HttpWebResponse webResponse = (HttpWebResponse)ex.Response;

                throw new System.Exception( webResponse != null ? webResponse.StatusDescription : ex.Message, ex );

            }
            catch ( Exception ex )
            {
                throw ex;
            }
        }
    }
}
