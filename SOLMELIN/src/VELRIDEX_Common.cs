/*
 * Plain data structs that carry report filters, incident details, payment values, wage rates and
 * loss records, with no behaviour of their own. Being value types, each is copied on assignment,
 * so changing a copy leaves the caller's version as it was.
 */
using System;
using System.Data;

namespace SOLMELIN
{
    // Report Parameters
    public struct ReportParameters
    {
        /// <summary>
        /// Fields left unset keep their defaults: null strings, zero IDs and DateTime.MinValue
        /// dates. Callers therefore need to tell an unset filter apart from a real value.
        /// </summary>
        public string UserId;
        public string SupervisorID;                 // Case Supervisor Staff ID
        public int CaseID;
        public string ClientID;
        public string ClientName;
        public string CaseStatus;                   // Case Status Code
        public string CaseStatusLabel;
        public string CaseType;
        public string CaseSubType;
        public string CaseTypeLabel;
        public string CaseSubTypeLabel;
        public DateTime StartDate1;
        public DateTime EndDate1;
        public DateTime StartDate2;
        public DateTime EndDate2;
        public string ReferrerID;
        public string ReferrerName;
        public int BranchID;
        public string BranchName;
        public int NotUpdatedInWeeks;
        public bool GenericFlag1;
        /// <summary>
        /// A DataTable is a reference, so every copy of the struct shares one table, and row
        /// changes show in all copies.
        /// </summary>
        public DataTable AuthorisedCaseList;
        public int TeamID;
        public string TeamName;
    }

    public struct PoliceDetails
    {
        public string WhoCalledPolice;
        public string AttendingOfficerName;
        public string AttendingOfficerNumber;
        public string PoliceRefNo;
        public string PoliceStationID;
    }

    public struct WitnessDetails
    {
        public string ID;
        public string WitnessKnown;
        public string WitnessHowKnown;
    }

    public struct Disbursement
    {
        public string DisbursementID;
        public string DisbursementDetails;
        public decimal AmountClaimed;
        public decimal AmountPaid;
        public string ReasonNotPaid;
        public string Notes;
    }

    /// <summary>
    /// Net, VAT and gross are stored separately; nothing here computes one from the others.
    /// </summary>
    public struct JobPaymentValues
    {
        public decimal ValueNet, ValueVAT, ValueGross;
    }

    public struct DiscountRate
    {
        public string DiscountGroup, Category;
        public decimal DiscountPercentage;
        public string Description;
    }

    public struct MinimumWageRate
    {
        public DateTime EffectiveDate;
        public bool Apprentice;
        public int AgeUpTo;
        public decimal PayRate;
    }

    /// <summary>
    /// GrossValue, the contribution percentage and GrossValueAfterContrib are stored side by side;
    /// nothing here derives the after-contribution value.
    /// </summary>
    public struct LossDetails
    {
        public int ID;
        /// <summary>
        /// Type and EvidenceAvailable are chars, so an unset value is the '\0' character rather
        /// than a blank.
        /// </summary>
        public char Type;
        public int LossType;
        public string EvidenceFilename;
        public decimal GrossValue;
        public decimal PercContribNegDeductions;
        public decimal GrossValueAfterContrib;
        public string Comments;
        public DateTime InterimPaymentRequestDate;
        public string DocumentStatus;
        public bool Agreed;
        public decimal AmountInDispute;
        public decimal PercInterestRate;
        public decimal Interest;
        public decimal VATValue;
        public string Instructions;
        public int LossSubType;
        public bool added;
        public bool updated;
        public bool deleted;

        // Occupation Loss Uplift items:
        public short TariffType;
        public short InjuryDuration;
        public bool ExcepCircUplift;
        public short ExcepCircUpliftPercent;
        public string ExcepCircUpliftReason;

        // Whether loss is ongoing:
        public bool LossOngoing;
        public char EvidenceAvailable;
        public string ECResult;
        public string RMResult;
    }
}
