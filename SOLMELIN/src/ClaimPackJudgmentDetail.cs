/*
 * A plain data holder for one judgment detail line: its outcome and comments, awarded and claimed
 * gross, VAT and net amounts, claim type codes, audit times and users, plus Updated and Deleted
 * flags. It has no behaviour or database access.
 */
using System;
using System.Data.SqlClient;

namespace SOLMELIN
{
	public class ClaimPackJudgmentDetail
	{
        public int ID { get; set; }
        public int ClaimPackJudgmentID { get; set; }
        public int ClaimPackDetailsID { get; set; }
        public string Outcome { get; set; }
        public string Comments { get; set; }
        /// <summary>
        /// Awarded and claimed gross, VAT and net values are independent properties; nothing here
        /// keeps them consistent with each other.
        /// </summary>
        public decimal GrossValue { get; set; }
        public decimal VATValue { get; set; }
        public decimal NetValue { get; set; }
        public string ECResult { get; set; }
        public string RMResult { get; set; }
        public int ClaimType { get; set; }
        public int ClaimSubType { get; set; }
        public decimal ClaimedGrossValue { get; set; }
        public decimal ClaimedVATValue { get; set; }
        public decimal ClaimedNetValue { get; set; }
        public string LastUpdatedUser { get; set; }
        public DateTime LastUpdatedTime { get; set; }
        public DateTime AddedTime { get; set; }
        public string Source { get; set; }
        public bool Updated { get; set; }
        public bool Deleted { get; set; }
    }
}
