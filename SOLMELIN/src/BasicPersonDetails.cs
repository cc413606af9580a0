/*
 * Holds a person's name, birth details, address and contact numbers, and renders the address part
 * as a multi-line block. AddressBlock follows the same two layouts as the organisation version,
 * choosing by Country and appending each non-empty field with Environment.NewLine. Unlike that
 * version, it labels two phone numbers and the email.
 */
using System;
using System.Data.SqlClient;

namespace SOLMELIN
{
    /// <summary>
    /// A struct, so assignment and passing by value copy every field; changes made to a copy are
    /// not seen by the original. By default strings are null, Gender is '\0', DateofBirth is
    /// DateTime.MinValue and CaseID is zero.
    /// </summary>
    public struct BasicPersonDetails
    {
        public string Entity { get; set; }
        public string ID { get; set; }
        public string Surname { get; set; }
        public string Forename { get; set; }
        public string MiddleName { get; set; }
        public string Title { get; set; }
        public char Gender { get; set; }
        public string Suffix { get; set; }
        public DateTime DateofBirth { get; set; }
        public string HouseID { get; set; }
        public string Street1 { get; set; }
        public string Street2 { get; set; }
        public string District { get; set; }
        public string Town { get; set; }
        public string County { get; set; }
        public string Country { get; set; }
        public string Postcode { get; set; }
        public string HomePhone { get; set; }
        public string WorkPhone { get; set; }
        public string Mobile { get; set; }
        public string EmailAddress { get; set; }
        public string Status { get; set; }
        /// <summary>
        /// Name is stored separately from Forename and Surname; nothing here keeps them in step.
        /// </summary>
        public string Name { get; set; }

        public int CaseID { get; set; }

        /// <summary>
        /// Uses only the address and contact properties; no name field, Mobile or Country appears
        /// in the output.
        /// </summary>
        public string AddressBlock()
        {
            string mReturn = "";
            if (string.IsNullOrEmpty(Country) || Country == "United Kingdom" || Country == "Ireland" || Country == "England" || Country == "Scotland" || Country == "Wales" || Country == "Northern Ireland")
            {

                // A numeric HouseID such as "7" shares a line with Street1, giving "7 Mill Lane";
                // a non-numeric one ends its own line first.
                if (HouseID != "") mReturn = mReturn + HouseID + " ";
                if (!string.IsNullOrEmpty(HouseID) && !int.TryParse(HouseID, out _)) mReturn += Environment.NewLine;
                if (Street1 != "") mReturn = mReturn + Street1 + Environment.NewLine;
                if (Street2 != "") mReturn = mReturn + Street2 + Environment.NewLine;
                if (District != "") mReturn = mReturn + District + Environment.NewLine;
                if (Town != "") mReturn = mReturn + Town + Environment.NewLine;
                if (County != "") mReturn = mReturn + County + Environment.NewLine;
                if (Postcode != "") mReturn = mReturn + Postcode + Environment.NewLine;
                // HomePhone and WorkPhone are printed as "Tel 1:" and "Tel 2:" in that order, then
                // the email with an "Email:" label.
                if (HomePhone != "") mReturn = mReturn + "Tel 1: " + HomePhone + Environment.NewLine;
                if (WorkPhone != "") mReturn = mReturn + "Tel 2: " + WorkPhone + Environment.NewLine;
                if (EmailAddress != "") mReturn = mReturn + "Email: " + EmailAddress + Environment.NewLine;
            }
            else
            {
                // Countries outside the list put the street before the house number and always
                // break after that line. The postcode comes before the town.
                if (Street1 != "") mReturn = mReturn + Street1 + " ";
                if (HouseID != "") mReturn = mReturn + HouseID + " ";
                mReturn += Environment.NewLine;
                if (Street2 != "") mReturn = mReturn + Street2 + Environment.NewLine;
                if (District != "") mReturn = mReturn + District + Environment.NewLine;
                if (Postcode != "") mReturn = mReturn + Postcode + Environment.NewLine;
                if (Town != "") mReturn = mReturn + Town + Environment.NewLine;
                if (County != "") mReturn = mReturn + County + Environment.NewLine;
                if (HomePhone != "") mReturn = mReturn + "Tel 1: " + HomePhone + Environment.NewLine;
                if (WorkPhone != "") mReturn = mReturn + "Tel 2: " + WorkPhone + Environment.NewLine;
                if (EmailAddress != "") mReturn = mReturn + "Email: " + EmailAddress + Environment.NewLine;
            }

            return mReturn;
        }
    }
}
