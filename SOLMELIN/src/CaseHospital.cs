/*
 * Holds a case's links to a client, hospital and contact, plus a reference and a day count, as a
 * struct of auto-properties with no behaviour.
 */
using System.Data.SqlClient;
using NorteVo;

namespace SOLMELIN
{
    public struct CaseHospital
    {
        // CaseID
        public int CaseID { get; set; }

        // ClientID
        public string ClientID { get; set; }

        // HospitalID
        public string HospitalID { get; set; }

        // ContactID 
        public string ContactID { get; set; }

        // Ref 
        public string Ref { get; set; }

        // DaysDetained
        public int DaysDetained { get; set; }
    }
}
