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
    public class submitAttachmentRequest
    {

        [XmlElement("claimID")]
        public string claimID { get; set; }

        [XmlElement("documents")]
        public List<Document> documents { get; set; }
    }
}
