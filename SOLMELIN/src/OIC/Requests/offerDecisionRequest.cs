using System;
using System.Collections.Generic;
using SOLMELIN.OIC.Responses;
using SOLMELIN.OIC.Classes;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SOLMELIN.OIC.Requests {
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable()]
    [DebuggerStepThrough()]
    [XmlInclude(typeof(SignatoryDetails))]
    [XmlInclude(typeof(disputeOfferDecisionRequest))]
    public class offerDecisionRequest {

        [XmlElement("claimID")]
        public string claimID { get; set; }

        [XmlElement("offerAccepted")]
        public string offerAccepted { get; set; }

        [XmlElement("signatoryDetails")]
        public SignatoryDetails signatoryDetails { get; set; }
    }

    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable()]
    [DebuggerStepThrough()]
    [XmlInclude(typeof(items))]
    public class disputeOfferDecisionRequest : offerDecisionRequest {

        [XmlElement("returnTo")]
        public string returnTo { get; set; }

        [XmlElement("items")]
        public List<items> items { get; set; }
    }

    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable()]
    [DebuggerStepThrough()]
    public class items {

        [XmlElement("counterOffer")]
        public decimal counterOffer { get; set; }

        [XmlElement("reason")]
        public string reason { get; set; }

        [XmlElement("lossCategory")]
        public string lossCategory { get; set; }

        [XmlElement("claimantValuation")]
        public decimal claimantValuation { get; set; }

        [XmlElement("whichTariff")]
        public string whichTariff { get; set; }

        [XmlElement("injuryDuration")]
        public string injuryDuration { get; set; }
    }
}
