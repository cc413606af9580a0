/*
 * Shape of an authorisation request record with its self link, agent reference, services, status
 * and expiry. created and updated stay DateTime.MinValue if a deserializer leaves them unset.
 */
using System;

namespace SOLMELIN.HMRC.Agents
{
    public class authorisationRequestsResponse
    {
        public Links _links { get; set; }
        public DateTime created { get; set; }
        public string arn { get; set; }
        public System.Collections.Generic.List<string> service { get; set; }
        public string status { get; set; }
        public string expiresOn { get; set; }
        public string clientActionUrl { get; set; }
        public DateTime updated { get; set; }
    }
}
