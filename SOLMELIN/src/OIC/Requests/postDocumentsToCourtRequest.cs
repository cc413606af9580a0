using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SOLMELIN.OIC.Requests
{
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable()]
    [DebuggerStepThrough()]
    [XmlInclude(typeof(docID))]
    public class postDocumentsToCourtRequest
    {

        [XmlElement("claimID")]
        public string claimID { get; set; }

        [XmlElement("documentIdList")]
        public List<docID> documentIdList { get; set; }
    }

    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable()]
    [DebuggerStepThrough()]
    public class docID
    {

        [XmlElement("documentId")]
        public string documentId { get; set; }
    }
}
