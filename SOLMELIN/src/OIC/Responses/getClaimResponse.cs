using System;
using System.CodeDom.Compiler;
using System.Collections.Generic;
using System.Xml.Serialization;
using SOLMELIN.OIC.Classes;
using SOLMELIN.OIC.Responses;
using System.Diagnostics;

namespace SOLMELIN.OIC.Responses {
    [GeneratedCode("xsd", "2.0.50727.3038")]
    [Serializable()]
    [DebuggerStepThrough()]
    [XmlInclude(typeof(getClaimResponse.DefendantAddress))]
    [XmlInclude(typeof(getClaimResponse.ClaimDetails))]
    [XmlInclude(typeof(getClaimResponse.Category))]
    [XmlInclude(typeof(getClaimResponse.NvcLossesDetails))]
    [XmlInclude(typeof(getClaimResponse.NvcCaptureDetails))]
    [XmlInclude(typeof(getClaimResponse.NvcLosses))]
    [XmlInclude(typeof(getClaimResponse.NvcCapture))]
    [XmlInclude(typeof(getClaimResponse.NvcResponse))]
    [XmlInclude(typeof(getClaimResponse.NvcVehicleRepairs))]
    [XmlInclude(typeof(getClaimResponse.NvcTemporaryVehicle))]
    [XmlInclude(typeof(getClaimResponse.NvcVehicleRecoveryAndStorageCosts))]
    [XmlInclude(typeof(getClaimResponse.SlaDetails))]
    [XmlInclude(typeof(getClaimResponse.CmcUserDetails))]
    [XmlInclude(typeof(getClaimResponse.ChallengeLiability))]
    [XmlInclude(typeof(getClaimResponse.ChallengeNonWhiplashDecision))]
    [XmlInclude(typeof(getClaimResponse.ProUserAddressDetails))]
    [XmlInclude(typeof(getClaimResponse.InterimPayment))]
    [XmlInclude(typeof(getClaimResponse.Evidence))]
    [XmlInclude(typeof(getClaimResponse.PreviousCourtProceeding))]
    [XmlInclude(typeof(getClaimResponse.DisputedFees))]
    [XmlInclude(typeof(getClaimResponse.DisputedForFee))]
    [XmlInclude(typeof(getClaimResponse.NvcDetail))]
    [XmlInclude(typeof(getClaimResponse.Oral))]
    [XmlInclude(typeof(getClaimResponse.GoingToCourt))]
    [XmlInclude(typeof(getClaimResponse.ClaimantRepDetail))]
    [XmlInclude(typeof(getClaimResponse.CurrentClaimantRepDetails))]
    [XmlInclude(typeof(getClaimResponse.CourtFeesPayable))]
    [XmlInclude(typeof(getClaimResponse.DefendantLegalDetail))]
    [XmlInclude(typeof(getClaimResponse.DefendantOrgDetails))]
    [XmlInclude(typeof(getClaimResponse.DefendantOrgDetailsHistory))]
    [XmlInclude(typeof(getClaimResponse.SecondDefendant))]
    [XmlInclude(typeof(getClaimResponse.SecondDefendantHistory))]
    [XmlInclude(typeof(getClaimResponse.SecondDefendantLegalDetails))]
    [XmlInclude(typeof(getClaimResponse.SecondDefendantLegalDetailsHistory))]
    [XmlInclude(typeof(getClaimResponse.CurrentDefendantLegalDetails))]
    [XmlInclude(typeof(getClaimResponse.ProuserDocumentList))]
    [XmlInclude(typeof(getClaimResponse.UnresolvedAdditionalCourtQuestions))]
    [XmlInclude(typeof(getClaimResponse.CompCourtQuestion))]
    [XmlInclude(typeof(getClaimResponse.CompensatorDocumentList))]
    [XmlInclude(typeof(getClaimResponse.SignedDetails))]
    [XmlInclude(typeof(getClaimResponse.DefendantContactDetails))]
    [XmlInclude(typeof(Medical))]
    [XmlInclude(typeof(AddressHomePostCode))]
    [XmlInclude(typeof(Classes.Accident))]
    [XmlInclude(typeof(Witness))]
    [XmlInclude(typeof(MedicalInformation))]
    [XmlInclude(typeof(ExceptionalCircumstances))]
    [XmlInclude(typeof(Defendant))]
    [XmlInclude(typeof(LossesDetails_Get))]
    [XmlInclude(typeof(OtherVehicle))]
    [XmlInclude(typeof(AddressPostCode))]
    [XmlInclude(typeof(SignatoryDetails))]
    [XmlInclude(typeof(PersonalInformation))]
    [XmlInclude(typeof(LiabilityDetails))]
    public class getClaimResponse {

        [XmlElement("claimID")]
        public string claimID { get; set; }

        [XmlElement("compensatorOrgName")]
        public string compensatorOrgName { get; set; }

        [XmlElement("cruReferenceNumber")]
        public string cruReferenceNumber { get; set; }

        [XmlElement("proUserAddressDetails")]
        public ProUserAddressDetails proUserAddressDetails { get; set; }

        [XmlElement("compOrgAddress")]
        public AddressHomePostCode compOrgAddress { get; set; }

        [XmlElement("compensatorPhoneNumber")]
        public string compensatorPhoneNumber { get; set; }

        [XmlElement("proUserOrgName")]
        public string proUserOrgName { get; set; }

        [XmlElement("proUserPhoneNumber")]
        public string proUserPhoneNumber { get; set; }

        [XmlElement("claimStatus")]
        public string claimStatus { get; set; }

        [XmlElement("statusChangeDateTime")]
        public string statusChangeDateTime { get; set; }

        [XmlElement("claimAssignment")]
        public string claimAssignment { get; set; }

        [XmlElement("claimantOfferAccepted")]
        public bool claimantOfferAccepted { get; set; }

        [XmlElement("claimNote")]
        public string claimNote { get; set; }

        [XmlElement("interimPayment")]
        public List<InterimPayment> interimPayment { get; set; }

        [XmlElement("insuringPartyIdentified")]
        public string insuringPartyIdentified { get; set; }

        [XmlElement("isClaimWithinCluster")]
        public bool isClaimWithinCluster { get; set; }

        [XmlElement("medical")]
        public List<Medical> medical { get; set; }

        [XmlElement("whichCompensatorForCourt")]
        public string whichCompensatorForCourt { get; set; }

        [XmlElement("personalInformation")]
        public PersonalInformation personalInformation { get; set; }

        [XmlElement("signatoryDetailsProuserOrUnrepuser")]
        public SignatoryDetails signatoryDetailsProuserOrUnrepuser { get; set; }

        [XmlElement("signatoryDetailsClaimant")]
        public SignatoryDetails signatoryDetailsClaimant { get; set; }

        [XmlElement("signatoryDetailsCompensator")]
        public SignatoryDetails signatoryDetailsCompensator { get; set; }

        [XmlElement("accident")]
        public Classes.Accident accident { get; set; }

        [XmlElement("witness")]
        public List<Witness> witness { get; set; }

        [XmlElement("medicalInformation")]
        public MedicalInformation medicalInformation { get; set; }

        [XmlElement("exceptionalCircumstances")]
        public ExceptionalCircumstances exceptionalCircumstances { get; set; }

        [XmlElement("defendant")]
        public Defendant defendant { get; set; }

        [XmlElement("losses")]
        public LossesDetails_Get losses { get; set; }

        [XmlElement("evidence")]
        public List<Evidence> evidence { get; set; }

        [XmlElement("previousCourtProceedings")]
        public List<PreviousCourtProceeding> previousCourtProceedings { get; set; }

        [XmlElement("disputedFees")]
        public DisputedFees disputedFees { get; set; }

        [XmlElement("nvcDetails")]
        public List<NvcDetail> nvcDetails { get; set; }

        [XmlElement("oral")]
        public List<Oral> oral { get; set; }

        [XmlElement("goingToCourt")]
        public List<GoingToCourt> goingToCourt { get; set; }

        [XmlElement("claimantRepDetails")]
        public List<ClaimantRepDetail> claimantRepDetails { get; set; }

        [XmlElement("currentClaimantRepDetails")]
        public CurrentClaimantRepDetails currentClaimantRepDetails { get; set; }

        [XmlElement("courtFeesPayable")]
        public List<CourtFeesPayable> courtFeesPayable { get; set; }

        [XmlElement("defendantLegalDetails")]
        public List<DefendantLegalDetail> defendantLegalDetails { get; set; }

        [XmlElement("defendantOrgDetails")]
        public DefendantOrgDetails defendantOrgDetails { get; set; }

        [XmlElement("defendantOrgDetailsHistory")]
        public List<DefendantOrgDetailsHistory> defendantOrgDetailsHistory { get; set; }

        [XmlElement("secondDefendant")]
        public SecondDefendant secondDefendant { get; set; }

        [XmlElement("secondDefendantHistory")]
        public List<SecondDefendantHistory> secondDefendantHistory { get; set; }

        [XmlElement("defendantContactDetailsHistory")]
        public List<DefendantAddress> defendantContactDetailsHistory { get; set; }

        [XmlElement("secondDefendantLegalDetails")]
        public SecondDefendantLegalDetails secondDefendantLegalDetails { get; set; }

        [XmlElement("secondDefendantLegalDetailsHistory")]
        public List<SecondDefendantLegalDetailsHistory> secondDefendantLegalDetailsHistory { get; set; }

        [XmlElement("currentDefendantLegalDetails")]
        public CurrentDefendantLegalDetails currentDefendantLegalDetails { get; set; }

        [XmlElement("otherVehicles")]
        public List<OtherVehicle> otherVehicles { get; set; }

        [XmlElement("nvcCapture")]
        public NvcCapture nvcCapture { get; set; }

        [XmlElement("nvcResponse")]
        public NvcResponse nvcResponse { get; set; }

        [XmlElement("prouserDocumentList")]
        public ProuserDocumentList prouserDocumentList { get; set; }

        [XmlElement("compCourtQuestions")]
        public List<CompCourtQuestion> compCourtQuestions { get; set; }

        [XmlElement("compensatorDocumentList")]
        public CompensatorDocumentList compensatorDocumentList { get; set; }

        [XmlElement("fees")]
        public Fees fees { get; set; }

        [XmlElement("claimDetails")]
        public ClaimDetails claimDetails { get; set; }

        [XmlElement("sla")]
        public SlaDetails sla { get; set; }

        [XmlElement("signedDetails")]
        public SignedDetails signedDetails { get; set; }

        [XmlElement("defendantContactDetails")]
        public DefendantContactDetails defendantContactDetails { get; set; }

        [XmlElement("medicalCaseKey")]
        public string medicalCaseKey { get; set; }

        [XmlElement("transferClaimID")]
        public string transferClaimID { get; set; }

        [XmlElement("claimSubmittedDate")]
        public string claimSubmittedDate { get; set; }

        [XmlElement("claimCreatedDate")]
        public string claimCreatedDate { get; set; }

        [XmlElement("claimResolvedDate")]
        public string claimResolvedDate { get; set; }

        [XmlElement("challengeLiability")]
        public List<ChallengeLiability> challengeLiability { get; set; }

        [XmlElement("limitationClaimID")]
        public string limitationClaimID { get; set; }

        [XmlElement("challengeNonWhiplashDecision")]
        public List<ChallengeNonWhiplashDecision> challengeNonWhiplashDecision { get; set; }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        [XmlInclude(typeof(LiabilityDetails))]
        public class ClaimDetails {

            [XmlElement("delegatedAuthorityId")]
            public string delegatedAuthorityId { get; set; }

            [XmlElement("delegatedAuthorityBranchId")]
            public string delegatedAuthorityBranchId { get; set; }

            [XmlElement("insurerPolicyNumber")]
            public string insurerPolicyNumber { get; set; }

            [XmlElement("insurerId")]
            public string insurerId { get; set; }

            [XmlElement("isCompensatorMIB")]
            public bool isCompensatorMIB { get; set; }

            [XmlElement("claimReferenceNumber")]
            public string claimReferenceNumber { get; set; }

            [XmlElement("claimHandlerName")]
            public string claimHandlerName { get; set; }

            [XmlElement("claimHandlerPhone")]
            public string claimHandlerPhone { get; set; }

            [XmlElement("claimHandlerEmail")]
            public string claimHandlerEmail { get; set; }

            [XmlElement("confirmationToRemoveClaim")]
            public bool confirmationToRemoveClaim { get; set; }

            [XmlElement("withdrawalMotivation")]
            public string withdrawalMotivation { get; set; }

            [XmlElement("withdrawalReason")]
            public string withdrawalReason { get; set; }

            [XmlElement("reasonToGoToCourt")]
            public string reasonToGoToCourt { get; set; }

            [XmlElement("liability")]
            public LiabilityDetails liability { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class Category {

            [XmlElement("nonProtocolVehicleCosts")]
            public string nonProtocolVehicleCosts { get; set; }

            [XmlElement("description")]
            public List<string> description { get; set; }

            [XmlElement("lossAmount")]
            public string lossAmount { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class NvcLossesDetails {

            [XmlElement("category")]
            public List<Category> category { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class NvcCaptureDetails {

            [XmlElement("nvcLosses")]
            public NvcLossesDetails nvcLosses { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class NvcLosses {

            [XmlElement("isNonProtocolVehicleCostDocumentUploaded")]
            public bool isNonProtocolVehicleCostDocumentUploaded { get; set; }

            [XmlElement("category")]
            public List<Category> category { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        [XmlInclude(typeof(NvcCaptureDetails))]
        public class NvcCapture {

            [XmlElement("anyNvcCostsIncluded")]
            public bool anyNvcCostsIncluded { get; set; }

            [XmlElement("nvcVehicleRepairs")]
            public NvcVehicleRepairs nvcVehicleRepairs { get; set; }

            [XmlElement("nvcTemporaryVehicle")]
            public NvcTemporaryVehicle nvcTemporaryVehicle { get; set; }

            [XmlElement("nvcVehicleRecoveryAndStorageCosts")]
            public NvcVehicleRecoveryAndStorageCosts nvcVehicleRecoveryAndStorageCosts { get; set; }

            [XmlElement("nvcLosses")]
            public NvcLosses nvcLosses { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class NvcResponse {

            [XmlElement("disputeForNvc")]
            public bool disputeForNvc { get; set; }

            [XmlElement("responseNvcDocument")]
            public bool responseNvcDocument { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class NvcVehicleRepairs {

            [XmlElement("isVehicleWrittenOffOrBeyondEconomicRepair")]
            public bool isVehicleWrittenOffOrBeyondEconomicRepair { get; set; }

            [XmlElement("insurerPaidOrFinanceCompany")]
            public bool insurerPaidOrFinanceCompany { get; set; }

            [XmlElement("isSumsPaidIncludedInClaim")]
            public bool isSumsPaidIncludedInClaim { get; set; }

            [XmlElement("isRepairsToVehicleCompleted")]
            public bool isRepairsToVehicleCompleted { get; set; }

            [XmlElement("whoPaidForRepairs")]
            public string whoPaidForRepairs { get; set; }

            [XmlElement("isClaimantNeedToIncludeRepairCost")]
            public bool isClaimantNeedToIncludeRepairCost { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class NvcTemporaryVehicle {

            [XmlElement("providedTemporaryVehicle")]
            public bool providedTemporaryVehicle { get; set; }

            [XmlElement("paidForCostOfTemporaryVehicle")]
            public bool paidForCostOfTemporaryVehicle { get; set; }

            [XmlElement("whoProvidedTemporaryVehicle")]
            public string whoProvidedTemporaryVehicle { get; set; }

            [XmlElement("isClaimantNeedToIncludeTemporaryVehicleCost")]
            public bool isClaimantNeedToIncludeTemporaryVehicleCost { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class NvcVehicleRecoveryAndStorageCosts {

            [XmlElement("didClaimantDriveToGarageForRepairs")]
            public bool didClaimantDriveToGarageForRepairs { get; set; }

            [XmlElement("whoArrangedVehicleToBeTakenToGarage")]
            public string whoArrangedVehicleToBeTakenToGarage { get; set; }

            [XmlElement("isVehicleHeldInStorage")]
            public bool isVehicleHeldInStorage { get; set; }

            [XmlElement("whoArrangedStorage")]
            public string whoArrangedStorage { get; set; }

            [XmlElement("isClaimantNeedToIncludeRecoveryCostAndStorage")]
            public bool isClaimantNeedToIncludeRecoveryCostAndStorage { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        [XmlInclude(typeof(Fees))]
        public class SlaDetails {

            [XmlElement("deadlineForLiability")]
            public DateTime deadlineForLiability { get; set; }

            [XmlElement("deadlineForFirstOffer")]
            public DateTime deadlineForFirstOffer { get; set; }

            [XmlElement("deadlineForOfferNonPayment")]
            public DateTime deadlineForOfferNonPayment { get; set; }

            [XmlElement("deadlineFeesNonPayment")]
            public DateTime deadlineFeesNonPayment { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class CmcUserDetails {

            [XmlElement("signedSCNF")]
            public bool signedSCNF { get; set; }

            [XmlElement("isSignedSCNFAccurate")]
            public bool isSignedSCNFAccurate { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class ChallengeLiability {

            [XmlElement("challengeLiabilityID")]
            public string challengeLiabilityID { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class ChallengeNonWhiplashDecision {

            [XmlElement("cnwClaimID")]
            public string cnwClaimID { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class ProUserAddressDetails {

            [XmlElement("addressLine1")]
            public string addressLine1 { get; set; }

            [XmlElement("addressLine2")]
            public string addressLine2 { get; set; }

            [XmlElement("addressLine3")]
            public string addressLine3 { get; set; }

            [XmlElement("country")]
            public string country { get; set; }

            [XmlElement("county")]
            public string county { get; set; }

            [XmlElement("homePostcode")]
            public string homePostcode { get; set; }

            [XmlElement("email")]
            public string email { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class InterimPayment {

            [XmlElement("interimPaymentClaimID")]
            public string interimPaymentClaimID { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class Evidence {

            [XmlElement("anyOtherEvidenceNotIncluded")]
            public bool anyOtherEvidenceNotIncluded { get; set; }

            [XmlElement("attachingNewEvidence")]
            public bool attachingNewEvidence { get; set; }

            [XmlElement("reasonForNotProducedPreviously")]
            public string reasonForNotProducedPreviously { get; set; }

            [XmlElement("summariseEvidence")]
            public string summariseEvidence { get; set; }

            [XmlElement("reasonForNotAttachingEvidence")]
            public string reasonForNotAttachingEvidence { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class PreviousCourtProceeding {

            [XmlElement("clientStartCourt")]
            public bool clientStartCourt { get; set; }

            [XmlElement("reasons")]
            public string reasons { get; set; }

            [XmlElement("dateOfCourtClaimIssued")]
            public string dateOfCourtClaimIssued { get; set; }

            [XmlElement("courtClaimNumber")]
            public string courtClaimNumber { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class DisputedFees {

            [XmlElement("disputingFor")]
            public List<DisputedForFee> disputingFor { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class DisputedForFee {

            [XmlElement("disputingFor")]
            public string disputingFor { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class NvcDetail {

            [XmlElement("reasonForCourtDirection")]
            public string reasonForCourtDirection { get; set; }

            [XmlElement("nvcNeedDifferentDirection")]
            public bool nvcNeedDifferentDirection { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class Oral {

            [XmlElement("determinationNeededWithOutHearing")]
            public bool determinationNeededWithOutHearing { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class GoingToCourt {

            [XmlElement("reasonForGoingToCourt")]
            public string reasonForGoingToCourt { get; set; }

            [XmlElement("isRTACourtProceedingsStarted")]
            public bool isRTACourtProceedingsStarted { get; set; }

            [XmlElement("preferredCourtHearingCentre")]
            public string preferredCourtHearingCentre { get; set; }

            [XmlElement("existingClaimNumber")]
            public string existingClaimNumber { get; set; }

            [XmlElement("courtHearingSupportList")]
            public List<string> courtHearingSupportList { get; set; }

            [XmlElement("totalClaimValue")]
            public string totalClaimValue { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class ClaimantRepDetail {

            [XmlElement("haveDifferentProuserAddress")]
            public bool haveDifferentProuserAddress { get; set; }

            [XmlElement("fixedLegalCost")]
            public decimal fixedLegalCost { get; set; }

            [XmlElement("address")]
            public AddressPostCode address { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class CurrentClaimantRepDetails {

            [XmlElement("haveDifferentProuserAddress")]
            public bool haveDifferentProuserAddress { get; set; }

            [XmlElement("fixedLegalCost")]
            public decimal fixedLegalCost { get; set; }

            [XmlElement("address")]
            public AddressPostCode address { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class CourtFeesPayable {

            [XmlElement("claimThresholdAcknowledge")]
            public bool claimThresholdAcknowledge { get; set; }

            [XmlElement("additionalClaimThresholdAcknowledge")]
            public bool additionalClaimThresholdAcknowledge { get; set; }

            [XmlElement("totalClaimValue")]
            public string totalClaimValue { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        [XmlInclude(typeof(SecondDefendantLegalDetails))]
        [XmlInclude(typeof(SecondDefendantLegalDetailsHistory))]
        [XmlInclude(typeof(CurrentDefendantLegalDetails))]
        public class DefendantLegalDetail {

            [XmlElement("doyouWishLegalRep")]
            public bool doyouWishLegalRep { get; set; }

            [XmlElement("nameOfTheFirm")]
            public string nameOfTheFirm { get; set; }

            [XmlElement("referenceId")]
            public string referenceId { get; set; }

            [XmlElement("address")]
            public AddressPostCode address { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class DefendantOrgDetails {

            [XmlElement("driverResidentialAddress")]
            public bool driverResidentialAddress { get; set; }

            [XmlElement("orgConsentToBeNamedInCourt")]
            public bool orgConsentToBeNamedInCourt { get; set; }

            [XmlElement("orgName")]
            public string orgName { get; set; }

            [XmlElement("referenceId")]
            public string referenceId { get; set; }

            [XmlElement("address")]
            public AddressPostCode address { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class DefendantOrgDetailsHistory {

            [XmlElement("driverResidentialAddress")]
            public bool driverResidentialAddress { get; set; }

            [XmlElement("orgConsentToBeNamedInCourt")]
            public bool orgConsentToBeNamedInCourt { get; set; }

            [XmlElement("orgName")]
            public string orgName { get; set; }

            [XmlElement("referenceId")]
            public string referenceId { get; set; }

            [XmlElement("address")]
            public AddressPostCode address { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class SecondDefendant {

            [XmlElement("fullName")]
            public string fullName { get; set; }

            [XmlElement("reference")]
            public string reference { get; set; }

            [XmlElement("address")]
            public AddressPostCode address { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class SecondDefendantHistory {

            [XmlElement("fullName")]
            public string fullName { get; set; }

            [XmlElement("reference")]
            public string reference { get; set; }

            [XmlElement("address")]
            public AddressPostCode address { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        [XmlInclude(typeof(DefendantContactDetails))]
        public class DefendantAddress {

            [XmlElement("addressLine1")]
            public string addressLine1 { get; set; }

            [XmlElement("addressLine2")]
            public string addressLine2 { get; set; }

            [XmlElement("addressLine3")]
            public string addressLine3 { get; set; }

            [XmlElement("city")]
            public string city { get; set; }

            [XmlElement("county")]
            public string county { get; set; }

            [XmlElement("country")]
            public string country { get; set; }

            [XmlElement("homePostcode")]
            public string homePostcode { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class SecondDefendantLegalDetails {

            [XmlElement("doyouWishLegalRep")]
            public bool doyouWishLegalRep { get; set; }

            [XmlElement("nameOfTheFirm")]
            public string nameOfTheFirm { get; set; }

            [XmlElement("referenceId")]
            public string referenceId { get; set; }

            [XmlElement("address")]
            public AddressPostCode address { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class SecondDefendantLegalDetailsHistory {

            [XmlElement("doyouWishLegalRep")]
            public bool doyouWishLegalRep { get; set; }

            [XmlElement("nameOfTheFirm")]
            public string nameOfTheFirm { get; set; }

            [XmlElement("referenceId")]
            public string referenceId { get; set; }

            [XmlElement("address")]
            public AddressPostCode address { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class CurrentDefendantLegalDetails {

            [XmlElement("doyouWishLegalRep")]
            public bool doyouWishLegalRep { get; set; }

            [XmlElement("nameOfTheFirm")]
            public string nameOfTheFirm { get; set; }

            [XmlElement("referenceId")]
            public string referenceId { get; set; }

            [XmlElement("address")]
            public AddressPostCode address { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class ProuserDocumentList {

            [XmlElement("documentID")]
            public List<string> documentID { get; set; }

            [XmlElement("documentListID")]
            public List<string> documentListID { get; set; }

            [XmlElement("category")]
            public List<string> category { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class UnresolvedAdditionalCourtQuestions {

            [XmlElement("anyOtherClaimsRelatedToThisAccident")]
            public bool anyOtherClaimsRelatedToThisAccident { get; set; }

            [XmlElement("anyOtherCourtProceedingsRelatedToThisAccident")]
            public bool anyOtherCourtProceedingsRelatedToThisAccident { get; set; }

            [XmlElement("anyCourtDecisions")]
            public bool anyCourtDecisions { get; set; }

            [XmlElement("infoOnCourtOrder")]
            public string infoOnCourtOrder { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class CompCourtQuestion {

            [XmlElement("doYouAgreeDocs")]
            public bool doYouAgreeDocs { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class CompensatorDocumentList {

            [XmlElement("documentID")]
            public List<string> documentID { get; set; }

            [XmlElement("documentListID")]
            public List<string> documentListID { get; set; }

            [XmlElement("category")]
            public List<string> category { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class SignedDetails {

            [XmlElement("isCaseToBeUpdated")]
            public bool isCaseToBeUpdated { get; set; }

            [XmlElement("isListOfLossesSigned")]
            public bool isListOfLossesSigned { get; set; }

            [XmlElement("isSignedListOfLossesAccurate")]
            public bool isSignedListOfLossesAccurate { get; set; }

            [XmlElement("accuracySignatoryListOfLosses")]
            public bool accuracySignatoryListOfLosses { get; set; }

            [XmlElement("signedSCNF")]
            public bool signedSCNF { get; set; }

            [XmlElement("isSignedSCNFAccurate")]
            public bool isSignedSCNFAccurate { get; set; }

            [XmlElement("isSotSigned")]
            public bool isSotSigned { get; set; }

            [XmlElement("accuracyClaimantSignatory")]
            public bool accuracyClaimantSignatory { get; set; }
        }

        [GeneratedCode("xsd", "2.0.50727.3038")]
        [Serializable()]
        [DebuggerStepThrough()]
        public class DefendantContactDetails {

            [XmlElement("address")]
            public DefendantAddress address { get; set; }
        }
    }
}
