using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SOLMELIN.OIC.Requests
{
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable()]
    [DebuggerStepThrough()]
    public class withdrawClaimRequest
    {

        [XmlElement("claimID")]
        public string claimID { get; set; }

        [XmlElement("withdrawalMotivation")]
        public string withdrawalMotivation { get; set; }

        [XmlElement("withdrawalReason")]
        public string withdrawalReason { get; set; }
    }
}
