/*
 * Holds an organisation's identity, address and contact fields as plain settable strings, and
 * renders them as a multi-line address block. AddressBlock picks one of two layouts from Country,
 * appends each non-empty field followed by Environment.NewLine, and returns the text. It only
 * reads the properties and changes nothing.
 */
using System;
using System.Data.SqlClient;

namespace SOLMELIN
{
    public class BasicOrgDetails
    {
        public string Entity { get; set; }
        public string ID { get; set; }
        public string Name { get; set; }
        public string HouseID { get; set; }
        public string Street1 { get; set; }
        public string Street2 { get; set; }
        public string District { get; set; }
        public string Town { get; set; }
        public string County { get; set; }
        public string Country { get; set; }
        public string Postcode { get; set; }
        public string Phone { get; set; }
        public string Fax { get; set; }
        public string SubType { get; set; }
        public string AlternativeID { get; set; }
        public string AlternativeID2 { get; set; }
        public string EmailAddress { get; set; }
        public string Status { get; set; }
        public string GroupCode { get; set; }
        public string Group { get; set; }
        public string DXNumber { get; set; }
        public string DXExchange { get; set; }
        public string SecureID { get; set; }
        public string EntityDesc { get; set; }
        public string FeeCategoryCode { get; set; }
        public string FeeCategory { get; set; }

        /// <summary>
        /// Leaves every property null, including Status.
        /// </summary>
        public BasicOrgDetails()
        {

        }

        /// <summary>
        /// Sets only ID and Name and marks Status "Active"; all address and contact fields remain
        /// null.
        /// </summary>
        public BasicOrgDetails(string pID, string pName)
        {
            ID = pID;
            Name = pName;
            Status = "Active";
        }

        /// <summary>
        /// Builds the text by string concatenation and never writes Country itself. The Country
        /// test is exact and case-sensitive, so "UK" or "united kingdom" takes the second layout.
        /// </summary>
        public string AddressBlock()
        {
            string mReturn = "";
            if (string.IsNullOrEmpty(Country) || Country == "United Kingdom"
                || Country == "Ireland" || Country == "England" || Country == "Scotland" || Country == "Wales"
                || Country == "Northern Ireland")
            {
                // The house identifier opens the first line, followed by a space. If it parses as
                // an int, no break follows and the street joins it. HouseID "12", Street1 "High
                // Street", Town "Leeds" and Postcode "LS1 1AA" give "12 High Street", "Leeds" and
                // "LS1 1AA", each ending in a newline. A named house such as "Rose Cottage" gets
                // its own line instead.
                if (HouseID != "") mReturn = mReturn + HouseID + " ";
                if (!string.IsNullOrEmpty(HouseID) && !int.TryParse(HouseID, out _)) mReturn += Environment.NewLine;
                if (Street1 != "") mReturn = mReturn + Street1 + Environment.NewLine;
                if (Street2 != "") mReturn = mReturn + Street2 + Environment.NewLine;
                if (District != "") mReturn = mReturn + District + Environment.NewLine;
                if (Town != "") mReturn = mReturn + Town + Environment.NewLine;
                if (County != "") mReturn = mReturn + County + Environment.NewLine;
                if (Postcode != "") mReturn = mReturn + Postcode + Environment.NewLine;
                // Email is written bare, while phone and fax carry "Tel: " and "Fax: " prefixes.
                if (EmailAddress != "") mReturn = mReturn + EmailAddress + Environment.NewLine;
                if (Phone != "") mReturn = mReturn + "Tel: " + Phone + Environment.NewLine;
                if (Fax != "") mReturn = mReturn + "Fax: " + Fax + Environment.NewLine;
            }
            else
            {
                // Here the street comes before the house number on one line, and a newline is
                // added even when both are empty. The postcode then precedes the town. Street1
                // "Hauptstrasse", HouseID "5", Postcode "10115" and Town "Berlin" give
                // "Hauptstrasse 5 ", "10115" and "Berlin".
                if (Street1 != "") mReturn = mReturn + Street1 + " ";
                if (HouseID != "") mReturn = mReturn + HouseID + " ";
                mReturn += Environment.NewLine;
                if (Street2 != "") mReturn = mReturn + Street2 + Environment.NewLine;
                if (District != "") mReturn = mReturn + District + Environment.NewLine;
                if (Postcode != "") mReturn = mReturn + Postcode + Environment.NewLine;
                if (Town != "") mReturn = mReturn + Town + Environment.NewLine;
                if (County != "") mReturn = mReturn + County + Environment.NewLine;
                if (EmailAddress != "") mReturn = mReturn + EmailAddress + Environment.NewLine;
                if (Phone != "") mReturn = mReturn + "Tel: " + Phone + Environment.NewLine;
                if (Fax != "") mReturn = mReturn + "Fax: " + Fax + Environment.NewLine;
            }

            return mReturn;
        }
    }
}
