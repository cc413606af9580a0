using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace SOLMELIN.OIC.Responses {
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable()]
    [XmlInclude(typeof(submitClaimResponse.Content1))]
    [XmlInclude(typeof(submitClaimResponse.Content2))]
    [XmlInclude(typeof(submitClaimResponse.errorMessage))]
    [XmlInclude(typeof(submitClaimResponse.validationMessage))]

    public class submitClaimResponse {

        [XmlElement("claimID")]
        public string claimID { get; set; }

        [XmlElement("compensator")]
        public string compensator { get; set; }

        [XmlElement("error")]
        public string error { get; set; }

        [XmlElement("code")]
        public string code { get; set; }

        [XmlElement("description")]
        public string description { get; set; }

        [XmlElement("content")]
        public Content1 content { get; set; }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [XmlInclude(typeof(Content2))]

        public class Content1 {

            [XmlElement("code")]
            public string code { get; set; }

            [XmlElement("description")]
            public string description { get; set; }

            [XmlElement("content")]
            public Content2 content { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [XmlInclude(typeof(errorMessage))]
        [XmlInclude(typeof(validationMessage))]
        public class Content2 {

            [XmlElement("pxObjClass")]
            public string pxObjClass { get; set; }

            [XmlElement("errors")]
            public List<errorMessage> errors { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [XmlInclude(typeof(validationMessage))]

        public class errorMessage {

            [XmlElement("ID")]
            public string ID { get; set; }

            [XmlElement("message")]
            public string message { get; set; }

            [XmlElement("pxObjClass")]
            public string pxObjClass { get; set; }

            [XmlElement("ValidationMessages")]
            public List<validationMessage> ValidationMessages { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        public class validationMessage {

            [XmlElement("Path")]
            public string Path { get; set; }

            [XmlElement("pxObjClass")]
            public string pxObjClass { get; set; }

            [XmlElement("ValidationMessage")]
            public string ValidationMessage { get; set; }
        }
    }
}
