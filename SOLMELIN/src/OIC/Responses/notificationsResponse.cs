// SOLMELIN.OIC.Responses.notificationsResponse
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
    [XmlInclude(typeof(Notification))]
    public class notificationsResponse
    {
        [XmlElement("notifications")]
        public List<Notification> notifications
        {
            get;
            set;
        }
    }
}
