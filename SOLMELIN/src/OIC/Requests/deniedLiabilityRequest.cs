using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SOLMELIN.OIC.Requests
{
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable()]
    [DebuggerStepThrough()]
    public class deniedLiabilityRequest
    {

        [XmlElement("claimID")]
        public string claimID { get; set; }

        [XmlElement("claimantDecision")]
        public string claimantDecision { get; set; }

        [XmlElement("note")]
        public string note { get; set; }
    }
}
