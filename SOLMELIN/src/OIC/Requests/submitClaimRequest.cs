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
    [XmlInclude(typeof(Witness))]
    [XmlInclude(typeof(OtherVehicle))]
    [XmlInclude(typeof(MedicalInformation))]
    [XmlInclude(typeof(LossesDetails))]
    public class submitClaimRequest
    {

        [XmlElement("personalInformation", IsNullable = true)]
        public PersonalInformation personalInformation { get; set; }

        [XmlElement("signatoryDetails", IsNullable = true)]
        public SignatoryDetails signatoryDetails { get; set; }

        [XmlElement("accident", IsNullable = true)]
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
