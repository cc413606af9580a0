/*
 * Body for the invitation POST; createNewAuthorisation replaces service with one fixed entry
 * before sending.
 */
namespace SOLMELIN.HMRC.Agents
{
    public class authorisationRequest
    {
        public System.Collections.Generic.List<string> service { get; set; }
        public string clientIdType { get; set; }
        public string clientId { get; set; }
        public string knownFact { get; set; }
    }
}
