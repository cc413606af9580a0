using System;
using System.Net;

namespace NorteVo
{
    /// <summary>The WebClient the web-service callers use: TLS 1.2, a longer timeout and the environment's http_proxy.</summary>
    public class VELRIDEXWebClient : WebClient
    {
        public int Timeout { get; set; } = 120000;

        public VELRIDEXWebClient()
        {
            ServicePointManager.SecurityProtocol |= SecurityProtocolType.Tls12;
        }

        protected override WebRequest GetWebRequest(Uri address)
        {
            WebRequest lRequest = base.GetWebRequest(address);
            lRequest.Timeout = Timeout;
            // A caller's Proxy = null skips proxy detection; a proxy the environment names (http_proxy) is still used for http.
            string lProxy = Environment.GetEnvironmentVariable("http_proxy");
            if (lRequest.Proxy == null && address.Scheme == Uri.UriSchemeHttp && !string.IsNullOrEmpty(lProxy))
                lRequest.Proxy = new WebProxy(lProxy, true);
            return lRequest;
        }
    }
}
