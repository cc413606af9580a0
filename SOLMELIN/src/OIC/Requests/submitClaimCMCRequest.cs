using SOLMELIN.OIC.Classes;
using System;
using System.Collections.Generic;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SOLMELIN.OIC.Requests
{
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable()]
    [DebuggerStepThrough()]
    [XmlInclude(typeof(PersonalInformation))]
    [XmlInclude(typeof(SignatoryDetails))]
    [XmlInclude(typeof(Classes.Accident))]
    [XmlInclude(typeof(Witness))]
    [XmlInclude(typeof(Defendant))]
    [XmlInclude(typeof(OtherVehicle))]
    [XmlInclude(typeof(MedicalInformation))]
    [XmlInclude(typeof(LossesDetails))]
    public class submitClaimCMCRequest
    {

        [XmlElement("claimID")]
        public string claimID { get; set; }

        [XmlElement("isCaseToBeUpdated")]
        public bool isCaseToBeUpdated { get; set; }

        [XmlElement("signedSCNF")]
        public bool signedSCNF { get; set; }

        [XmlElement("isSignedSCNFAccurate")]
        public bool isSignedSCNFAccurate { get; set; }

        [XmlElement("personalInformation")]
        public PersonalInformation personalInformation { get; set; }

        [XmlElement("signatoryDetails")]
        public SignatoryDetails signatoryDetails { get; set; }

        [XmlElement("accident")]
        public Classes.Accident accident { get; set; }

        [XmlElement("witness")]
        public List<Witness> witness { get; set; }

        [XmlElement("defendant")]
        public Defendant defendant { get; set; }

        [XmlElement("otherVehicles")]
        public List<OtherVehicle> otherVehicles { get; set; }

        [XmlElement("medicalInformation")]
        public MedicalInformation medicalInformation { get; set; }

        [XmlElement("losses")]
        public LossesDetails losses { get; set; }
    }
}
