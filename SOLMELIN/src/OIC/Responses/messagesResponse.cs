// SOLMELIN.OIC.Responses.messagesResponse
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SOLMELIN.OIC.Responses
{
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable]
    [DebuggerStepThrough]
    [XmlInclude(typeof(messageInfo))]
    public class messagesResponse
    {
        [XmlElement("results")]
        public List<messageInfo> results
        {
            get;
            set;
        }
    }
}
