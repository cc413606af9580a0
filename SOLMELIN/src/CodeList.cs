/*
 * Holds one entry of a code list. An entry is either a code and description, optionally with a
 * rate, minimum charge and two tags, or a named year with a start and end date. Each constructor
 * fills only the fields for its kind of entry and leaves the rest at their defaults.
 */
using System;

namespace SOLMELIN
{
    public class CodeList
    {
        public string Code { get; set; }
        public string Description { get; set; }
        public string YearName { get; set; } // For year only code lists, billing year
        public DateTime StartDate { get; set; }
        public DateTime EndDate { get; set; }
        public decimal Rate { get; set; } // For Rates Code List ie Charge Rates 
        public decimal MinimumCharge { get; set; }
        public string Tag1 { get; set; }
        public string Tag2 { get; set; }



        /// <summary>
        /// Rate is set to -1 here rather than left at 0, and both dates are set to
        /// DateTime.MinValue.
        /// </summary>
        public CodeList(string pCode, string pDescription)
        {
            Code = pCode;
            Description = pDescription;
            StartDate = DateTime.MinValue;
            EndDate = DateTime.MinValue;
            Rate = -1;
        }

        public CodeList(string pCode, string pDescription, decimal pValue)
        {
            Code = pCode;
            Description = pDescription;
            StartDate = DateTime.MinValue;
            EndDate = DateTime.MinValue;
            Rate = pValue;
        }

        /// <summary>
        /// Year entry: Code and Description stay null and Rate stays 0, unlike the other
        /// constructors.
        /// </summary>
        public CodeList(string pYearName, DateTime pStartDate, DateTime pEndDate)
        {
            YearName = pYearName;
            StartDate = pStartDate;
            EndDate = pEndDate; 
        }

        /// <summary>
        /// Same as the two-argument form, with a rate, minimum charge and two tags added.
        /// </summary>
        public CodeList(string pCode, string pDescription, decimal pRate, decimal pMinimumCharge, string pTag1, string pTag2)
        {
            Code = pCode;
            Description = pDescription;
            Rate = pRate;
            MinimumCharge = pMinimumCharge;
            StartDate = DateTime.MinValue;
            EndDate = DateTime.MinValue;
            Tag1 = pTag1;
            Tag2 = pTag2;
        }

    }
}
