/*
 * Defines a list type and the record it holds. Cases is a List of CaseSearchInfo. CaseSearchInfo
 * carries one case's client name, address, contact, insurer, other-party, branch, status and date
 * details as settable properties. The values are set through a single constructor that takes every
 * property as an argument, and neither type talks to the database itself.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using NorteVo;

namespace SOLMELIN
{
    /// <summary>
    /// Adds nothing to List&lt;CaseSearchInfo&gt;; it only gives the list a named type.
    /// </summary>
    public class Cases : List<CaseSearchInfo>
    {
        public Cases()
        {
        }
    }

    public class CaseSearchInfo
    {
      

        /// <summary>
        /// Copies each of the 34 arguments into the property of the same name, and this. is needed
        /// because the parameter names match the property names. With this many positional
        /// arguments, many of them strings in a row, a swapped argument still compiles, so callers
        /// must follow this order exactly.
        /// </summary>
        public CaseSearchInfo(int ID, string ClientID, string Title, string Forename, string Surname, string HouseID, string Street1, string Street2, string District, string Town, string County,
           string Country, string PostCode, DateTime? Open, string FeeEarnerId, DateTime? Incident, string MiddleName, string EmailAddress, string HomePhone, string Mobile, string WorkPhone,
           string DefandantInsuranceName, string DefandantInsuranceRef, string ClientInsuranceName, string ClientInsuranceRef, string OtherPartyName, string OtherPartyRef, int BranchID,
           string Branch, string UFN, string Status, DateTime? Close, DateTime? ReOpen, bool FixedFeeCase)
        {
            this.ID = ID;
            this.ClientID = ClientID;
            this.Title = Title;
            this.Forename = Forename;
            this.Surname = Surname;
            this.HouseID = HouseID;
            this.Street1 = Street1;
            this.Street2 = Street2;
            this.District = District;
            this.Town = Town;
            this.County = County;
            this.Country = Country;
            this.PostCode = PostCode;
            this.Open = Open;
            this.Status = Status;
            this.FeeEarnerId = FeeEarnerId;
            this.Incident = Incident;
            this.MiddleName = MiddleName;
            this.EmailAddress = EmailAddress;
            this.HomePhone = HomePhone;
            this.Mobile = Mobile;
            this.WorkPhone = WorkPhone;
            this.DefandantInsuranceName = DefandantInsuranceName;
            this.DefandantInsuranceRef = DefandantInsuranceRef;
            this.ClientInsuranceName = ClientInsuranceName;
            this.ClientInsuranceRef = ClientInsuranceRef;
            this.OtherPartyName = OtherPartyName;
            this.OtherPartyRef = OtherPartyRef;
            this.BranchID = BranchID;
            this.Branch = Branch;
            this.UFN = UFN;
            this.Close = Close;
            this.ReOpen = ReOpen;
            this.FixedFeeCase = FixedFeeCase;
        }


        public int ID { get; set; }
        public string ClientID { get; set; }
        public string Title { get; set; }
        public string Forename { get; set; }
        public string Surname { get; set; }
        public string HouseID { get; set; }
        public string Street1 { get; set; }
        public string Street2 { get; set; }
        public string District { get; set; }
        public string Town { get; set; }
        public string County { get; set; }
        public string Country { get; set; }
        public string PostCode { get; set; }
        /// <summary>
        /// Open, Incident, Close and ReOpen are nullable, so a case without one of these dates
        /// holds null rather than DateTime.MinValue.
        /// </summary>
        public DateTime? Open { get; set; }
        public string FeeEarnerId { get; set; }
        public DateTime? Incident { get; set; }
        public string MiddleName { get; set; }
        public string EmailAddress { get; set; }
        public string HomePhone { get; set; }
        public string Mobile { get; set; }
        public string WorkPhone { get; set; }
        public string DefandantInsuranceName { get; set; }
        public string DefandantInsuranceRef { get; set; }
        public string ClientInsuranceName { get; set; }
        public string ClientInsuranceRef { get; set; }
        public string OtherPartyName { get; set; }
        public string OtherPartyRef { get; set; }
        /// <summary>
        /// Unlike the dates, BranchID is not nullable and defaults to 0.
        /// </summary>
        public int BranchID { get; set; }
        public string Branch { get; set; }
        public string UFN { get; set; }
        public string Status { get; set; }
        public DateTime? Close { get; set; }
        public DateTime? ReOpen { get; set; }
        public bool FixedFeeCase { get; set; }

    }
}
