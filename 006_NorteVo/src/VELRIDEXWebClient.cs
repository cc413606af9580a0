using System;
using System.Net;

namespace NorteVo
{
    /// <summary>The WebClient the web-service callers use: TLS 1.2 and a longer timeout.</summary>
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
            return lRequest;
        }
    }
}
