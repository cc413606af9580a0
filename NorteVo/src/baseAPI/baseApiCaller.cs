using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using Newtonsoft.Json;

namespace NorteVo.baseAPI
{
    /// <summary>Calls a JSON web API under one base URL with a bearer token.</summary>
    public class baseApiCaller
    {
        private readonly string mBaseUrl;
        private readonly string mBearerToken;
        private readonly Dictionary<string, string> mHeaders;

        public baseApiCaller(string pBaseUrl, string pBearerToken, Dictionary<string, string> pHeaders)
        {
            mBaseUrl = pBaseUrl.TrimEnd('/');
            mBearerToken = pBearerToken;
            mHeaders = pHeaders;
        }

        public T Get<T>(string pRelativeUrl)
        {
            return Call<T>("GET", pRelativeUrl, null);
        }

        public T Post<T>(string pRelativeUrl, object pBody)
        {
            return Call<T>("POST", pRelativeUrl, JsonConvert.SerializeObject(pBody));
        }

        private T Call<T>(string pMethod, string pRelativeUrl, string pJson)
        {
            using (VELRIDEXWebClient lClient = new VELRIDEXWebClient())
            {
                lClient.Encoding = Encoding.UTF8;
                lClient.Headers[HttpRequestHeader.Accept] = "application/json";
                if (!string.IsNullOrEmpty(mBearerToken)) lClient.Headers[HttpRequestHeader.Authorization] = "Bearer " + mBearerToken;
                if (mHeaders != null)
                    foreach (KeyValuePair<string, string> lHeader in mHeaders) lClient.Headers[lHeader.Key] = lHeader.Value;
                string lUrl = mBaseUrl + "/" + pRelativeUrl.TrimStart('/');
                try
                {
                    string lResponse;
                    if (pJson == null)
                        lResponse = lClient.DownloadString(lUrl);
                    else
                    {
                        lClient.Headers[HttpRequestHeader.ContentType] = "application/json";
                        lResponse = lClient.UploadString(lUrl, pMethod, pJson);
                    }
                    return JsonConvert.DeserializeObject<T>(lResponse);
                }
                catch (WebException ex) when (ex.Response is HttpWebResponse)
                {
                    HttpWebResponse lResponse = (HttpWebResponse)ex.Response;
                    string lBody;
                    using (StreamReader lReader = new StreamReader(lResponse.GetResponseStream())) lBody = lReader.ReadToEnd();
                    throw new BaseAPICallerException(lResponse.StatusCode, lBody, ex);
                }
            }
        }
    }

    public class BaseAPICallerException : Exception
    {
        public HttpStatusCode StatusCode { get; private set; }
        public string ResponseBody { get; private set; }

        public BaseAPICallerException(HttpStatusCode pStatusCode, string pResponseBody, Exception pInner)
            : base(string.Format("{0} ({1}): {2}", (int)pStatusCode, pStatusCode, pResponseBody), pInner)
        {
            StatusCode = pStatusCode;
            ResponseBody = pResponseBody;
        }
    }
}
