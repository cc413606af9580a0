/*
 * Carries one offence recorded against a case, with its dates, code, description and plea, as a
 * struct with no behaviour, so each assignment copies all of its values.
 */
namespace SOLMELIN
{
    using System;

    public struct OffenceDetails
    {
        #region Fields
        public int ID { get; set; }
        public int CaseID { get; set; }
        public DateTime OffenceDateStart { get; set; }
        public DateTime OffenceDateEnd { get; set; }
        public int OffenceCodeID { get; set; }
        public int OffenceCode { get; set; }
        public string OffenceDescription { get; set; }
        public string Plea { get; set; }
        public string PleaComments { get; set; }
        public DateTime LastUpdatedTime { get; set; }
        public string LastUpdatedUser { get; set; }
        #endregion Fields
    }
}
