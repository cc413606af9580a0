/*
 * Holds one claim pack line as settable properties with no logic; the gross, VAT and net amounts
 * are stored separately and nothing here derives one from another.
 */
using System;

namespace SOLMELIN
{
    public class ClaimPackDetail
    {
        #region Properties

        public int ID { get; set; }

        public int ClaimPackID { get; set; }

        public int ClaimType { get; set; }

        public int ClaimSubType { get; set; }

        public string GroundsForDefence { get; set; }

        public string EvidenceFilename { get; set; }

        public string Comments { get; set; }

        public Decimal GrossValue { get; set; }

        public Decimal VATValue { get; set; }

        public Decimal NetValue { get; set; }

        public string LastUpdatedUser { get; set; }

        public DateTime LastUpdatedTime { get; set; }

        public bool Updated { get; set; }

        public bool Deleted { get; set; }

        public DateTime AddedTime { get; set; }

        #endregion Properties

        #region Contructors

        /// <summary>
        /// Leaves every property at its default: zero numbers, null strings, false flags and
        /// DateTime.MinValue times.
        /// </summary>
        public ClaimPackDetail()
        {
        }

        #endregion Constructors
    }
}
