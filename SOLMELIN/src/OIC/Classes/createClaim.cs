/*
 * Defines the Json.NET data shapes for an OIC claim: accident, personal details, defendant,
 * witnesses, injuries and medical evidence, liability, losses and offers, fees and documents. Each
 * class is a plain property bag, and every property has a JsonProperty attribute naming its JSON
 * key, so the key stays fixed if the C# property is renamed. Larger objects are built by nesting.
 * Accident holds addresses, police and bus details; PersonalInformation holds address, Nino,
 * identity check and vehicle; MedicalInformation holds injury, examination and provider; the loss
 * and liability classes hold lists of items and history entries. Nothing here validates or
 * computes, so dates, times, amounts and percentages typed as string pass through as the text
 * given.
 */
using Newtonsoft.Json;
using System;
using System.Security.Cryptography;


namespace SOLMELIN.OIC.Classes
{
    /// <summary>
    /// The top-level account of the accident. Yes/no answers are non-nullable bools, so a key
    /// missing from incoming JSON reads as false rather than unanswered, and serializing always
    /// writes true or false. Detail objects such as policeDetails, ifPassenger, ifNotOwner and
    /// busDetails stay null until set. Nothing here ties them to their flags, for example
    /// hasPoliceAttended to policeDetails.
    /// </summary>
    public class Accident
    {  
        /// <summary>
        /// Date and time arrive as two separate strings; this class neither parses them nor
        /// combines them into a DateTime.
        /// </summary>
        [JsonProperty("accidentDate")]
        public string accidentDate { get; set; } 

        [JsonProperty("accidentTime")]
        public string accidentTime { get; set; }

        [JsonProperty("accidentDescription")]
        public string accidentDescription { get; set; }

        [JsonProperty("accidentType")]
        public string accidentType { get; set; }

        [JsonProperty("hasPoliceAttended")]
        public bool hasPoliceAttended { get; set; }

        [JsonProperty("isDashcamEvidence")]
        public bool isDashcamEvidence { get; set; }

        [JsonProperty("otherVehiclesInvolved")]
        public bool otherVehiclesInvolved { get; set; }

        /// <summary>
        /// Latitude and longitude share one string, which is neither split nor checked here.
        /// </summary>
        [JsonProperty("latitudeLongitude")]
        public string latitudeLongitude { get; set; }

       /// <summary>
       /// Held as text rather than an int, so any numeric check is left to the code that reads it.
       /// </summary>
       [JsonProperty("numberOfPassengers")]
       public string numberOfPassengers { get; set; }

        [JsonProperty("wasReported")]
        public bool wasReported { get; set; }

        [JsonProperty("isOwnerOfVehicle")]
        public bool isOwnerOfVehicle { get; set; }

        /// <summary>
        /// A string, not a bool, so it can carry more than yes or no. LiabilityDetails has a
        /// separate key, wearingSeatBelt, spelled with a capital B.
        /// </summary>
        [JsonProperty("wasWearingSeatbelt")]
        public string wasWearingSeatbelt { get; set; }

        [JsonProperty("wereWitnesses")]
        public bool wereWitnesses { get; set; }

        /// <summary>
        /// Uses the homePostcode variant of the address.
        /// </summary>
        [JsonProperty("locationAddress")]
        public AddressHomePostCode locationAddress { get; set; }

        [JsonProperty("policeDetails")]
        public PoliceDetails policeDetails { get; set; }

        [JsonProperty("ifPassenger")]
        public IfPassenger ifPassenger { get; set; }

        [JsonProperty("ifNotOwner")]
        public IfNotOwner ifNotOwner { get; set; }

        [JsonProperty("travelEvidenceAvailable")]
        public bool travelEvidenceAvailable { get; set; }

        [JsonProperty("locationDescription")]
        public string locationDescription { get; set; }

        [JsonProperty("isPassengerResponsibleForAccident")]
        public bool isPassengerResponsibleForAccident { get; set; }

        /// <summary>
        /// Filled in independently of accidentType; no rule here requires or clears it.
        /// </summary>
        [JsonProperty("busDetails")]
        public BusDetails busDetails { get; set; }
    }

    /// <summary>
    /// Declares no members. With Json.NET's default settings it serializes as an empty object, and
    /// any keys inside an incoming ifPassenger object are dropped on read.
    /// </summary>
    public class IfPassenger
    {
    }

    /// <summary>
    /// The same empty shape as IfPassenger, under the ifNotOwner key.
    /// </summary>
    public class IfNotOwner
    {
    }

    /// <summary>
    /// Driver, company, driver ID and route, all free text, reached through Accident.busDetails.
    /// </summary>
    public class BusDetails
    {
        [JsonProperty("busDriverName")]
        public string busDriverName { get; set; }

        [JsonProperty("busCompanyName")]
        public string busCompanyName { get; set; }

        [JsonProperty("busDriverID")]
        public string busDriverID { get; set; }

        [JsonProperty("route")]
        public string route { get; set; }
    }

    /// <summary>
    /// An address whose postcode travels under the key homePostcode. Accident, Defendant,
    /// PersonalInformation and PoliceDetails use this variant.
    /// </summary>
    public class AddressHomePostCode : BaseAddress
    {
        [JsonProperty("homePostcode")]
        public string homePostcode { get; set; }
    }

    /// <summary>
    /// The same address lines, but the postcode key is postcode. MedicalProvider and Witness use
    /// this variant, so swapping the two changes the JSON key that carries the postcode.
    /// </summary>
    public class AddressPostCode : BaseAddress
    {
        [JsonProperty("postcode")]
        public string postcode { get; set; }
    }

    /// <summary>
    /// The address lines shared by both postcode variants. Because it is abstract, every address
    /// property in this file is typed as a concrete subclass, which lets Json.NET create it when
    /// reading.
    /// </summary>
    public abstract class BaseAddress
    {
        [JsonProperty("addressLine1")]
        public string addressLine1 { get; set; }

        [JsonProperty("addressLine2")]
        public string addressLine2 { get; set; }

        [JsonProperty("addressLine3")]
        public string addressLine3 { get; set; }

        [JsonProperty("city")]
        public string city { get; set; }

        [JsonProperty("county")]
        public string county { get; set; }

        [JsonProperty("country")]
        public string country { get; set; }
    }

    /// <summary>
    /// The other party's details. haveDefendantAddress and isVehicleInsuranceDetailsKnown sit
    /// beside the address and the insurer and policy fields. The class neither clears nor checks
    /// those fields when a flag is false, so both can be sent together.
    /// </summary>
    public class Defendant
    {
        [JsonProperty("firstName")]
        public string firstName { get; set; }

        [JsonProperty("lastName")]
        public string lastName { get; set; }

        [JsonProperty("emailAddress")]
        public string emailAddress { get; set; }

        [JsonProperty("phoneNumber")]
        public string phoneNumber {get;set;}

        [JsonProperty("gender")]
        public string gender { get; set; }

        [JsonProperty("involvementDetail")]
        public string involvementDetail { get; set; }

        [JsonProperty("detailsObtainedFrom")]
        public string detailsObtainedFrom { get; set; }

        /// <summary>
        /// Shares the VehicleInformation type with PersonalInformation.vehicleInformation.
        /// </summary>
        [JsonProperty("vehicle")]
        public VehicleInformation vehicle { get; set; }

        [JsonProperty("address")]
        public AddressHomePostCode address { get; set; }

        [JsonProperty("defendantDescription")]
        public string defendantDescription { get; set; }

        /// <summary>
        /// Held as text, not a number.
        /// </summary>
        [JsonProperty("age")]
        public string age { get; set; }

        [JsonProperty("haveDefendantAddress")]
        public bool haveDefendantAddress { get; set; }
        [JsonProperty("isVehicleInsuranceDetailsKnown")]
        public bool isVehicleInsuranceDetailsKnown { get; set; }

        [JsonProperty("insurerName")]
        public string insurerName { get; set; }

        [JsonProperty("policyNumber")]
        public string policyNumber { get; set; }
    }

    /// <summary>
    /// A file to send or receive: its name, its category and its content in fileStream as a single
    /// string. No encoding or decoding of that content happens here.
    /// </summary>
    public class Document
    {
        [JsonProperty("fileName")]
        public string fileName { get; set; }

        [JsonProperty("fileCategory")]
        public string fileCategory { get; set; }

        [JsonProperty("fileStream")]
        public string fileStream { get; set; }
    }

    /// <summary>
    /// The first four keys repeat those on InjuryDetails under the same names. The uplift fields
    /// add a percentage held as text plus a separate compUpliftPercentage, and the class keeps the
    /// two independent.
    /// </summary>
    public class ExceptionalCircumstances
    {
        [JsonProperty("exceptionallySevere")]
        public bool exceptionallySevere { get; set; }

        [JsonProperty("whyExceptionallySevere")]
        public string whyExceptionallySevere { get; set; }

        [JsonProperty("circumstancesExceptional")]
        public bool circumstancesExceptional { get; set; }

        [JsonProperty("explainCircumstancesExceptional")]
        public string explainCircumstancesExceptional { get; set; }

        [JsonProperty("upliftJustified")]
        public bool upliftJustified { get; set; }

        [JsonProperty("medicalReport")]
        public bool medicalReport { get; set; }

        [JsonProperty("upliftPercentage")]
        public string upliftPercentage { get; set; }

        [JsonProperty("upliftOffer")]
        public bool upliftOffer { get; set; }

        [JsonProperty("upliftReason")]
        public string upliftReason { get; set; }

        [JsonProperty("compUpliftPercentage")]
        public string compUpliftPercentage { get; set; }
    }

    /// <summary>
    /// The injury list plus answers on treatment and time off. injury is null until set, and with
    /// default settings a null list serializes as null, not as an empty array.
    /// </summary>
    public class InjuryDetails
    {
        [JsonProperty("injury")]
        public System.Collections.Generic.List<Injury> injury { get; set; }

        [JsonProperty("exceptionallySevere")]
        public bool exceptionallySevere { get; set; }

        [JsonProperty("whyExceptionallySevere")]
        public string whyExceptionallySevere { get; set; }

        [JsonProperty("circumstancesExceptional")]
        public bool circumstancesExceptional { get; set; }

        [JsonProperty("explainCircumstancesExceptional")]
        public string explainCircumstancesExceptional { get; set; }

        [JsonProperty("medicalAttentionSought")]
        public bool medicalAttentionSought { get; set; }

        [JsonProperty("wasHospitalAttended")]
        public bool wasHospitalAttended { get; set; }

        [JsonProperty("stillOffWork")]
        public bool stillOffWork { get; set; }

        [JsonProperty("timeOffTaken")]
        public bool timeOffTaken { get; set; }

        /// <summary>
        /// Held as text while timeOffTaken is a bool; nothing here keeps the two consistent.
        /// </summary>
        [JsonProperty("timeOffDaysTotal")]
        public string timeOffDaysTotal { get; set; }

        [JsonProperty("hadOtherClinicalAttendance")]
        public bool hadOtherClinicalAttendance { get; set; }

        [JsonProperty("furtherTreatmentRecommended")]
        public bool furtherTreatmentRecommended { get; set; }

        [JsonProperty("isGpAttended")]
        public bool isGpAttended { get; set; }

        [JsonProperty("hospitalName")]
        public string hospitalName { get; set; }

        /// <summary>
        /// A range held as text, so its format is whatever the sender used.
        /// </summary>
        [JsonProperty("hospitalStayNightRange")]
        public string hospitalStayNightRange { get; set; }

        [JsonProperty("seenByOther")]
        public string seenByOther { get; set; }
    }

    /// <summary>
    /// One injury entry with its type, description and two bool markers. isWhiplash and isFracture
    /// are independent, so both may be true.
    /// </summary>
    public class Injury
    {
        [JsonProperty("injuryType")]
        public string injuryType { get; set; }

        [JsonProperty("injurySustained")]
        public string injurySustained { get; set; }

        [JsonProperty("isWhiplash")]
        public bool isWhiplash { get; set; }

        [JsonProperty("isFracture")]
        public bool isFracture { get; set; }
    }

    /// <summary>
    /// The liability position and its history. Decisions and percentages are strings, including
    /// liabilityPercentage and causationFaultPercentage, so nothing here checks a 0 to 100 range.
    /// Court flags and courtClaimNumber sit beside the decision fields.
    /// </summary>
    public class LiabilityDetails
    {
        [JsonProperty("liabilityDecision")]
        public string liabilityDecision { get; set; }

        [JsonProperty("admittingFault")]
        public string admittingFault { get; set; }

        [JsonProperty("capacity")]
        public string capacity { get; set; }

        [JsonProperty("liabilityPercentage")]
        public string liabilityPercentage {get;set;}

        [JsonProperty("causationFaultPercentage")]
        public string causationFaultPercentage { get; set; }

        [JsonProperty("liabilityJustification")]
        public string liabilityJustification { get; set; }

        [JsonProperty("comments")]
        public string comments { get; set; }

        [JsonProperty("claimantDecisionOnLiability")]
        public string claimantDecisionOnLiability { get; set; }

        [JsonProperty("claimantCommentOnLiabilityDecision")]
        public string claimantCommentOnLiabilityDecision { get; set; }

        [JsonProperty("partLiabilityDecision")]
        public string partLiabilityDecision { get; set; }

        [JsonProperty("isCheckLiabilityRequired")]
        public bool isCheckLiabilityRequired { get; set; }

        [JsonProperty("wearingSeatBelt")]
        public string wearingSeatBelt { get; set; }

        [JsonProperty("wantToArgue")]
        public bool wantToArgue { get; set; }

        [JsonProperty("defendantVersionOfEvents")]
        public bool defendantVersionOfEvents { get; set; }

        [JsonProperty("defendantVersionOfEventsProvidedToMedicalExpert")]
        public bool defendantVersionOfEventsProvidedToMedicalExpert { get; set; }

        [JsonProperty("uploadedDefendantVersionOfEvents")]
        public bool uploadedDefendantVersionOfEvents { get; set; }

        [JsonProperty("courtMadeLiabilityDecision")]
        public bool courtMadeLiabilityDecision { get; set; }

        [JsonProperty("agreementOnLiabilityInWriting")]
        public bool agreementOnLiabilityInWriting { get; set; }

        [JsonProperty("changeLiabilityResponse")]
        public bool changeLiabilityResponse { get; set; }

        [JsonProperty("courtDecisionOnLiability")]
        public string courtDecisionOnLiability { get; set; }

        [JsonProperty("officialCourtOrder")]
        public bool officialCourtOrder { get; set; }

        [JsonProperty("courtClaimNumber")]
        public string courtClaimNumber { get; set; }

        /// <summary>
        /// Uses LiabilitySignatoryDetails, which has the same keys as SignatoryDetails but is a
        /// separate type, so changing one leaves the other's JSON shape untouched.
        /// </summary>
        [JsonProperty("liabilitySignatoryDetails")]
        public LiabilitySignatoryDetails liabilitySignatoryDetails { get; set; }

        /// <summary>
        /// Entries keep their order from the JSON array; the class neither sorts them by actionedOn
        /// nor limits how many there are.
        /// </summary>
        [JsonProperty("liabilityHistory")]
        public System.Collections.Generic.List<LiabilityHistoryDetails> liabilityHistory { get; set; }
    }

    /// <summary>
    /// actionedOn is a DateTime, unlike the string dates elsewhere. Json.NET therefore parses it on
    /// read and fails the read when the text is not a date it accepts; a missing key leaves
    /// DateTime.MinValue.
    /// </summary>
    public class LiabilityHistoryDetails
    {
        [JsonProperty("claimantComment")]
        public string claimantComment { get; set; }

        [JsonProperty("compensatorComment")]
        public string compensatorComment { get; set; }

        [JsonProperty("liabilityDecision")]
        public string liabilityDecision { get; set; }

        [JsonProperty("liabilityPercentage")]
        public string liabilityPercentage { get; set; }

        [JsonProperty("actionedBy")]
        public string actionedBy { get; set; }

        [JsonProperty("actionedOn")]
        public System.DateTime actionedOn { get; set; }
    }

    /// <summary>
    /// dateOfSignature is text and is not parsed as a date.
    /// </summary>
    public class LiabilitySignatoryDetails
    {
        [JsonProperty("firstName")]
        public string firstName { get; set; }

        [JsonProperty("middleName")]
        public string middleName { get; set; }

        [JsonProperty("lastName")]
        public string lastName { get; set; }

        [JsonProperty("jobTitle")]
        public string jobTitle { get; set; }

        [JsonProperty("dateOfSignature")]
        public string dateOfSignature { get; set; }
    }

    /// <summary>
    /// Its single key is addressLineOne, not the addressLine1 used by BaseAddress, so the two
    /// shapes are not interchangeable.
    /// </summary>
    public class LocationAddress
    {
        [JsonProperty("addressLineOne")]
        public string addressLineOne { get; set; }
    }

    /// <summary>
    /// A fee proposal and the response to it. Every answer is a string except counterProposal, a
    /// decimal that reads as 0 when the key is absent, so a missing counter proposal and a zero one
    /// look the same.
    /// </summary>
    public class Fees
    {
        [JsonProperty("feeProposalAmount")]
        public string feeProposalAmount { get; set; }

        [JsonProperty("proposalAccepted")]
        public string proposalAccepted { get; set; }
              
        [JsonProperty("proceedDecision")]
        public string proceedDecision { get; set; }

        [JsonProperty("disputeFeeProposal")]
        public string disputeFeeProposal { get; set; }

        [JsonProperty("counterFeesAccepted")]
        public string counterFeesAccepted { get; set; }

        [JsonProperty("counterProposal")]
        public decimal counterProposal { get; set; }

    }

    /// <summary>
    /// A disputed item carrying a lossId under the same key ClaimItem uses. lossRemoved is a plain
    /// bool and is false when absent.
    /// </summary>
    public class DisputedFee
    {

        [JsonProperty("category")]
        public string category { get; set; }

        [JsonProperty("lossId")]
        public string lossId { get; set; }

        [JsonProperty("invoiceProvider")]
        public string invoiceProvider { get; set; }

        [JsonProperty("paidOn")]
        public string paidOn { get; set; }

        [JsonProperty("lossRemoved")]
        public bool lossRemoved { get; set; }
    }

    /// <summary>
    /// Losses and the offer breakdown. The breakdown amounts (before liability deduction, liability
    /// deductions, net of liability, other deductions, net offer, roundup amount) are independent
    /// strings; none is computed from another here, so nothing keeps them consistent with each
    /// other. roundupOffer and concludeWhiplashInjury are bool?, so null, meaning not answered,
    /// stays distinct from false.
    /// </summary>
    public class LossesDetails
    {
        [JsonProperty("vehicleRepairWanted")]
        public bool vehicleRepairWanted { get; set; }
        [JsonProperty("noRepairReason")]
        public string noRepairReason { get; set; }
        [JsonProperty("hireCarNeeded")]
        public bool hireCarNeeded { get; set; }
        [JsonProperty("noHireCarReason")]
        public string noHireCarReason { get; set; }
        [JsonProperty("noHireCarOtherComments")]
        public string noHireCarOtherComments { get; set; }
        [JsonProperty("hireCompanyName")]
        public string hireCompanyName { get; set; }
        [JsonProperty("claimOtherLosses")]
        public bool claimOtherLosses { get; set; }
        [JsonProperty("totalLossAmount")]
        public string totalLossAmount {get;set;}
        /// <summary>
        /// This key appears here but not on LossesDetails_Get.
        /// </summary>
        [JsonProperty("claimantLosses")]
        public string claimantLosses { get; set; }
        [JsonProperty("otherLosses")]
        public System.Collections.Generic.List<OtherLoss> otherLosses { get; set; }
        /// <summary>
        /// An int that reads as 0 when absent, while its explanation is free text.
        /// </summary>
        [JsonProperty("seatbeltPercentage")]
        public int seatbeltPercentage {get;set;}
        [JsonProperty("seatbeltExplanation")]
        public string seatbeltExplanation { get; set; }
        [JsonProperty("offerAccepted")]
        public string offerAccepted { get; set; }
        [JsonProperty("acceptCounterOffer")]
        public string acceptCounterOffer { get; set; }
        [JsonProperty("totalOfferAmount")]
        public string totalOfferAmount { get; set; }
        [JsonProperty("offerCount")]
        public string offerCount { get; set; }
        [JsonProperty("lossesBeforeLiabilityDeduction")]
        public string lossesBeforeLiabilityDeduction { get; set; }
        [JsonProperty("liabilityDeductions")]
        public string liabilityDeductions { get; set; }
        [JsonProperty("offerNetOfLiabilityBeforeOtherDeductions")]
        public string offerNetOfLiabilityBeforeOtherDeductions { get; set; }
        [JsonProperty("otherDeductions")]
        public string otherDeductions { get; set; }
        [JsonProperty("netOffer")]
        public string netOffer { get; set; }
        /// <summary>
        /// Nullable, unlike the plain bool under the same key on LossesDetails_Get, which reads a
        /// missing value as false.
        /// </summary>
        [JsonProperty("roundupOffer")]
        public bool? roundupOffer { get; set; }
        [JsonProperty("roundupAmount")]
        public string roundupAmount { get; set; }
        [JsonProperty("concludeWhiplashInjury")]
        public bool? concludeWhiplashInjury { get; set; }
    }

    /// <summary>
    /// Shares most keys with LossesDetails and adds dispute, counter-offer, settlement-creator and
    /// whiplash fields. Copying values between the two types needs care: roundupOffer is
    /// non-nullable here, so a null on LossesDetails has no direct counterpart.
    /// </summary>
    public class LossesDetails_Get
    {
        [JsonProperty("vehicleRepairWanted")]
        public bool vehicleRepairWanted { get; set; }
        [JsonProperty("noRepairReason")]
        public string noRepairReason { get; set; }
        [JsonProperty("hireCarNeeded")]
        public bool hireCarNeeded { get; set; }
        [JsonProperty("noHireCarReason")]
        public string noHireCarReason { get; set; }
        [JsonProperty("noHireCarOtherComments")]
        public string noHireCarOtherComments { get; set; }
        [JsonProperty("hireCompanyName")]
        public string hireCompanyName { get; set; }
        [JsonProperty("seatbeltPercentage")]
        public int seatbeltPercentage { get; set; }
        [JsonProperty("seatbeltExplanation")]
        public string seatbeltExplanation { get; set; }
        [JsonProperty("offerAccepted")]
        public string offerAccepted { get; set; }
        [JsonProperty("claimOtherLosses")]
        public bool claimOtherLosses { get; set; }
        [JsonProperty("acceptCounterOffer")]
        public string acceptCounterOffer { get; set; }
        [JsonProperty("totalLossAmount")]
        public string totalLossAmount { get; set; }
        [JsonProperty("totalOfferAmount")]
        public string totalOfferAmount { get; set; }
        [JsonProperty("offerCount")]
        public string offerCount { get; set; }
        [JsonProperty("offerBasedOnMedical")]
        public bool offerBasedOnMedical { get; set; }
        [JsonProperty("concludeWhiplashInjury")]
        public bool? concludeWhiplashInjury { get; set; }
        [JsonProperty("reasonForDispute")]
        public string reasonForDispute { get; set; }
        [JsonProperty("confirmDispute")]
        public bool confirmDispute { get; set; }
        [JsonProperty("disputeCausationAction")]
        public string disputeCausationAction { get; set; }
        [JsonProperty("lossesBeforeLiabilityDeduction")]
        public string lossesBeforeLiabilityDeduction { get; set; }
        [JsonProperty("liabilityDeductions")]
        public string liabilityDeductions { get; set; }
        [JsonProperty("offerNetOfLiabilityBeforeOtherDeductions")]
        public string offerNetOfLiabilityBeforeOtherDeductions { get; set; }
        [JsonProperty("otherDeductions")]
        public string otherDeductions { get; set; }
        [JsonProperty("netOffer")]
        public string netOffer { get; set; }
        [JsonProperty("totalCounterOffer")]
        public string totalCounterOffer { get; set; }
        [JsonProperty("roundupOffer")]
        public bool roundupOffer { get; set; }
        [JsonProperty("roundupAmount")]
        public string roundupAmount { get; set; }
        [JsonProperty("settlementOfferCreatedBy")]
        public string settlementOfferCreatedBy { get; set; }
        [JsonProperty("otherLosses")]
        public System.Collections.Generic.List<OtherLoss> otherLosses { get; set; }
        [JsonProperty("reason")]
        public string reason { get; set; }
        /// <summary>
        /// Sits beside concludeWhiplashInjury; both are bool? and are set independently.
        /// </summary>
        [JsonProperty("isWhiplashInjury")]
        public bool? isWhiplashInjury { get; set; }
    }


    /// <summary>
    /// One category of loss, with the claim, offer and counter-offer on it. Amounts are strings
    /// except claimantValuation, a decimal that reads as 0 when absent. The two withdraw flags are
    /// separate bools, so each side's withdrawal is recorded on its own. The tariff fields likewise
    /// hold one choice per side.
    /// </summary>
    public  class OtherLoss
    {
        [JsonProperty("category")]
        public string category { get; set; }
        [JsonProperty("claimAmount")]
        public string claimAmount { get; set; }
        /// <summary>
        /// The item list for the category. claimAmount is a separate string and is not summed from
        /// claimItems here.
        /// </summary>
        [JsonProperty("claimItems")]
        public System.Collections.Generic.List<ClaimItem> claimItems { get; set; }
        [JsonProperty("counterOffer")]
        public string counterOffer { get; set; }
        [JsonProperty("counterOfferComment")]
        public string counterOfferComment { get; set; }
        [JsonProperty("claimantValuation")]
        public decimal claimantValuation { get; set; }
        [JsonProperty("offerAmount")]
        public string offerAmount { get; set; }
        [JsonProperty("previousOffer")]
        public string previousOffer { get; set; }
        [JsonProperty("injuryDuration")]
        public string injuryDuration { get; set; }
        [JsonProperty("counterInjuryDuration")]
        public string counterInjuryDuration { get; set; }
        [JsonProperty("compensatorComments")]
        public string compensatorComments { get; set; }
        [JsonProperty("withdrawOfferByProuser")]
        public bool withdrawOfferByProuser { get; set; }
        [JsonProperty("withdrawOfferByCompensator")]
        public bool withdrawOfferByCompensator { get; set; }
        [JsonProperty("claimantComments")]
        public string claimantComments { get; set; }
        [JsonProperty("whichTariffComp")]
        public string whichTariffComp { get; set; }
        [JsonProperty("whichTariffClaimant")]
        public string whichTariffClaimant { get; set; }
    }

    /// <summary>
    /// One itemised loss. claimItemValue is text, and isOngoingLoss is a plain bool that reads as
    /// false when absent.
    /// </summary>
    public class ClaimItem
    {
        [JsonProperty("claimItemValue")]
        public string claimItemValue { get; set; }

        [JsonProperty("description")]
        public string description { get; set; }

        [JsonProperty("evidenceToUpload")]
        public string evidenceToUpload { get; set; }

        [JsonProperty("lossId")]
        public string lossId { get; set; }

        [JsonProperty("isOngoingLoss")]
        public bool isOngoingLoss { get; set; }
    }

    /// <summary>
    /// Wraps one medical identifier, held as text.
    /// </summary>
    public class Medical
    {
        [JsonProperty("medicalID")]
        public string medicalID { get; set; }

    }

    /// <summary>
    /// Groups the three medical parts; each one is null until set.
    /// </summary>
    public class MedicalInformation
    {
        [JsonProperty("injury")]
        public InjuryDetails injury { get; set; }

        [JsonProperty("medicalExamination")]
        public MedicalExamination medicalExamination { get; set; }

        [JsonProperty("medicalProvider")]
        public MedicalProvider medicalProvider { get; set; }
    }

    /// <summary>
    /// The examination outcome and follow-up answers. Dates such as medicalExamDate,
    /// dateOfMedicalExamReportUpload and prognosisDateFrom are strings in whatever format the
    /// sender used. The prognosis period, range and justifications are free text too. Yes/no
    /// answers are plain bools and read as false when absent.
    /// </summary>
    public class MedicalExamination
    {
        [JsonProperty("doesConcludeWhiplash")]
        public bool doesConcludeWhiplash { get; set; }

        [JsonProperty("dateOfMedicalExamReportUpload")]
        public string dateOfMedicalExamReportUpload { get; set; }

        [JsonProperty("prognosisDateFrom")]
        public string prognosisDateFrom { get; set; }

        [JsonProperty("isAdditionalReportRequired")]
        public bool isAdditionalReportRequired { get; set; }

        [JsonProperty("medCoSearchReference")]
        public string medCoSearchReference { get; set; }

        [JsonProperty("releaseMedicalReport")]
        public bool releaseMedicalReport { get; set; }

        [JsonProperty("additionalExamination")]
        public bool additionalExamination { get; set; }

        [JsonProperty("isSuffering")]
        public bool isSuffering { get; set; }

        [JsonProperty("additionalMedicalReport")]
        public bool additionalMedicalReport { get; set; }

        [JsonProperty("proceedToOffer")]
        public bool proceedToOffer { get; set; }

        [JsonProperty("releaseMedicalReportComment")]
        public bool releaseMedicalReportComment { get; set; }

        [JsonProperty("nextAction")]
        public string nextAction { get; set; }

        [JsonProperty("objectFurtherMedicalReportRequest")]
        public bool objectFurtherMedicalReportRequest { get; set; }

        [JsonProperty("reasonForRejectingReport")]
        public string reasonForRejectingReport { get; set; }

        [JsonProperty("injuryDescAndMedExpertType")]
        public string injuryDescAndMedExpertType { get; set; }

        [JsonProperty("additionalReportReason")]
        public string additionalReportReason { get; set; }


        [JsonProperty("medicalExamDate")]
        public string medicalExamDate { get; set; }
        [JsonProperty("prognosisPeriod")]
        public string prognosisPeriod { get; set; }
        [JsonProperty("prognosisRangeFrom")]
        public string prognosisRangeFrom { get; set; }
        [JsonProperty("prognosisRecoveredJustification")]
        public string prognosisRecoveredJustification { get; set; }
        [JsonProperty("justification")]
        public string justification { get; set; }
        [JsonProperty("noPrognosisJustification")]
        public string noPrognosisJustification { get; set; }
    }

    /// <summary>
    /// Provider contact and search details. medCoSearchDate and travelDistance are text, and
    /// addressDetails uses the postcode variant of the address.
    /// </summary>
    public class MedicalProvider
    {
        [JsonProperty("name")]
        public string name { get; set; }

        [JsonProperty("medicalReportProvider")]
        public string medicalReportProvider { get; set; }

        [JsonProperty("countryOfMedicalExamination")]
        public string countryOfMedicalExamination { get; set; }

        [JsonProperty("email")]
        public string email { get; set; }

        [JsonProperty("phoneNumber")]
        public string phoneNumber {get;set;}

        [JsonProperty("addressPreference")]
        public string addressPreference {get;set;}

        [JsonProperty("gender")]
        public string gender {get;set;}

        [JsonProperty("medCoSearchDate")]
        public string medCoSearchDate {get;set;}

        [JsonProperty("travelDistance")]
        public string travelDistance { get; set; }

        [JsonProperty("addressDetails")]
        public AddressPostCode addressDetails { get; set; }
    }

    /// <summary>
    /// hasNInumber sits beside both nationalInsuranceNumber and reasonWhyNoNINumber, and nothing
    /// here clears either one based on the flag. Employment status and description travel in the
    /// same object.
    /// </summary>
    public class Nino
    {
        [JsonProperty("hasNInumber")]
        public bool hasNInumber { get; set; }

        [JsonProperty("nationalInsuranceNumber")]
        public string nationalInsuranceNumber { get; set; }

        [JsonProperty("reasonWhyNoNINumber")]
        public string reasonWhyNoNINumber { get; set; }

        [JsonProperty("employmentStatus")]
        public string employmentStatus { get; set; }

        [JsonProperty("employmentDescription")]
        public string employmentDescription { get; set; }
    }

    /// <summary>
    /// Personal details plus a nested address, Nino, identity check and vehicle. Free-text pairs
    /// (title with titleOther, referredSource with otherSource) are stored side by side with no
    /// rule linking them. dateOfBirth is a string.
    /// </summary>
    public class PersonalInformation
    {
        [JsonProperty("yourReference")]
        public string yourReference { get; set; }

        [JsonProperty("referredSource")]
        public string referredSource {get;set;}

        [JsonProperty("otherSource")]
        public string otherSource {get;set;}

        [JsonProperty("title")]
        public string title { get; set; }

        [JsonProperty("titleOther")]
        public string titleOther {get;set;}

        [JsonProperty("firstName")]
        public string firstName { get; set; }

        [JsonProperty("middleName")]
        public string middleName { get; set; }

        [JsonProperty("lastName")]
        public string lastName { get; set; }

        [JsonProperty("dateOfBirth")]
        public string dateOfBirth { get; set; }

        [JsonProperty("emailAddress")]
        public string emailAddress { get; set; }

        [JsonProperty("phoneNumber")]
        public string phoneNumber { get; set; }

        [JsonProperty("clientInvolvementInAccident")]
        public string clientInvolvementInAccident { get; set; }

        /// <summary>
        /// A string here, while the similarly named askCuePIUnrep on IdentityVerification is a
        /// bool.
        /// </summary>
        [JsonProperty("askCuePI")]
        public string askCuePI { get; set; }

        [JsonProperty("address")]
        public AddressHomePostCode address { get; set; }

        [JsonProperty("nino")]
        public Nino nino { get; set; }

        [JsonProperty("identityVerification")]
        public IdentityVerification identityVerification { get; set; }

        [JsonProperty("vehicleInformation")]
        public VehicleInformation vehicleInformation { get; set; }
    }

    /// <summary>
    /// performed is a bool but passed is a string, so the result can hold more than two values.
    /// </summary>
    public class IdentityVerification
    {
        [JsonProperty("performed")]
        public bool performed { get; set; }

        [JsonProperty("passed")]
        public string passed { get; set; }

        [JsonProperty("askCuePIUnrep")]
        public bool askCuePIUnrep { get; set; }


    }

    /// <summary>
    /// The property reportingOfficer has the same name as its type, which C# allows.
    /// </summary>
    public class PoliceDetails
    {
        [JsonProperty("policeStationAddress")]
        public AddressHomePostCode policeStationAddress { get; set; }

        [JsonProperty("reportingOfficer")]
        public reportingOfficer reportingOfficer { get; set; }

        [JsonProperty("policeReferenceNumber")]
        public string policeReferenceNumber { get; set; }
    }

    /// <summary>
    /// The officer's name as a single string.
    /// </summary>
    public class reportingOfficer
    {
        [JsonProperty("fullName")]
        public string fullName { get; set; }
    }

    /// <summary>
    /// The same keys as LiabilitySignatoryDetails; dateOfSignature is text.
    /// </summary>
    public class SignatoryDetails
    {
        [JsonProperty("firstName")]
        public string firstName { get; set; }

        [JsonProperty("middleName")]
        public string middleName { get; set; }

        [JsonProperty("lastName")]
        public string lastName { get; set; }

        [JsonProperty("jobTitle")]
        public string jobTitle { get; set; }

        [JsonProperty("dateOfSignature")]
        public string dateOfSignature { get; set; }
    }

    /// <summary>
    /// Only a registration and correctVehicle, two keys that VehicleInformation also carries.
    /// </summary>
    public class Vehicle
    {
        [JsonProperty("vrm")]
        public string vrm { get; set; }

        [JsonProperty("correctVehicle")]
        public bool correctVehicle { get; set; }
    }

    /// <summary>
    /// Holds make and model twice, under make/model and under vehicleMake/vehicleModel. These are
    /// separate properties, so setting one pair leaves the other null.
    /// </summary>
    public class VehicleInformation
    {
        [JsonProperty("isRegKnown")]
        public bool isRegKnown { get; set; }

        [JsonProperty("colour")]
        public string colour { get; set; }

        [JsonProperty("make")]
        public string make { get; set; }

        [JsonProperty("model")]
        public string model { get; set; }

        [JsonProperty("vrm")]
        public string vrm { get; set; }

        [JsonProperty("vehicleMake")]
        public string vehicleMake { get; set; }

        [JsonProperty("vehicleModel")]
        public string vehicleModel { get; set; }

        [JsonProperty("correctVehicle")]
        public bool correctVehicle { get; set; }
    }

    /// <summary>
    /// Registration, driver name and phone for another vehicle. The registration key here is
    /// regNumber, not vrm as on Vehicle.
    /// </summary>
    public class OtherVehicle
    {
        [JsonProperty("regNumber")]
        public string regNumber { get; set; }

        [JsonProperty("driverName")]
        public string driverName { get; set; }

        [JsonProperty("phoneNumber")]
        public string phoneNumber { get; set; }
    }

    /// <summary>
    /// wasWitnessKnownPriorToAccident is a plain bool that reads as false when absent, with
    /// howClientKnowsWitness as free text beside it. address uses the postcode variant.
    /// </summary>
    public class Witness
    {
        [JsonProperty("fullName")]
        public string fullName { get; set; }

        [JsonProperty("wasWitnessKnownPriorToAccident")]
        public bool wasWitnessKnownPriorToAccident { get; set; }

        [JsonProperty("howClientKnowsWitness")]
        public string howClientKnowsWitness { get; set; }

        [JsonProperty("phoneNumber")]
        public string phoneNumber { get; set; }

        [JsonProperty("emailAddress")]
        public string emailAddress {get;set;}

        [JsonProperty("address")]
        public AddressPostCode address { get; set; }
    }
}
