// SOLMELIN.OIC.Responses.messageResponse
using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SOLMELIN.OIC.Responses
{
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable]
    [DebuggerStepThrough]
    [XmlInclude(typeof(messageInfo))]
    public class messageResponse
    {
        [XmlElement("messageInfo")]
        public messageInfo messageInfo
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

        [XmlElement("note")]
        public string note
        {
            get;
            set;
        }
    }
}
