// SOLMELIN.OIC.Responses.attachmentResponse
using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SOLMELIN.OIC.Responses
{
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable]
    [DebuggerStepThrough]
    [XmlInclude(typeof(attachmentInfo))]
    public class attachmentResponse
    {
        [XmlElement("fileInfo")]
        public attachmentInfo fileInfo
        {
            get;
            set;
        }

        [XmlElement("fileStream")]
        public string fileStream
        {
            get;
            set;
        }

        [XmlElement("createdFileName")]
        public string createdFileName
        {
            get;
            set;
        }
    }
}
