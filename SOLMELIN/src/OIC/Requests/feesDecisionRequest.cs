using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SOLMELIN.OIC.Requests {
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable()]
    [DebuggerStepThrough()]
    [XmlInclude(typeof(Offer))]
    public class feesDecisionRequest {

        [XmlElement("claimID")]
        public string claimID { get; set; }

        [XmlElement("proposalAccepted")]
        public string proposalAccepted { get; set; }

        [XmlElement("offer")]
        public List<Offer> offer { get; set; }
    }

    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable()]
    [DebuggerStepThrough()]
    public class Offer {

        [XmlElement("category")]
        public string category { get; set; }

        [XmlElement("isOngoingLoss")]
        public bool isOngoingLoss { get; set; }

        [XmlElement("descrition")]
        public string descrition { get; set; }

        [XmlElement("amount")]
        public decimal amount { get; set; }

        [XmlElement("evidenceToUpload")]
        public string evidenceToUpload { get; set; }
    }
}
