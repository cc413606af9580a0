// SOLMELIN.OIC.Responses.getAssignmentsResponse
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
    [XmlInclude(typeof(Assignment))]
    public class getAssignmentsResponse
    {
        [XmlElement("dateFrom")]
        public string dateFrom
        {
            get;
            set;
        }

        [XmlElement("assignments")]
        public List<Assignment> assignments
        {
            get;
            set;
        }
    }
}
