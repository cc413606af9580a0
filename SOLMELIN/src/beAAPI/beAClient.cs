/*
 * Sends one JSON payload to a REST endpoint through RestSharp and turns a status-200 reply into an
 * object of the caller's type.
 */
using System;
using System.Web;
using System.Net;
using System.Security.Cryptography.X509Certificates;
using System.Security.Authentication;
using System.Data.SqlClient;
using System.Runtime.CompilerServices;
using NorteVo;
using System.Reflection.Emit;
using Newtonsoft.Json;
using SOLMELIN;
using RestSharp;


namespace SOLMELIN.beAAPI
{
    public class beAClient
    {
        /// <summary>
        /// Builds a request with a bex-ident header and puts the JSON, passed through
        /// CryptoUtil.ByteToAsciiUTF8, in form parameter j. Only status 200 is deserialized. Any
        /// other status, including other 2xx codes, throws an Exception that carries the response's
        /// error message and inner exception.
        /// </summary>
        public T APIExecute<T>(RestClient client, Method method, string endpoint, string bexIdent, string json)
        {
            RestRequest request = null;
            T result = default;

            try
            {
                request = new RestRequest(endpoint, method);

                request.AddHeader("content-type", "application/x-www-form-urlencoded");
                request.AddHeader("bex-ident", bexIdent);
                request.AddParameter("j", NorteVo.CryptoUtil.ByteToAsciiUTF8(json), true);
                RestResponse response = client.Execute(request);
                if (response.StatusCode == HttpStatusCode.OK)
                {
                    result = JsonConvert.DeserializeObject<T>(response.Content);
                }
                else
                {
                    string ex1 =  String.Format("StatusCode = {0} - {1}", response.StatusCode, response.ErrorMessage);
                    throw new Exception(response.ErrorMessage, response.ErrorException);
                }
            }
            catch (System.Exception ex)
            {
                throw ex;
            }
            return result;
        }
    }
}
