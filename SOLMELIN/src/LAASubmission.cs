/*
 * Gathers the header of one submission (account, schedule number, submission period and area of
 * law) with a list of outcome rows, each an LAAOutcome.
 */
using System.Data.SqlClient;
using NorteVo;

namespace SOLMELIN
{
    public class LAASubmission
	{
		public LAASubmission()
		{
			
		}

        public string Account { get; set; }

        public string ScheduleNumber { get; set; }

        public string SubmissionPeriod { get; set; }

        public string AreaOfLaw { get; set; }

        /// <summary>
        /// Stays null until a caller assigns a list, since the empty constructor creates none.
        /// </summary>
        public System.Collections.Generic.List<LAAOutcome> LAAOutcomes { get; set; }

        /// <summary>
        /// Every value is a public string field, whether it holds an amount, a count, a date or an
        /// indicator, so nothing here checks or converts them and callers must format each one as
        /// text.
        /// </summary>
        public struct LAAOutcome
        {
            public string MATTER_TYPE;
            public string CLIENT_SURNAME;
            public string CLIENT_FORENAME;
            public string GENDER;
            public string ETHNICITY;
            public string DISABILITY;
            public string UFN;
            public string OUTCOME_CODE;
            public string CRIME_MATTER_TYPE;
            public string PROFIT_COST;
            public string VAT_INDICATOR;
            public string DISBURSEMENTS_AMOUNT;
            public string DISBURSEMENTS_VAT;
            public string TRAVEL_COSTS;
            public string TRAVEL_WAITING_COSTS;
            public string WORK_CONCLUDED_DATE;
            public string NO_OF_SUSPECTS;
            public string NO_OF_POLICE_STATIONS;
            public string POLICE_STATION;
            public string DUTY_SOLICITOR;
            public string YOUTH_COURT;
            public string SCHEME_ID;
            public string DSCC_NUMBER;
            public string MAAT_ID;
            public string PA_NUMBER;
            public string REP_ORDER_DATE;
            public string STANDARD_FEE_CAT;
        }
    }
}
