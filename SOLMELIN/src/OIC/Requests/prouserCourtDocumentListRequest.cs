using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SOLMELIN.OIC.Requests
{
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable()]
    [DebuggerStepThrough()]
    public class prouserCourtDocumentListRequest
    {

        [XmlElement("claimID")]
        public string claimID { get; set; }

        [XmlElement("anyOtherClaimsRelatedToThisAccident")]
        public bool? anyOtherClaimsRelatedToThisAccident { get; set; }

        [XmlElement("anyOtherCourtProceedingsRelatedToThisAccident")]
        public bool? anyOtherCourtProceedingsRelatedToThisAccident { get; set; }

        [XmlElement("anyCourtDecisions")]
        public bool? anyCourtDecisions { get; set; }

        [XmlElement("infoOnCourtOrder")]
        public string infoOnCourtOrder { get; set; }
    }
}
