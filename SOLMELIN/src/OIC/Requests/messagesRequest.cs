using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SOLMELIN.OIC.Requests
{
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable()]
    [DebuggerStepThrough()]
    public class messagesRequest
    {

        [XmlElement("claimID")]
        public string claimID { get; set; }

        [XmlElement("category")]
        public string category { get; set; }

        [XmlElement("note")]
        public string note { get; set; }
    }
}
