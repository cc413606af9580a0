// SOLMELIN.OIC.Responses.Notification
using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SOLMELIN.OIC.Responses
{
    [XmlInclude(typeof(notificationsResponse))]
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable]
    [DebuggerStepThrough]
    public class Notification
    {
        [XmlElement("claimID")]
        public string claimID
        {
            get;
            set;
        }

        [XmlElement("notificationType")]
        public string notificationType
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

        [XmlElement("notificationID")]
        public string notificationID
        {
            get;
            set;
        }
    }
}
