// SOLMELIN.OIC.Responses.Assignment
using System;
using System.CodeDom.Compiler;
using System.Diagnostics;
using System.Xml.Serialization;

namespace SOLMELIN.OIC.Responses
{
    [XmlInclude(typeof(getAssignmentsResponse))]
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable]
    [DebuggerStepThrough]
    public class Assignment
    {
        [XmlElement("claimID")]
        public string claimID
        {
            get;
            set;
        }

        [XmlElement("parentClaimID")]
        public string parentClaimID
        {
            get;
            set;
        }

        [XmlElement("assignmentID")]
        public string assignmentID
        {
            get;
            set;
        }

        [XmlElement("claimStatus")]
        public string claimStatus
        {
            get;
            set;
        }

        [XmlElement("belongsToIsolatedOffice")]
        public bool belongsToIsolatedOffice
        {
            get;
            set;
        }

        [XmlElement("assignmentType")]
        public string assignmentType
        {
            get;
            set;
        }

        [XmlElement("instructions")]
        public string instructions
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

        [XmlElement("deadlineDateTime")]
        public DateTime deadlineDateTime
        {
            get;
            set;
        }

        [XmlElement("goalDateTime")]
        public DateTime goalDateTime
        {
            get;
            set;
        }
    }
}
