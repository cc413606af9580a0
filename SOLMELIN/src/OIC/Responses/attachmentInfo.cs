// SOLMELIN.OIC.Responses.attachmentInfo
using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SOLMELIN.OIC.Responses
{
    [XmlInclude(typeof(attachmentsResponse))]
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable]
    [DebuggerStepThrough]
    public class attachmentInfo
    {
        [XmlElement("category")]
        public string category
        {
            get;
            set;
        }

        [XmlElement("createdDateTime")]
        public DateTime createdDateTime
        {
            get;
            set;
        }

        [XmlElement("author")]
        public string author
        {
            get;
            set;
        }

        [XmlElement("id")]
        public string id
        {
            get;
            set;
        }

        [XmlElement("fileName")]
        public string fileName
        {
            get;
            set;
        }

        [XmlElement("fileDescription")]
        public string fileDescription
        {
            get;
            set;
        }
    }
}
