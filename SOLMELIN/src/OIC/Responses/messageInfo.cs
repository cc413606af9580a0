// SOLMELIN.OIC.Responses.messageInfo
using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SOLMELIN.OIC.Responses
{
    [XmlInclude(typeof(messagesResponse))]
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable]
    [XmlInclude(typeof(messageResponse))]
    [DebuggerStepThrough]
    public class messageInfo
    {
        [XmlElement("category")]
        public string category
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

        [XmlElement("createdDateTime")]
        public DateTime createdDateTime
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
    }
}
