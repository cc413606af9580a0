// SOLMELIN.OIC.Responses.attachmentsResponse
using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SOLMELIN.OIC.Responses
{
    [XmlInclude(typeof(attachmentInfo))]
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable]
    [DebuggerStepThrough]
    public class attachmentsResponse
    {
        [XmlElement("results")]
        public List<attachmentInfo> results
        {
            get;
            set;
        }
    }
}
