/*
 * Holds the program's fixed codes as compile-time constants on one class. These include one- and
 * two-character codes for case, task, event, job and payment kinds, status strings for claim
 * workflows, integer keys for parameter lists, and text labels used in finance, payroll,
 * scheduling and reporting. Nothing is computed: other code compares stored or received values
 * against these fields, so changing a value breaks matching with data written under the old one.
 * Const values are copied into calling code when it is compiled, so every assembly that uses them
 * must be rebuilt after a change. The one non-constant member is a static array that gathers a
 * subset of the integer parameter keys.
 */
using System;

namespace SOLMELIN
{
    /// <summary>
    /// Every member except the empty constructor is const or static, so nothing depends on an
    /// instance and fields are read as MyEnums.Name. Many series reuse the same literal ("A", 'C',
    /// "1", "Standard"). A value alone therefore does not say which series it belongs to; the field
    /// chosen for the comparison decides that.
    /// </summary>
    public class MyEnums
    {
       
      
        // SYSTEM TYPES
        public const string SystemType_CaseManagement = "1";
        /// <summary>
        /// The System_ codes run "1" to "5". SystemType_CaseManagement is also "1", and
        /// SystemType_JobManagament shares "2" with System_Standard. System types and systems must
        /// therefore be held and compared in separate fields, or "2" would match both.
        /// </summary>
        public const string System_L2L = "1";
        public const string System_Standard = "2";
        public const string System_PakFoods = "3";
        public const string System_Speedys = "4";
        public const string System_Staff = "5";

        public const string SystemType_JobManagament = "2";
        /// <summary>
        /// Lists thirteen parameter keys, all from the 200000 block below, in ascending order from
        /// 200002 to 200045. It can name constants declared further down because const values are
        /// fixed at compile time, whatever the declaration order. The field is static, so every
        /// reader shares one array instance. readonly stops the field being reassigned but does not
        /// stop writes to its elements.
        /// </summary>
        public static readonly int[] AdvancedParameterList = { Parm_CustomCaseFolders, Parm_ClaimOutcome, Parm_ClaimInstructions, Parm_CaseTags, Parm_BillingTypeOfWork, Parm_BillingCategory1, Parm_BillingCategory2, Parm_ClaimTypes, Parm_ClaimSubTypes, Parm_GroundsForDefence, Parm_JudgmentType,Parm_UserFeeCategory,Parm_ClientFeeCategory };

        // CASE TYPES
        public const string CaseType_PI = "A";
        /// <summary>
        /// Case types are single letters. "C" here is also the value of CaseSubType_PI_PL, so a
        /// case type and a sub-type must not be compared with each other.
        /// </summary>
        public const string CaseType_Criminal = "C";
        /// <summary>
        /// Sub-type "A" equals CaseType_PI "A". Sub-types repeat letters used by case types, so a
        /// sub-type code is only meaningful together with its case type.
        /// </summary>
        public const string CaseSubType_PI_RTA = "A";

        /// <summary>
        /// The two-letter sub-types below do not share one rule with their case type. "CA" and "CB"
        /// begin with CaseType_Criminal's "C", and "PA" begins with CaseType_Property's "P". "DA"
        /// and "DB" do not begin with CaseType_PI's "A".
        /// </summary>
        public const string CaseType_Property = "P";
        public const string CaseSubType_PI_PedestrianAccident = "B";
        public const string CaseSubType_PI_EL_Accident = "DA";
        public const string CaseSubType_PI_EL_Disease = "DB";
        public const string CaseSubType_Crime_Crime = "CA";
        public const string CaseSubType_Crime_Extradition = "CB";
        public const string CaseSubType_Property = "PA";
        /// <summary>
        /// "C" here is the same text as CaseType_Criminal, so it only selects a sub-type when the
        /// case type is already known.
        /// </summary>
        public const string CaseSubType_PI_PL = "C";


        // TASK TYPES
        public const char TaskType_Automatic = 'A';
        /// <summary>
        /// Task types are single chars, so a switch over them compares char values. Each letter
        /// appears once in this series except 'C'.
        /// </summary>
        public const char TaskType_Correspondence = 'C';
        /// <summary>
        /// Holds the same 'C' as TaskType_Correspondence. A stored 'C' matches both fields, code
        /// cannot tell the two apart by value, and a switch cannot list both as case labels because
        /// duplicate case labels do not compile.
        /// </summary>
        public const char TaskType_RapidNotification = 'C';
        public const char TaskType_CaseDates = 'D';
        public const char TaskType_Staff = 'E';
        public const char TaskType_CaseClosure = 'F';
        public const char TaskType_CompletedHistoricalCaseDates = 'H';
        public const char TaskType_Client = 'I';
        public const char TaskType_Limitation = 'L';
        public const char TaskType_Manual = 'M';
        public const char TaskType_OtherReview = 'O';
        public const char TaskType_Property = 'P';
        public const char TaskType_CustomerService = 'Q';
        public const char TaskType_FEReview = 'R';
        public const char TaskType_SupervsisorReview = 'S';
        public const char TaskType_Equipment = 'T';
        public const char TaskType_Supplier = 'U';
        public const char TaskType_Vehicle = 'V';
        /// <summary>
        /// 'X' is the last task type. The task types use sixteen distinct letters in all, with 'C'
        /// shared by two fields.
        /// </summary>
        public const char TaskType_raPIdLimit = 'X';
        /// <summary>
        /// Task statuses reuse letters that are also task types ('I', 'D', 'C'), so status and type
        /// must be held in separate fields. For example, 'I' means InProgress here but Client among
        /// task types.
        /// </summary>
        public const char TaskStatus_NotStarted = 'N';
        public const char TaskStatus_InProgress = 'I';
        public const char TaskStatus_Deferred = 'D';
        public const char TaskStatus_Waiting = 'W';
        public const char TaskStatus_Complete = 'C';

        /// <summary>
        /// 'A' is also TaskType_Automatic, so the same letter may appear in a type field and a
        /// status field.
        /// </summary>
        public const char TaskStatus_AutoTask = 'A';

        // PROCESS ID VALUES (OIC 0-1)
        public const char Process_InClaimsPortal = 'I';
        /// <summary>
        /// These are chars, not strings, so they compare with ==. A string column holding "I" would
        /// first need its single character taken out.
        /// </summary>
        public const char Process_EndClaimsProcess = 'E';
        public const char Process_OutPortalProcess = 'O';
        /// <summary>
        /// The OIC pair uses the digit characters '1' and '0'. '1' has character code 49, so
        /// comparing it with the integer 1 is false in C#; compare with '1' or convert first.
        /// </summary>
        public const char Process_InOICPortal = '1';
        public const char Process_EndOICProcess = '0';

    /// <summary>
    /// These four are upper-case with underscores, unlike the claim statuses below. Equality on
    /// strings is case-sensitive by default, so "New" would not match Status_New.
    /// </summary>
    public const string Status_New = "NEW";
        public const string Status_Pending_Close = "PENDING_CLOSE";
        public const string Status_Closed = "CLOSED";
        public const string Status_Copied = "COPIED";

        /// <summary>
        /// Its value "ADDED_IN_PORTAL" does not follow the field name, so searches by name will not
        /// find the stored text.
        /// </summary>
        public const string Status_AddedByPortal = "ADDED_IN_PORTAL";
        //PI-CLAIMS
        public const string Status_ClaimDataInputEdit = "ClaimDataInputEdit";
        /// <summary>
        /// From Status_ClaimDataInputEdit down to Status_ExitProcessEnd, each value is exactly the
        /// field name without "Status_". For example, Status_ClaimSubmitted holds "ClaimSubmitted".
        /// These values are mixed case and compared case-sensitively.
        /// </summary>
        public const string Status_ClaimSubmitted = "ClaimSubmitted";
        public const string Status_ClaimAcknowledgement = "ClaimAcknowledgement";
        public const string Status_ClaimRejectedToCR = "ClaimRejectedToCR";
        public const string Status_AcknowledgeRejectedClaim = "AcknowledgeRejectedClaim";
        public const string Status_ExitRejectedClaim = "ExitRejectedClaim";
        public const string Status_ClaimRejectedEnd = "ClaimRejectedEnd";
        /// <summary>
        /// The liability statuses form a family whose values share the prefix "Liability". A
        /// StartsWith("Liability") test would match all of them.
        /// </summary>
        public const string Status_LiabilityDecision = "LiabilityDecision";
        public const string Status_Article75Decision = "Article75Decision";
        public const string Status_LiabilityAdmitted = "LiabilityAdmitted";
        /// <summary>
        /// "LiabilityAdmittedChildClaim" begins with "LiabilityAdmitted", so only full equality
        /// separates it from Status_LiabilityAdmitted.
        /// </summary>
        public const string Status_LiabilityAdmittedChildClaim = "LiabilityAdmittedChildClaim";
        public const string Status_LiabilityRejected = "LiabilityRejected";
        public const string Status_LiabilityAdmittedWithNegligence = "LiabilityAdmittedWithNegligence";
        /// <summary>
        /// "LiabilityDecisionTimeoutEnd" begins with this value and "LiabilityDecision" begins
        /// both, so prefix tests here match more than one status.
        /// </summary>
        public const string Status_LiabilityDecisionTimeout = "LiabilityDecisionTimeout";
        public const string Status_LiabilityDecisionTimeoutEnd = "LiabilityDecisionTimeoutEnd";
        /// <summary>
        /// Several statuses, this one included, come in pairs where the second adds "End". A prefix
        /// test on the shorter value also matches the "End" form.
        /// </summary>
        public const string Status_FraudStated = "FraudStated";
        public const string Status_FraudStatedEnd = "FraudStatedEnd";
        public const string Status_Stage1Complete = "Stage1Complete";
        public const string Status_StartOfStage21 = "StartOfStage21";
        //END of 1.1
        public const string Status_InterimSettlementPackForm = "InterimSettlementPackForm";
        /// <summary>
        /// The interim statuses share no common prefix: some begin "Interim", others "Acceptance",
        /// "Decision" or "Waiting". Grouping them needs an explicit list rather than a string test.
        /// </summary>
        public const string Status_InterimPaymentDecision = "InterimPaymentDecision";
        public const string Status_InterimPaymentDecisionTimeout = "InterimPaymentDecisionTimeout";
        public const string Status_InterimSettlementPackRejected = "InterimSettlementPackRejected";
        public const string Status_AcceptanceOfPartialInterimPayment = "AcceptanceOfPartialInterimPayment";
        public const string Status_DecisionForPartialInterimPayment = "DecisionForPartialInterimPayment";
        public const string Status_WaitingForInterimPayment = "WaitingForInterimPayment";
        //END of 1.2

        public const string Status_Stage21Complete = "Stage21Complete";

        //S2 Des Agreement
        public const string Status_Stage2SettlementPackForm = "Stage2SettlementPackForm";
        /// <summary>
        /// Every Stage 2 settlement status except StartS2SPAdditionalDamages begins
        /// "Stage2SettlementPack". Many of them then differ only by a trailing "CR", "End" or
        /// "Comp", so full equality is needed to tell them apart.
        /// </summary>
        public const string Status_Stage2SettlementPackDecision = "Stage2SettlementPackDecision";
        public const string Status_Stage2SettlementPackDecisionTimeout = "Stage2SettlementPackDecisionTimeout";
        public const string Status_Stage2SettlementPackDecisionTimeoutEnd = "Stage2SettlementPackDecisionTimeoutEnd";
        public const string Status_Stage2SettlementPackRepudiation = "Stage2SettlementPackRepudiation";
        public const string Status_Stage2SettlementPackRepudiationEnd = "Stage2SettlementPackRepudiationEnd";
        public const string Status_Stage2SettlementPackConfirmation = "Stage2SettlementPackConfirmation";
        public const string Status_Stage2SettlementPackConfirmationEnd = "Stage2SettlementPackConfirmationEnd";
        public const string Status_Stage2SettlementPackCounterOffer = "Stage2SettlementPackCounterOffer";
        /// <summary>
        /// "Stage2SettlementPackCounterOfferByCM" and "...CounterOfferDecision" both begin with
        /// Status_Stage2SettlementPackCounterOffer's text.
        /// </summary>
        public const string Status_Stage2SettlementPackCounterOfferByCM = "Stage2SettlementPackCounterOfferByCM";
        public const string Status_Stage2SettlementPackCounterOfferDecision = "Stage2SettlementPackCounterOfferDecision";
        public const string Status_Stage2SettlementPackAgreementDecision = "Stage2SettlementPackAgreementDecision";
        public const string Status_Stage2SettlementPackAgreementDecisionComp = "Stage2SettlementPackAgreementDecisionComp";
        public const string Status_Stage2SettlementPackAgreed = "Stage2SettlementPackAgreed";
        /// <summary>
        /// "...AgreedCR" and "...AgreedEnd" both extend "Stage2SettlementPackAgreed".
        /// "...NotAgreedCR" does not begin with it, because "Not" comes before "Agreed".
        /// </summary>
        public const string Status_Stage2SettlementPackAgreedCR = "Stage2SettlementPackAgreedCR";
        public const string Status_Stage2SettlementPackNotAgreedCR = "Stage2SettlementPackNotAgreedCR";
        public const string Status_Stage2SettlementPackAgreedEnd = "Stage2SettlementPackAgreedEnd";
        /// <summary>
        /// This one breaks the pattern: it starts "StartS2SP" rather than "Stage2SettlementPack". A
        /// prefix test for the Stage 2 family would miss it.
        /// </summary>
        public const string Status_StartS2SPAdditionalDamages = "StartS2SPAdditionalDamages";
        public const string Status_Stage2SettlementPackAdditionalDamagesRequest = "Stage2SettlementPackAdditionalDamagesRequest";
        public const string Status_Stage2SettlementPackAdditionalDamagesDecision = "Stage2SettlementPackAdditionalDamagesDecision";
        public const string Status_Stage2SettlementPackAdditionalDamagesTimeout = "Stage2SettlementPackAdditionalDamagesTimeout";
        public const string Status_Stage2SettlementPackAdditionalDamagesDecisionCR = "Stage2SettlementPackAdditionalDamagesDecisionCR";
        public const string Status_Stage2SettlementPackAllDamagesAgreed = "Stage2SettlementPackAllDamagesAgreed";
        public const string Status_Stage2SettlementPackAllDamagesAgreedCR = "Stage2SettlementPackAllDamagesAgreedCR";
        public const string Status_Stage2SettlementPackAdditionalDamagesNotAgreed = "Stage2SettlementPackAdditionalDamagesNotAgreed";
        public const string Status_Stage2SettlementPackAdditionalDamagesNotAgreedCR = "Stage2SettlementPackAdditionalDamagesNotAgreedCR";
        public const string Status_Stage2SettlementPackOriginalDamagesNotAgreed = "Stage2SettlementPackOriginalDamagesNotAgreed";
        public const string Status_Stage2SettlementPackNoDamagesAgreed = "Stage2SettlementPackNoDamagesAgreed";
        public const string Status_Stage2SettlementPackNoDamagesAgreedCR = "Stage2SettlementPackNoDamagesAgreedCR";
        public const string Status_Stage2SettlementPackAllDamagesAgreedEnd = "Stage2SettlementPackAllDamagesAgreedEnd";
        public const string Status_Stage2SettlementPackPartiallyAgreedEnd = "Stage2SettlementPackPartiallyAgreedEnd";

        //S2 Court Application 
        public const string Status_CourtProceedingsPackForm = "CourtProceedingsPackForm";
        /// <summary>
        /// "CourtProceedingsPackFormResponse" extends Status_CourtProceedingsPackForm's text, so
        /// the two only separate under full equality.
        /// </summary>
        public const string Status_CourtProceedingsPackFormResponse = "CourtProceedingsPackFormResponse";
        public const string Status_EndOfStage2 = "EndOfStage2";

        //END OF CLAIM
        public const string Status_EndOfClaim = "EndOfClaim";
        /// <summary>
        /// "ExitProcessEnd" extends "ExitProcess", the same value-plus-"End" pairing as elsewhere
        /// in this list.
        /// </summary>
        public const string Status_ExitProcess = "ExitProcess";
        public const string Status_ExitProcessEnd = "ExitProcessEnd";

        //OIC

        public const string Status_OIC_Pending_New = "Pending-New";

        /// <summary>
        /// Every OIC status value from Status_OIC_Pending_New down to
        /// Status_OIC_Pending_WaitPrognosisMedicalPart begins "Pending-" or "Resolved-". A
        /// StartsWith("Resolved-") test picks out the resolved ones. Status_Pending ("Pending")
        /// further down is a prefix of every pending OIC value.
        /// </summary>
        public const string Status_OIC_Pending_Liability = "Pending-Liability";
        /// <summary>
        /// "Pending-LiabilityRejected" begins with Status_OIC_Pending_Liability's
        /// "Pending-Liability", so a prefix test on the shorter value matches both.
        /// </summary>
        public const string Status_OIC_Pending_LiabilityRejected = "Pending-LiabilityRejected";
        public const string Status_OIC_Resolved_RejectedLiability = "Resolved-RejectedLiability";

        public const string Status_OIC_Pending_Medical = "Pending-Medical";
        /// <summary>
        /// "Pending-WaitPrognosisMedical" is itself a prefix of "Pending-WaitPrognosisMedicalPart",
        /// declared at the end of this block.
        /// </summary>
        public const string Status_OIC_Pending_WaitPrognosisMedical = "Pending-WaitPrognosisMedical";

        public const string Status_OIC_Pending_FirstOffer = "Pending-FirstOffer";
        public const string Status_OIC_Pending_ReviewOffer = "Pending-ReviewOffer";

        public const string Status_OIC_Pending_WaitPrognosisOffer = "Pending-WaitPrognosisOffer";
        public const string Status_OIC_Pending_UpdateOffer = "Pending-UpdateOffer";
        /// <summary>
        /// Resolved values are scattered through the list rather than grouped, so the "Resolved-"
        /// prefix is the way to group them.
        /// </summary>
        public const string Status_OIC_Resolved_Completed = "Resolved-Completed";
        public const string Status_OIC_Pending_CompensatorAssignment = "Pending-CompensatorAssignment";
        public const string Status_OIC_Pending_CheckMedical = "Pending-CheckMedical";
        

        //new statuses from cm 12/07/2023
        public const string Status_OIC_Pending_MedAppointment = "Pending-MedAppointment";
        /// <summary>
        /// The OIC statuses from Status_OIC_Pending_MedAppointment onward follow the same
        /// "Pending-"/"Resolved-" pattern as those above.
        /// </summary>
        public const string Status_OIC_Pending_Acknowledgement = "Pending-Acknowledgement";
        public const string Status_OIC_Pending_UpdateOfferFinancial = "Pending-UpdateOfferFinancial";
        public const string Status_OIC_Pending_DecideNewMedical = "Pending-DecideNewMedical";
        public const string Status_OIC_Pending_MedicalReportUpload = "Pending-MedicalReportUpload";
        public const string Status_OIC_Pending_MRPReportReject = "Pending-MRPReportReject";
        public const string Status_OIC_Pending_ChallengeLiability = "Pending-ChallengeLiability";
        public const string Status_OIC_Pending_NVCClaimant = "Pending-NVCClaimant";
        public const string Status_OIC_Pending_NVCResponse = "Pending-NVCResponse";
        public const string Status_OIC_Pending_LiabilityCourtList = "Pending-LiabilityCourtList";
        public const string Status_OIC_Pending_LiabilityListReview = "Pending-LiabilityListReview";
        public const string Status_OIC_Pending_LiabilityListAccept = "Pending-LiabilityListAccept";
        /// <summary>
        /// The court-list statuses come in groups of CourtList, ListReview, ListAccept and
        /// ListAmend, with a matching Resolved-Court value. The groups are Liability, Offer, Fees
        /// and, below, OfferFees.
        /// </summary>
        public const string Status_OIC_Pending_LiabilityListAmend = "Pending-LiabilityListAmend";
        public const string Status_OIC_Resolved_CourtLiability = "Resolved-CourtLiability";
        public const string Status_OIC_Pending_OfferCourtList = "Pending-OfferCourtList";
        public const string Status_OIC_Pending_OfferListReview = "Pending-OfferListReview";
        public const string Status_OIC_Pending_OfferListAccept = "Pending-OfferListAccept";
        public const string Status_OIC_Pending_OfferListAmend = "Pending-OfferListAmend";
        public const string Status_OIC_Resolved_CourtOffer = "Resolved-CourtOffer";
        public const string Status_OIC_Pending_MedicalPartLiable = "Pending-MedicalPartLiable";
        public const string Status_OIC_Pending_MedCausation = "Pending-MedCausation";
        public const string Status_OIC_Pending_MedPartCausation = "Pending-MedPartCausation";
        public const string Status_OIC_Pending_RespondCounter = "Pending-RespondCounter";
        public const string Status_OIC_Pending_RespondCounterFees = "Pending-RespondCounterFees";
        /// <summary>
        /// "Pending-FeesCourtList" does not begin "Pending-OfferFees", but the OfferFees group's
        /// values do contain "Fees". A Contains("Fees") test would match both groups.
        /// </summary>
        public const string Status_OIC_Pending_FeesCourtList = "Pending-FeesCourtList";
        public const string Status_OIC_Pending_FeesListReview = "Pending-FeesListReview";
        public const string Status_OIC_Pending_FeesListAccept = "Pending-FeesListAccept";
        public const string Status_OIC_Pending_FeesListAmend = "Pending-FeesListAmend";
        public const string Status_OIC_Resolved_CourtFees = "Resolved-CourtFees";
        public const string Status_OIC_Pending_Withdrawal = "Pending-Withdrawal";
        public const string Status_OIC_Resolved_Withdrawn = "Resolved-Withdrawn";
        public const string Status_OIC_Resolved_Removed = "Resolved-Removed";
        public const string Status_OIC_Resolved_NonPayment = "Resolved-NonPayment";
        public const string Status_OIC_Pending_NewMedReportReject = "Pending-NewMedReportReject";
        public const string Status_OIC_Pending_ReplaceOffer = "Pending-ReplaceOffer";
        public const string Status_OIC_Pending_ReplaceCounter = "Pending-ReplaceCounter";
        /// <summary>
        /// The value is "Pending-FinalWithdrawn", not a Resolved- value, despite "Withdrawn"; it
        /// differs from Status_OIC_Resolved_Withdrawn only by its prefix.
        /// </summary>
        public const string Status_OIC_Pending_FinalWithdrawn = "Pending-FinalWithdrawn";
        public const string Status_OIC_Pending_UploadOwnMedical = "Pending-UploadOwnMedical";
        public const string Status_OIC_Pending_OfferNVCDecision = "Pending-OfferNVCDecision";
        public const string Status_OIC_Pending_AcknowledgeNewMedical = "Pending-AcknowledgeNewMedical";
        public const string Status_OIC_Pending_FurtherReport = "Pending-FurtherReport";
        public const string Status_OIC_Pending_ClaimantFurtherMedical = "Pending-ClaimantFurtherMedical";
        public const string Status_OIC_Pending_ProceedClaim = "Pending-ProceedClaim";
        public const string Status_OIC_Pending_MedicalAfterCourt = "Pending-MedicalAfterCourt";
        public const string Status_OIC_Pending_FeesOffer = "Pending-FeesOffer";
        public const string Status_OIC_Pending_CausationNoOffer = "Pending-CausationNoOffer";
        public const string Status_OIC_Pending_CausationFinalOffer = "Pending-CausationFinalOffer";
        public const string Status_OIC_Resolved_NoOffer = "Resolved-NoOffer";
        public const string Status_OIC_Resolved_FinalOfferRejected = "Resolved-FinalOfferRejected";
        public const string Status_OIC_Pending_MedicalChallengeRejected = "Pending-MedicalChallengeRejected";
        /// <summary>
        /// The OfferFees court-list group has four pending values and, unlike the other groups, no
        /// Resolved- value of its own in this list.
        /// </summary>
        public const string Status_OIC_Pending_OfferFeesCourtList = "Pending-OfferFeesCourtList";
        public const string Status_OIC_Pending_OfferFeesListReview = "Pending-OfferFeesListReview";
        public const string Status_OIC_Pending_OfferFeesListAccept = "Pending-OfferFeesListAccept";
        public const string Status_OIC_Pending_OfferFeesListAmend = "Pending-OfferFeesListAmend";
        public const string Status_OIC_Pending_DecideFeesOffer = "Pending-DecideFeesOffer";
        public const string Status_OIC_Pending_ReviewFeesOffer = "Pending-ReviewFeesOffer";
        public const string Status_OIC_Resolved_CourtNoDriverAddress = "Resolved-CourtNoDriverAddress";
        public const string Status_OIC_Resolved_DefendantNotLiable = "Resolved-DefendantNotLiable";
        public const string Status_OIC_Pending_DecideNonWhiplash = "Pending-DecideNonWhiplash";
        public const string Status_OIC_Pending_CheckMedicalPartLiable = "Pending-CheckMedicalPartLiable";
        public const string Status_OIC_Pending_ClaimantFurtherMedicalPL = "Pending-ClaimantFurtherMedicalPL";
        public const string Status_OIC_Pending_MedAppointmentPart = "Pending-MedAppointmentPart";
        public const string Status_OIC_Pending_WaitPrognosisMedicalPart = "Pending-WaitPrognosisMedicalPart";

        // DOCUMENT STATUS
        public const string DocStatus_NotSent = "NotSent";
        /// <summary>
        /// Document status values are mixed-case words compared case-sensitively. "Sent" and
        /// "Sending" are distinct, and neither is a prefix of the other in a way that equality
        /// would blur.
        /// </summary>
        public const string DocStatus_Sent = "Sent";
        public const string DocStatus_Sending = "Sending";
        public const string DocStatus_Downloaded = "Downloaded";
        public const string DocStatus_Processed = "Processed";
        public const string DocStatus_Ignored = "Ignored";
        public const string DocStatus_Outbox = "Outbox";
        public const string DocStatus_Failed = "Failed";
        /// <summary>
        /// "ReProcess" has an upper-case P, so "Reprocess" will not match.
        /// </summary>
        public const string DocStatus_ReProcess = "ReProcess";
        public const string DocStatus_Cancelled = "Cancelled";

        // DOCUMENT TYPES
        public const string DocType_Note = "Note";
        /// <summary>
        /// Document types are plain words. The two sub-types below are separate values, not further
        /// types.
        /// </summary>
        public const string DocType_Document = "Document";
        public const string DocType_Attachment = "Attachment";
        /// <summary>
        /// "MedReport" is shorter than the field name, so the stored text differs from the name.
        /// </summary>
        public const string DocSubType_MedicalReport = "MedReport";
        public const string DocSubType_Evidence = "Evidence";

        // LOSSES TYPES
        // CP
        public const char LossesRecType_CP_Claimed = '1';
        /// <summary>
        /// Each losses block has a claimed and an offered code. The twelve codes in this series
        /// ('1','2','C','O','I','F','A','B','J','K','3','4') are all distinct, so one column can
        /// hold any of them without ambiguity.
        /// </summary>
        public const char LossesRecType_CP_Offered = '2';
        // S2
        public const char LossesRecType_S2_Claimed = 'C';
        /// <summary>
        /// 'C' and 'O' here are the same letters as other series (task types, dynamic entities).
        /// Comparisons are only meaningful against a losses record type field.
        /// </summary>
        public const char LossesRecType_S2_Offered = 'O';
        // Interim
        public const char LossesRecType_Interim_Claimed = 'I';
        public const char LossesRecType_Interim_Offered = 'F';
        // Claim
        public const char LossesRecType_Claimed = 'A';
        /// <summary>
        /// 'A'/'B' are the generic claim pair, separate from the portal-specific pairs around them.
        /// </summary>
        public const char LossesRecType_Offered = 'B';
        // JP
        public const char LossesRecType_JP_Claimed = 'J';
        public const char LossesRecType_JP_Offered = 'K';
        // OIC
        public const char LossesRecType_OIC_Claimed = '3';
        /// <summary>
        /// '3' and '4' are digit chars like the CP pair '1'/'2', so they compare as characters, not
        /// integers.
        /// </summary>
        public const char LossesRecType_OIC_Offerred = '4';


        /// <summary>
        /// Loss types are integers, unlike the char record types above. The three values here are
        /// 11, 16 and 12, declared out of numeric order.
        /// </summary>
        public const int LossType_GeneralDamages_PSLA = 11;
        public const int LossType_Tariff = 16;

        public const int LossType_AdditionalDamages = 12;
        // EXIT REASONS
        public const string ExitReason_Stage1CostsNotPaidOnTime = "11";
        /// <summary>
        /// Exit reasons are digit strings "11" to "13". Comparing them as strings means "011" or "
        /// 11" would not match.
        /// </summary>
        public const string ExitReason_InterimPaymentPartialOfferNotAccepted = "12";
        public const string ExitReason_InterimPaymentRequestNotAnswered = "13";

        // USER TYPES
        // System
        public const string User_Master = "9";
        /// <summary>
        /// User type codes are strings mixing digits and letters. The eight values
        /// ("9","8","7","A","2","1","R","N") are all distinct, so one field can hold any of them.
        /// </summary>
        public const string User_Admin = "8";
        public const string User_StaffManagement = "7";
        // Case Management
        public const string User_Administrator = "A";
        /// <summary>
        /// "2" and "1" are strings, not numbers. User_Reporting2 "2" and User_Reporting "R" are
        /// different codes despite their similar names.
        /// </summary>
        public const string User_Reporting2 = "2";
        public const string User_DataEntry = "1";
        public const string User_Reporting = "R";

        public const string User_Normal = "N";

        // PARAMETER TYPES
        public const int Parm_Descriptions = 0;
        /// <summary>
        /// Parameter keys are integers and not contiguous: 23, 24, 29 and 32 are unassigned below
        /// 36, and the list jumps to 50. A loop over a numeric range would meet unnamed keys.
        /// </summary>
        public const int Parm_CaseStatus = 1;
        public const int Parm_TaskStatus = 2;
        public const int Parm_CaseTypes = 3;
        public const int Parm_CaseSubTypes = 4;
        public const int Parm_DefaultOrgIDs = 5;
        public const int Parm_RAPIDDetails = 6;
        public const int Parm_LAADetails = 7;
        public const int Parm_raPID_ExitCodes = 8;
        public const int Parm_raPID_ExtensionCodes = 9;
        public const int Parm_LossType = 10;
        /// <summary>
        /// Parm_ClosedReasons 11 has the same number as LossType_GeneralDamages_PSLA. The two
        /// series are unrelated, so the number alone does not say which is meant.
        /// </summary>
        public const int Parm_ClosedReasons = 11;
        public const int Parm_LastValues = 12;
        public const int Parm_CountiesRegions = 13;
        public const int Parm_MaritalStatus = 14;
        public const int Parm_EthnicOrigin = 15;
        public const int Parm_Disability = 16;
        public const int Parm_CaseSource = 17;
        public const int Parm_Nationality = 18;
        public const int Parm_NetworkDriveSettings = 19;
        public const int Parm_UserCaseField1 = 20;
        public const int Parm_UserCaseField2 = 21;
        public const int Parm_TaskPriority = 22;
        /// <summary>
        /// 25 follows 22 with nothing named at 23 or 24.
        /// </summary>
        public const int Parm_NextChequeNumber = 25;
        public const int Parm_NextInvoiceNumber = 26;
        public const int Parm_InvoiceLineFieldsNotUsed = 27;
        public const int Parm_VATScheme = 28;
        public const int Parm_LAAOutcomeCodes = 30;
        public const int Parm_BillingTypeList = 31;
        public const int Parm_CourtPersonAttending = 33;
        public const int Parm_CourtHearingType = 34;
        public const int Parm_MCStandardFeeCategory = 35;
        public const int Parm_ReferralSource = 36;
        public const int Parm_OnlineLinks = 37;
        public const int Parm_Branches = 50;
        public const int Parm_PartnerOrganisations = 51;


        /// <summary>
        /// The starting-text keys step in hundreds, with the circumstance keys 300 to 307 in one
        /// run. The string codes below reuse these numbers as text.
        /// </summary>
        public const int Parm_DefaultStartingText = 100;
        public const int Parm_Injuries = 200;
        public const int Parm_RTACircumstances = 300;
        public const int Parm_PedestrianAccidentCircumstances = 301;
        public const int Parm_SlipTripCircumstances = 302;
        public const int Parm_AccidentAtWorkCircumstances = 303;
        public const int Parm_AccidentonHolidayCircumstances = 304;
        public const int Parm_MedicalNegligenceCircumstances = 305;
        public const int Parm_CriminalInjuriesCircumstances = 306;
        public const int Parm_OtherAccidentCircumstances = 307;

       
        /// <summary>
        /// These strings equal the decimal text of the integer keys above. For example,
        /// Parm_SlipTripCircumstances.ToString() gives "302", the same as
        /// DefaultStartingText_AccidentCirmstances_SlipTrip, and Parm_Injuries gives "200".
        /// </summary>
        public const string DefaultStartingText_InjuryDetails = "200";
        public const string DefaultStartingText_AccidentCirmstances_RTA = "300";
        public const string DefaultStartingText_AccidentCirmstances_Pedestrian = "301";
        public const string DefaultStartingText_AccidentCirmstances_SlipTrip = "302";
        public const string DefaultStartingText_AccidentCirmstances_Work = "303";
        public const string DefaultStartingText_AccidentCirmstances_Holiday = "304";
        public const string DefaultStartingText_AccidentCirmstances_Medical = "305";
        public const string DefaultStartingText_AccidentCirmstances_Criminal = "306";
        public const string DefaultStartingText_AccidentCirmstances_Other = "307";

        /// <summary>
        /// Each value here is its circumstances counterpart plus 100, in the same order. SlipTrip
        /// is "302" above and "402" here; Other is "307" and "407". No integer parameter key in
        /// this class carries the 400 series.
        /// </summary>
        public const string DefaultStartingText_WhyDefendantResponsible_RTA = "400";
        public const string DefaultStartingText_WhyDefendantResponsible_Pedestrian = "401";
        public const string DefaultStartingText_WhyDefendantResponsible_SlipTrip = "402";
        public const string DefaultStartingText_WhyDefendantResponsible_Work = "403";
        public const string DefaultStartingText_WhyDefendantResponsible_Holiday = "404";
        public const string DefaultStartingText_WhyDefendantResponsible_Medical = "405";
        public const string DefaultStartingText_WhyDefendantResponsible_Criminal = "406";
        public const string DefaultStartingText_WhyDefendantResponsible_Other = "407";

        /// <summary>
        /// The 500 series runs "500" to "505" and, like the 400 series, has no integer twin among
        /// the Parm_ keys.
        /// </summary>
        public const string DefaultStartingText_InterimSettlementPackComments = "500";
        public const string DefaultStartingText_S2SettlementPackComments = "501";
        public const string DefaultStartingText_ClaimPackComments = "502";
        public const string DefaultStartingText_PhysioRecommended = "503";
        public const string DefaultStartingText_PhysioNeeds = "504";
        public const string DefaultStartingText_OICClaimedAdditionalInfo = "505";

        //Equipment
        public const int Parm_Languages = 10001;
        /// <summary>
        /// This block runs from 10001 to 10085 with gaps (10006, 10014, 10022 and others
        /// unassigned). No two keys in it share a value.
        /// </summary>
        public const int Parm_PersonStatus = 10002;
        public const int Parm_ClientStatus = 10003;
        public const int Parm_SectorsList = 10004;
        public const int Parm_SubSectorsList = 10005;
        public const int Parm_JobSourceList = 10007;
        public const int Parm_LastInvoiceNumber = 10008;
        public const int Parm_LastCreditNumberUsed = 10009;
        /// <summary>
        /// 10011 is declared before 10010 (Parm_LastJobNumber), so declaration order does not
        /// follow numeric order here or at 10061/10060.
        /// </summary>
        public const int Parm_ValidationRegEx = 10011;
        public const int Parm_LastJobNumber = 10010;
        public const int Parm_SubjectMatterList = 10012;
        public const int Parm_TypeOfDocumentList = 10013;
        public const int Parm_SaleEntry = 10015;
        public const int Parm_ExpenseEntry = 10016;
        public const int Parm_LastBankStatementImportBatchNumber = 10017;
        public const int Parm_VATPeriodDates = 10018;
        public const int Parm_AutoDailyTasksLastRun = 10019;
        public const int Parm_YourCompanyDetails = 10020;
        public const int Parm_SaleTypeList = 10021;
        public const int Parm_JobStatus = 10023;
        public const int Parm_ExpenseDepartments = 10024;
        public const int Parm_BatchLastRun = 10026;
        public const int Parm_EPOSParms = 10027;
        public const int Parm_CostAnalysisDepts = 10028;
        public const int Parm_PersonSubTypes = 10029;
        public const int Parm_VehicleTypes = 10030;
        public const int Parm_VehicleStatus = 10031;
        public const int Parm_VehiclePurchaseType = 10032;
        public const int Parm_InsurancePolicyType = 10033;
        public const int Parm_TrainingType = 10034;
        public const int Parm_JobSpecList = 10035;
        public const int Parm_ProductCategory = 10036;
        public const int Parm_ProductSubCategory = 10037;
        public const int Parm_EquipmentTypes = 10038;
        public const int Parm_EquipmentStatus = 10039;
        public const int Parm_EquipmentPurchaseType = 10040;
        public const int Parm_CustomerServiceTypes = 10041;
        public const int Parm_CustomerServiceSubTypes = 10042;
        public const int Parm_CustomerServiceStatus = 10043;
        public const int Parm_ReclaimingFuel = 10044;
        public const int Parm_ProfitAndLoss_UserEntries = 10045;
        public const int Parm_ISOCountryCodes = 10046;
        public const int Parm_ISOCurrencyCodes = 10047;
        public const int Parm_ISOLanguageCodes = 10048;
        public const int Parm_LastPurchaseOrderNumber = 10049;
        public const int Parm_TitleList = 10051;
        public const int Parm_BalanceSheet_UserEntries = 10053;
        public const int Parm_LoanAdjustment_UserEntries = 10054;
        public const int Parm_PersonAbsenceTypes = 10055;
        public const int Parm_CommonSectionNames = 10056;
        public const int Parm_CuttingSheetProductCategories = 10057;
        public const int Parm_AbsenceRequestStatus = 10058;
        public const int Parm_BuildingTypes = 10059;
        public const int Parm_FurnishedStatus = 10061;
        public const int Parm_RentFrequencyNOTUSED = 10060;
        public const int Parm_InsuranceTypes = 10062;
        public const int Parm_PropertyStatus = 10064;
        public const int Parm_TenancyTypes = 10067;
        public const int Parm_TenancyStatus = 10068;
        public const int Parm_RoomTypes = 10069;
        public const int Parm_LastWagesImportBatchNumber = 10070;
        public const int Parm_EmployeePortalFTPDetails = 10071;
        public const int Parm_ClientPortalFTPDetails = 10072;
        public const int Parm_WeeklySummaryColumnHeadings = 10073;
        public const int Parm_ReasonForLeaving = 10074;
        public const int Parm_DiscountGroups = 10075;
        public const int Parm_ITSSQLParms = 10076;
        public const int Parm_OrgUserFieldLabels = 10077;
        public const int Parm_LastPayratesUpdateBatchNumber = 10078;
        public const int Parm_3PosSQLParms = 10079;
        public const int Parm_NotRestockingReasons = 10080;
        public const int Parm_HMRCMTD = 10081;
        public const int Parm_SMSMessages = 10082;
        public const int Parm_LastReceiptImportBatchNumber = 10083;
        public const int Parm_BankAccounts = 10084;
        public const int Parm_Tags = 10085;
        /// <summary>
        /// These two are strings, not integer keys, so they cannot be compared with the int
        /// parameter numbers around them. "3POS" begins with a digit.
        /// </summary>
        public const string Parm_EPOS_ITS = "ITS";
        public const string Parm_EPOS_3POS = "3POS";
        /// <summary>
        /// 600 and 9000 sit outside every numbered block here. 9000 is one past the dynamic
        /// code-list range below.
        /// </summary>
        public const int Parm_UserUnits = 600;
        public const int Parm_SystemParameters = 9000;

        /// <summary>
        /// If both ends are included, the range holds 8999 − 8000 + 1 = 1000 keys.
        /// Parm_SystemParameters at 9000 falls just outside it.
        /// </summary>
        public const int Parm_DynamicFieldCodeListsStart = 8000;
        public const int Parm_DynamicFieldCodeListsEnd = 8999;

        /// <summary>
        /// This block runs from 200001 to 200048 with no gaps, so each value appears once.
        /// AdvancedParameterList draws its thirteen entries from here.
        /// </summary>
        public const int Parm_ClientLabel = 200001;
        public const int Parm_CustomCaseFolders = 200002;
        public const int Parm_ClaimHeaders = 200003;
        public const int Parm_ClaimOutcome = 200004;
        public const int Parm_ClaimInstructions = 200005;
        public const int Parm_ClaimPackOfferType1Label = 200006;
        public const int Parm_ClaimPackOfferType2Label = 200007;
        public const int Parm_ClaimPackOfferType1List = 200008;
        public const int Parm_ClaimPackOfferType2List = 200009;
        public const int Parm_ClaimHeaderSubType = 200010;
        public const int Parm_PortalTariffRates = 200011;
        public const int Parm_NoRepairWantedReason = 200012;
        public const int Parm_NoHireCarReason = 200013;
        public const int Parm_OICInjuryList = 200014;
        public const int Parm_OICInjurySubList = 200015;
        public const int Parm_OICLossFeeList = 200016;
        public const int Parm_OICNoteCategory = 200017;
        public const int Parm_OICFileCategory = 200018;
        public const int Parm_OICAPIDetails = 200019;
        public const int Parm_OICWithdrawReasons = 200020;
        public const int Parm_OIC_LastSyncTime = 200021;
        public const int Parm_MiscDefaults = 200022;
        public const int Parm_bEAAPIDetails = 200023;
        public const int Parm_bEAEEBRejectReasons = 200024;
        public const int Parm_CaseTags = 200025;
        public const int Parm_BillingTypeOfWork = 200026;
        public const int Parm_BillingCategory1 = 200027;
        public const int Parm_BillingCategory2 = 200028;
        public const int Parm_SharedCalendars = 200029;
        public const int Parm_StandardTasks = 200030;
        public const int Parm_ClaimTypes = 200031;
        public const int Parm_ClaimSubTypes = 200032;
        public const int Parm_GroundsForDefence = 200033;
        public const int Parm_JudgmentType = 200034;
        public const int Parm_NamedParty = 200035;
        public const int Parm_ExtraordinaryCircumstancesResult = 200036;
        /// <summary>
        /// Keys in this block are matched by number, so the spelling of a field name has no effect
        /// on stored data.
        /// </summary>
        public const int Parm_ReasonableMeasuresRresult = 200037;
        public const int Parm_ReviewTask = 200038;
        public const int Parm_ClaimedCostsTypeOfFee = 200039;
        public const int Parm_ClaimedCostsRate = 200040;
        public const int Parm_SignedInTimeAlerts = 200041;
        public const int Parm_UserTypes = 200042;
        public const int Parm_AzureADDetails = 200043;
        public const int Parm_UserFeeCategory = 200044;
        public const int Parm_ClientFeeCategory = 200045;
        public const int Parm_ReasonNoNI = 200046;
        public const int Parm_CaseRiskCategory = 200047;
        public const int Parm_ClaimOutcomeAutoParms = 200048;
        /// <summary>
        /// These keys equal their field names without "ClaimOutcome_". For example,
        /// ClaimOutcome_InterestCalc holds "InterestCalc". They are compared case-sensitively.
        /// </summary>
        public const string ClaimOutcome_LegalTypeID = "LegalTypeID";
        public const string ClaimOutcome_LegalSubTypeID = "LegalSubTypeID";
        public const string ClaimOutcome_LegalCostsCalc = "LegalCostsCalc";
        public const string ClaimOutcome_DisbursementTypeID = "DisbursementTypeID";
        public const string ClaimOutcome_DisbursementSubTypeID = "DisbursementSubTypeID";
        public const string ClaimOutcome_DisbursementsCalc = "DisbursementsCalc";
        public const string ClaimOutcome_InterestSubTypeID = "InterestSubTypeID";
        public const string ClaimOutcome_InterestTypeID = "InterestTypeID";
        public const string ClaimOutcome_InterestCalc = "InterestCalc";
        public const string ClaimOutcome_ClientInstructionsID = "ClientInstructionsID";
        /// <summary>
        /// These three include the trailing colon in the value, so text built from them, e.g.
        /// ClaimOutcome_FixedLegalCost + "100", already reads "Fixed:100".
        /// </summary>
        public const string ClaimOutcome_FixedLegalCost = "Fixed:";
        public const string ClaimOutcome_RangeBasedLegalCost = "Range:";
        public const string ClaimOutcome_RVGBasedLegalCost = "RVG:";
        /// <summary>
        /// "Counter Claim" contains a space and ends with "Claim", so Contains or EndsWith tests
        /// against ClaimOutcome_Claim also match it; only equality separates the two.
        /// </summary>
        public const string ClaimOutcome_CounterClaim = "Counter Claim";
        public const string ClaimOutcome_Claim = "Claim";

        /// <summary>
        /// Pack types are one-character strings. "D", "J", "K" and "O" are distinct, but the two
        /// offer types "1" and "2" are digit strings.
        /// </summary>
        public const string ClaimPackType_Dynamic = "D";
        public const string ClaimJudgmentPackType = "J";
        /// <summary>
        /// ClaimPackType has the same "J" as ClaimJudgmentPackType, so a stored "J" matches both
        /// fields equally.
        /// </summary>
        public const string ClaimPackType = "J";
        public const string CounterClaimPackType = "K";
        public const string ClaimPackType_OIC = "O";
        public const string ClaimPackOfferType1 = "1";
        public const string ClaimPackOfferType2 = "2";
        /// <summary>
        /// The dynamic entity kinds are chars. The seven letters ('O','T','D','C','J','K','F') are
        /// all distinct within this series.
        /// </summary>
        public const char Dynamic_EntityOrg = 'O';
        public const char Dynamic_EntityPerson = 'T';
        public const char Dynamic_EntityDetails = 'D';
        public const char Dynamic_ClaimPack = 'C';
        public const char Dynamic_Judgment = 'J';
        public const char Dynamic_ClaimedCosts = 'K';
        public const char Dynamic_FixedData = 'F';

        /// <summary>
        /// Friend reasons are exact words compared case-sensitively.
        /// </summary>
        public const string FriendReason_Minor = "Minor";
        public const string FriendReason_Patient = "Patient";
        public const string FriendReason_Other = "Other";

        /// <summary>
        /// The active status shares the text "Active" with Status_Active further down, so a value
        /// alone does not show which list it came from.
        /// </summary>
        public const string OrgTPStatus_Active = "Active";
        public const string OrgTPStatus_Inactive = "Inactive";
        public const string OrgTPStatus_Archived = "Archived";

        /// <summary>
        /// The two portal protocols are upper-case codes; "ELPL" is a single code, not two.
        /// </summary>
        public const string ClaimPortal_Protocol_RTA = "RTA";
        public const string ClaimPortal_Protocol_ELPL = "ELPL";

        /// <summary>
        /// 4194304 is 4 × 1048576 and the case-wide limit is five times it (20971520). This is
        /// integer arithmetic, so sizes compared against it should be whole numbers of the same
        /// unit.
        /// </summary>
        public const int ClaimPortal_FileSizeLimit = 4194304;
        public const int ClaimPortal_CaseFilesSizeLimit = 20971520;

        /// <summary>
        /// 31457280 is 30 × 1048576, and the case limit 314572800 is ten times it. Both fit well
        /// within int's range of about 2.1 billion.
        /// </summary>
        public const int OICPortal_FileSizeLimit = 31457280;
        public const int OICPortal_CaseFilesSizeLimit = 314572800;

        /// <summary>
        /// Contains a space between the words, so exact comparison needs "Bad Token", not
        /// "BadToken".
        /// </summary>
        public const string BadToken = "Bad Token";

        public const string SMSType_MOTReminder = "MOTReminder";
        public const string SMSProvider_Clockwork = "Clockwork";
        /// <summary>
        /// The value is "DynMark" with a capital M. Default string equality is case-sensitive, so
        /// "Dynmark" would not match.
        /// </summary>
        public const string SMSProvider_Dynmark = "DynMark";

        /// <summary>
        /// Stored in lower case, unlike the other provider names.
        /// </summary>
        public const string SMSProvider_dotdigital = "dotdigital";

        /// <summary>
        /// The field name ends in ID but the value is the word "Jurisdiction".
        /// </summary>
        public const string System_JurisdictionID = "Jurisdiction";

        //======================

        public const char Entry_SpecialAdj = 'X';
        /// <summary>
        /// Normal is a single space character, not an empty or default value. default(char) is
        /// '\0', so an unset char field does not equal Entry_Normal.
        /// </summary>
        public const char Entry_Normal = ' ';

        /// <summary>
        /// Entry modes are capitalised words compared as exact strings.
        /// </summary>
        public const string Entry_BatchMode = "Batch";
        public const string Entry_ImportMode = "Import";
        public const string Entry_SingleMode = "Single";

        //========================
        //Money in By
        public const string Entry_BatchEntry_Cash = "Cash";
        /// <summary>
        /// "Cash", "Cheque" and "Card" are also the values of the matching Trans_Sub_ fields below,
        /// so those pairs compare equal.
        /// </summary>
        public const string Entry_BatchEntry_Cheque = "Cheque";
        public const string Entry_BatchEntry_Card = "Card";
        public const string Entry_BatchEntry_Sales = "Sales";


        //========================
        public const char PaymentStatus_InProgress = 'I';
        /// <summary>
        /// Payment statuses are distinct letters. Part-paid uses 'D' because 'P' is taken by Paid.
        /// </summary>
        public const char PaymentStatus_Paid = 'P';
        public const char PaymentStatus_PartPaid = 'D';
        public const char PaymentStatus_WrittenOff = 'W';
        public const char PaymentStatus_AwaitingInvoice = 'A';
        public const char PaymentStatus_Outstanding = 'O';


        //=====
        public const string CriminalBillingStage_Investigation = "INV";
        /// <summary>
        /// Criminal billing stages are three-letter codes.
        /// </summary>
        public const string CriminalBillingStage_Proceedings = "PRO";
        public const string CriminalBillingStage_PrisonLaw = "PRI";
        public const string CriminalBillingStage_Appeal = "APP";

        /// <summary>
        /// "PROD" begins with CriminalBillingStage_Proceedings' "PRO", so a StartsWith("PRO") test
        /// would match this outcome code as well as the stage.
        /// </summary>
        public const string CriminalOutcomeCode_CourtDuty = "PROD";
        // CASE TAGS
        public const string CaseTypeTag_AddressMandatory = "AddressMandatory";
        /// <summary>
        /// Two tags, ClosureUser: and CloseForm:, include a trailing colon in their value, while
        /// the other tags here do not.
        /// </summary>
        public const string CaseTypeTag_ClosureUser = "ClosureUser:";
        public const string CaseTypeTag_CloseForm = "CloseForm:";
        public const string CaseTypeTag_BillingCategoryMandatory = "BillingCategoryMandatory";
        public const string CaseTypeTag_BillingWorkTypeMandatory = "BillingWorkTypeMandatory";
        public const string CaseTypeTag_CaseSourceMandatory = "CaseSourceMandatory";
        public const string CaseTypeTag_BillingFeeDateRanges = "BillingFeeDateRanges";
        public const string CaseTypeTag_TitleMandatory = "TitleMandatory";
        public const string CaseTypeTag_ClaimOutcomeAutoAddLegalCosts = "ClaimOutcomeAutoAddLegalCosts";
        public const string CaseTypeTag_ClaimOutcomeAutoAddInterest = "ClaimOutcomeAutoAddInterest";
        /// <summary>
        /// The two fixed-fee status tags differ only in the last character, "N" or "Y". Both begin
        /// "FixedFee=".
        /// </summary>
        public const string CaseStatusTag_FixedFeeN = "FixedFee=N";
        public const string CaseStatusTag_FixedFeeY = "FixedFee=Y";

        public const char ClaimPortal_ReferralSource_RegulatedCMC = 'R';
        /// <summary>
        /// Referral sources are single chars. The eight letters R, E, P, A, F, W, O and N are all
        /// distinct.
        /// </summary>
        public const char ClaimPortal_ReferralSource_ExistingClient = 'E';
        public const char ClaimPortal_ReferralSource_PrivateClient = 'P';
        public const char ClaimPortal_ReferralSource_Advertising = 'A';
        public const char ClaimPortal_ReferralSource_FirmsWebsite = 'F';
        public const char ClaimPortal_ReferralSource_OtherWebsite = 'W';
        public const char ClaimPortal_ReferralSource_OtherSources = 'O';
        public const char ClaimPortal_ReferralSource_PreferNotToSay = 'N';



        // Payment Method

        //=================
        public const string Pay_BACS = "B - BACS";
        /// <summary>
        /// Each value is a letter, " - ", then a label. The first character is different for each
        /// of the ten methods, e.g. Pay_Cheque starts with 'Q' and Pay_DirectDebit with 'I'.
        /// </summary>
        public const string Pay_Cash = "C - Cash";
        public const string Pay_CreditCard = "D - Credit Card";
        public const string Pay_DebitCard = "E - Debit Card";
        public const string Pay_Other = "O - Other";
        public const string Pay_Cheque = "Q - Cheque";
        public const string Pay_Coupon = "U - Coupon";
        public const string Pay_DirectDebit = "I - Direct Debit";
        public const string Pay_StandingOrder = "S - Standing Order";
        public const string Pay_BankPayment = "Y - Bank Payment";

        // Transaction Types
        public const string Trans_Sale = "Sale";
        /// <summary>
        /// Transaction types are words. The sub-types share their text with the Entry_BatchEntry_
        /// money-in values for Cash, Cheque and Card.
        /// </summary>
        public const string Trans_Purchase = "Purchase";
        public const string Trans_Sub_Cash = "Cash";
        public const string Trans_Sub_Cheque = "Cheque";
        public const string Trans_Sub_Card = "Card";
        public const string Trans_Sub_Account = "Account";

        /// <summary>
        /// The date-range kinds run 0 to 7 with no gaps. 0 stands for all kinds together, so a
        /// filter using it should not test for one kind.
        /// </summary>
        public const int Parm_DateRanges_All = 0; // ALL
        public const int Parm_DateRanges_OffenceCodes = 1;
        public const int Parm_DateRanges_ClaimStage = 2;
        public const int Parm_DateRanges_OutcomeCodes = 3;
        public const int Parm_DateRanges_LAAFeeCategories = 4;
        public const int Parm_DateRanges_LAAFeeSetsAndLimits = 5;
        public const int Parm_DateRanges_LAAPSSchemeFees = 6;
        public const int Parm_DateRanges_RVGFees = 7;
        /// <summary>
        /// LAA fee categories are one-letter strings "N", "Y" and "A". "N" and "Y" are the same
        /// letters that User_Normal and CaseStatusTag suffixes use elsewhere.
        /// </summary>
        public const string LAAFeeCategory_NotArmedForces = "N";
        public const string LAAFeeCategory_ArmedForcesOnly = "Y";
        public const string LAAFeeCategory_ForAll = "A";

        /// <summary>
        /// The only flag value here is 'M'. Any other char, including default(char), is not equal
        /// to it.
        /// </summary>
        public const char Flag_Marked = 'M';

        // CASE SUB-TYPES
        /*  PERSONAL INJURY - EMPLOYERS' LIABILITY - ACCIDENT  'DA'
             PERSONAL INJURY - EMPLOYERS' LIABILITY - DISEASE   'DB'
             CRIME - CRIME 'CA'
             CRIME - EXTRADITION 'CB'
         */

        // VAT TYPES
        public const string VAT_Scheme_Standard = "Standard";
        /// <summary>
        /// Scheme names are exact strings. VAT_Scheme_Standard holds "Standard", the same text as
        /// the rate label VAT_Standard below, so the field in use decides whether "Standard" means
        /// a scheme or a rate.
        /// </summary>
        public const string VAT_Scheme_Cash = "Cash";
        public const string VAT_Scheme_FlatRate_Basic = "FlatRateBasicTurnover";
        public const string VAT_Scheme_FlatRate_Cash = "FlatRateCashTurnover";
        /// <summary>
        /// Rate labels include phrases with spaces, such as "EC Zero Rated" and "Previous Standard
        /// Rate", that must match exactly.
        /// </summary>
        public const string VAT_Standard = "Standard";
        public const string VAT_Reduced = "Reduced";
        public const string VAT_Zero = "Zero";
        public const string VAT_Exempt = "Exempt";
        public const string VAT_EC = "EC Zero Rated";
        public const string VAT_StandardOld = "Previous Standard Rate";
        public const string VAT_ReducedOld = "Previous Reduced Rate";
        /// <summary>
        /// The seven index values run 0 to 6 in the same order as the seven rate labels above,
        /// matched by name. VAT_Exempt pairs with 3 and VAT_ReducedOld with 6.
        /// </summary>
        public const int VAT_Standard_Index = 0;
        public const int VAT_Reduced_Index = 1;
        public const int VAT_Zero_Index = 2;
        public const int VAT_Exempt_Index = 3;
        public const int VAT_EC_Index = 4;
        public const int VAT_StandardOld_Index = 5;
        public const int VAT_ReducedOld_Index = 6;
        /// <summary>
        /// Fuel reclaim options are exact words. "None" is a real value here, distinct from a null
        /// or empty string.
        /// </summary>
        public const string VATClaimFuel_All = "All";
        public const string VATClaimFuel_FuelScale = "FuelScale";
        public const string VATClaimFuel_Business = "Business";
        public const string VATClaimFuel_None = "None";

        // EVENT VALUES
        public const char Event_Automatic = 'A';
        /// <summary>
        /// The Event_ letters, including Event_FinancialTransaction 'B' and Event_Audit 'U'
        /// declared after the EventType_ block, are twelve distinct chars.
        /// </summary>
        public const char Event_Manual = 'M';
        public const char Event_VATExpenseEntry = 'V';
        public const char Event_Job = 'J';
        public const char Event_PurchaseOrder = 'P';
        public const char Event_CreditNote = 'C';
        public const char Event_System = 'S';
        public const char Event_Invoice = 'I';
        public const char Event_Quotation = 'Q';
        public const char Event_Contract = 'X';

        /// <summary>
        /// Event types reuse some letters from the Event_ series ('C', 'P'), so an event and its
        /// type must be held in separate fields.
        /// </summary>
        public const char EventType_Org = 'O';
        public const char EventType_ThirdParty = 'T';
        public const char EventType_CustomerService = 'C';
        public const char EventType_Equipment = 'E';
        public const char EventType_Property = 'P';
        public const char EventType_Correspondance = 'L';

        /// <summary>
        /// These two belong to the Event_ series despite their position after EventType_, and
        /// neither repeats an Event_ letter.
        /// </summary>
        public const char Event_FinancialTransaction = 'B';
        public const char Event_Audit = 'U';

        // TASKS
        public const string Task_MOTDue = "MOT Due";
        /// <summary>
        /// Task names are display-style phrases with spaces, compared as exact text.
        /// </summary>
        public const string Task_VEDDue = "Vehicle Exise Duty Due";
        public const string Task_InsuranceDue = "Vehicle Insurance Renewal Due";
        public const string Task_TestingDue = "Testing Due";
        public const string Task_TrainingExpiry = "Training Expiring";
        public const string Task_InvoiceDue = "Invoice Due";
        public const string Task_InspectionDue = "Inspection Due";

        /// <summary>
        /// The eleven job type letters are distinct. 'C' and 'X' are shared with Event_CreditNote
        /// and Event_Contract, but in a different series.
        /// </summary>
        public const char JobType_VATEntry = 'V';
        public const char JobType_MemoEntry = 'M';
        public const char JobType_Quotation = 'Q';
        public const char JobType_Translation = 'T';
        public const char JobType_Interpretation = 'I';
        public const char JobType_GraphicDesign = 'G';
        public const char JobType_ProfessionalServices = 'P';
        public const char JobType_CreditNote = 'C';
        public const char JobType_Contract = 'X';
        public const char JobType_Job = 'J';
        public const char JobType_Booking = 'B';

        // Clients/Suppliers/Third Parties
        public const string Org_ThirdParty = "ThirdParty";
        /// <summary>
        /// Organisation kinds are single words; "Tenant" sits with client, supplier and third party
        /// in one series.
        /// </summary>
        public const string Org_Client = "Client";
        public const string Org_Supplier = "Supplier";
        public const string Org_Tenant = "Tenant";
        /// <summary>
        /// Status_Pending "Pending" is a prefix of every OIC "Pending-" status, so
        /// StartsWith(Status_Pending) would match all of those too.
        /// </summary>
        public const string Status_Active = "Active";
        public const string Status_All = "All";
        public const string Status_Pending = "Pending";
        public const string Status_Rejected = "Rejected";


        // People
        public const string Person_Staff = "Staff";
        /// <summary>
        /// Person kinds are single words without spaces, including "NextOfKin".
        /// </summary>
        public const string Person_Applicant = "Applicant";
        public const string Person_NextOfKin = "NextOfKin";
        public const string Person_Landlord = "Landlord";

        /// <summary>
        /// 'O' and 'P' also appear in many other char series; here they only split organisation
        /// from person.
        /// </summary>
        public const char ClientSupplierType_Org = 'O';
        public const char ClientSupplierType_Person = 'P';

        /// <summary>
        /// Expense and cost-centre names contain spaces and are compared as exact text.
        /// "BankCredit" has no space.
        /// </summary>
        public const string Expense_CarLease = "Car Lease";
        public const string Expense_CarFuel = "Car Fuel";
        public const string Expense_MotoringExpenses = "Motoring Expenses";
        public const string Expense_GoodsForResale = "Goods For Resale";
        public const string CostCentre_DeliveryCharges = "Delivery Charges";
        public const string CostCentre_Sundries = "Sundries";
        public const string MemoEntry_BankCredit = "BankCredit";

        /// <summary>
        /// Job detail statuses are digit strings "1" to "4", so a numeric comparison needs a
        /// conversion first.
        /// </summary>
        public const string JobDetail_Status_New = "1";
        public const string JobDetail_Status_InProgress = "2";
        public const string JobDetail_Status_ReturnedFromTranslator = "3";
        public const string JobDetail_Status_SentToClient = "4";

        public const char DefaultTemplateType = '1'; // Invoice, Quote, Statement of Work

        /// <summary>
        /// Purchase order statuses are the chars '1', '8' and '9', not contiguous. The type
        /// Standard also uses '1'.
        /// </summary>
        public const char PurchaseOrderStatus_Active = '1';
        public const char PurchaseOrderStatus_Cancelled = '8';
        public const char PurchaseOrderStatus_Complete = '9';
        public const char PurchaseOrderType_Standard = '1';

        /// <summary>
        /// These two are strings, while the statuses above are chars of the same name family. A
        /// char cannot be compared directly with them without conversion.
        /// </summary>
        public const string PurchaseOrderStatus_Ordered = "Ordered";
        public const string PurchaseOrderStatus_Received = "Received";

        // DASHBOARD
        public const string Dashboard_lnkAwaitingInvoice_InProgress = "InProgress";
        /// <summary>
        /// "InProgressAwaitingInvoice" is exactly Dashboard_lnkAwaitingInvoice_InProgress +
        /// Dashboard_lnkAwaitingInvoice_AwaitingInvoice, so tests using Contains on either part
        /// also match the combined value.
        /// </summary>
        public const string Dashboard_lnkAwaitingInvoice_AwaitingInvoice = "AwaitingInvoice";
        public const string Dashboard_lnkAwaitingInvoice_InProgressAwaitingInvoice = "InProgressAwaitingInvoice";
        public const string Dashboard_lnkAwaitingInvoice_NotFullyPaid = "NotFullyPaid";

        /// <summary>
        /// Request statuses are four distinct letters.
        /// </summary>
        public const char RequestStatus_Pending = 'P';
        public const char RequestStatus_Rejected = 'R';
        public const char RequestStatus_Approved = 'A';
        public const char RequestStatus_Checked = 'C';

        // PROFIT AND LOSS MAINTENANCE
        public const string Parm_ProfitAndLoss_Turnover = "PLSECTION1";
        /// <summary>
        /// The five numbered sections are "PLSECTION1" to "PLSECTION5". They all share the prefix
        /// "PLSECTION", so a prefix test picks out sections from the fixed entries below.
        /// </summary>
        public const string Parm_ProfitAndLoss_CostOfSales = "PLSECTION2";
        public const string Parm_ProfitAndLoss_AdmininstrativeExpenses = "PLSECTION3";
        public const string Parm_ProfitAndLoss_OtherIncome = "PLSECTION4";
        public const string Parm_ProfitAndLoss_OtherExpenses = "PLSECTION5";
        public const string Parm_ProfitAndLoss_Taxation = "PLTAXATION";
        public const string Parm_ProfitAndLoss_Dividends = "PLDIVIDEND";
        public const string Parm_ProfitAndLoss_OpeningStock = "PLOPSTOCK";
        public const string Parm_ProfitAndLoss_ClosingStock = "PLCLSTOCK";

        // ORGS AND PERSON SYSTEM IDS
        public const string DB_Sales_Client = "SALES  001";
        /// <summary>
        /// The system IDs are all ten characters long. "SALES  001" has two internal spaces and
        /// "PAYE   001" and the HMRC IDs three, so the padding is part of the value and must be
        /// kept when comparing.
        /// </summary>
        public const string DB_Org_Unknown = "UNKNOWN001";
        public const string DB_PAYE_Client = "PAYE   001";
        public const string DB_HMRC_VAT_Payment_Supppier = "HMRC   001";
        public const string DB_HMRC_VAT_Repayment_Client = "HMRC   002";
        /// <summary>
        /// These are department and total labels with spaces and a slash, matched as exact text.
        /// </summary>
        public const string DB_Department_TotalSales = "Total Sales";
        public const string DB_TotalMonthlySales = "Total Monthly Sales";
        public const string DB_ChequeAccountSales = "Cheque/Account Sales";
        public const string DB_CouponSales = "Coupon Sales";
        public const string DB_CashSales = "Cash Sales";
        public const string DB_CardSales = "Card Sales";
        public const string DB_Retail_Sales = "Retail Sales";
        public const char DB_Retail_Sales_Type = 'S';

        // APPOINTMENT TYPES
        public const string Appointment_Delivery = "Delivery";
        /// <summary>
        /// Appointment types are short words. The vehicle ones use "MOT", "VED" and "Insurance"
        /// rather than the longer task names above.
        /// </summary>
        public const string Appointment_Billing = "Billing";
        public const string Appointment_Payment = "Payment";
        public const string Appointment_Inspection = "Inspection";
        public const string Appointment_Equipment = "Equipment";
        public const string Appointment_VehicleMOT = "MOT";
        public const string Appointment_VehicleVED = "VED";
        public const string Appointment_VehicleInsurance = "Insurance";
        public const string Appointment_Testing = "Testing";
        public const string Appointment_Training = "Training";
        public const string Appointment_User = "User";
        public const string Appointment_Shared = "Shared";
        public const string Appointment_Absence = "Absence";

        // SUB TYPES
        public const string SubType_Job = "Job";
        /// <summary>
        /// Sub-type labels are capitalised single words.
        /// </summary>
        public const string SubType_Case = "Case";
        public const string SubType_Task = "Task";
        public const string SubType_Quote = "Quote";

        // HMRC VAT MTD
        public const string HMRC_testscenario_QUARTERLY_NONE_MET = "QUARTERLY_NONE_MET";
        /// <summary>
        /// Each scenario value equals its field name without "HMRC_testscenario_", in upper case
        /// with underscores.
        /// </summary>
        public const string HMRC_testscenario_QUARTERLY_ONE_MET = "QUARTERLY_ONE_MET";
        public const string HMRC_testscenario_QUARTERLY_TWO_MET = "QUARTERLY_TWO_MET";
        public const string HMRC_testscenario_QUARTERLY_THREE_MET = "QUARTERLY_THREE_MET";
        public const string HMRC_testscenario_QUARTERLY_FOUR_MET = "QUARTERLY_FOUR_MET";
        public const string HMRC_testscenario_MONTHLY_NONE_MET = "MONTHLY_NONE_MET";
        public const string HMRC_testscenario_MONTHLY_ONE_MET = "MONTHLY_ONE_MET";
        public const string HMRC_testscenario_MONTHLY_TWO_MET = "MONTHLY_TWO_MET";
        public const string HMRC_testscenario_MONTHLY_THREE_MET = "MONTHLY_THREE_MET";
        public const string HMRC_testscenario_VRN_INVALID = "VRN_INVALID";
        public const string HMRC_testscenario_INVALID_PERIODKEY = "INVALID_PERIODKEY";
        public const string HMRC_testscenario_INVALID_PAYLOAD = "INVALID_PAYLOAD";
        public const string HMRC_testscenario_DUPLICATE_SUBMISSION = "DUPLICATE_SUBMISSION";
        public const string HMRC_testscenario_DATE_RANGE_TOO_LARGE = "DATE_RANGE_TOO_LARGE";
        public const string HMRC_testscenario_NOT_FOUND = "NOT_FOUND";
        public const string HMRC_testscenario_SINGLE_LIABILITY = "SINGLE_LIABILITY";
        public const string HMRC_testscenario_MULTIPLE_LIABILITIES = "MULTIPLE_LIABILITIES";
        public const string HMRC_testscenario_SINGLE_PAYMENT = "SINGLE_PAYMENT";
        public const string HMRC_testscenario_MULTIPLE_PAYMENTS = "MULTIPLE_PAYMENTS";

        /// <summary>
        /// The VAT period status is 'O' or 'F'.
        /// </summary>
        public const char HMRC_VATStatus_Open = 'O';
        public const char HMRC_VATStatus_Fulfilled = 'F';

        // ImportExport Types
        public const string BankStatementFormat_NatWestBusinessBanking = "NatWest Business Banking";
        /// <summary>
        /// Bank statement format names contain spaces and are matched as exact text, spelling
        /// included.
        /// </summary>
        public const string BankStatementFormat_NatWestCorporateBanking = "NatWest Corporate Banking";
        public const string BankStatementFormat_Barclays = "Barclays";
        public const string BankStatementFormat_LLoydsTSB = "Lloyds TSB";
        public const string BankStatementFormat_HSBCBusinessBanking = "HSBC Business Banking";
        public const string BankStatementFormat_Generic1 = "Gereric Format 1";
        public const string BankStatementFormat_Starling = "Starling";

        // Import
        public const string PayrollImportFormat_Sage = "Sage";
        /// <summary>
        /// Payroll import formats are single words compared case-sensitively.
        /// </summary>
        public const string PayrollImportFormat_Brightpay = "Brightpay";

        // Profit and Loss
        public const string PLReportFormat_Partnership = "Partnership";
        /// <summary>
        /// The limited company format contains a space.
        /// </summary>
        public const string PLReportFormat_LimitedCompany = "Limited Company";
        //====================
        public const char Section_DeliveryAddress = 'D';
        /// <summary>
        /// Section kinds are 'D' and 'M'.
        /// </summary>
        public const char Section_Measurement = 'M';

        // Rota Section
        public const char Rota_WeeKType_FortnightlyOdd = 'O';
        /// <summary>
        /// Fortnightly weeks are split into odd and even, with 'W' for every week. Schedule_Weekly
        /// below also uses 'W'.
        /// </summary>
        public const char Rota_WeeKType_FortnightlyEven = 'E';
        public const char Rota_WeeKType_Weekly = 'W';

        // schedules
        public const char Schedule_Weekly = 'W';
        /// <summary>
        /// 'F' here means fortnightly. Timesheet_FixedHours also uses 'F' in a different series.
        /// </summary>
        public const char Schedule_Fortnightly = 'F';

        // timesheets
        public const char Timesheet_FixedHours = 'F';
        /// <summary>
        /// Timesheet entry kinds are 'F', 'E' and 'A'.
        /// </summary>
        public const char Timesheet_ExtraHours = 'E';
        public const char Timesheet_Absence = 'A';

        // timesheetstatus
        public const int Timesheet_Status_New = 1;
        /// <summary>
        /// Timesheet statuses are 1, 4, 5, 6, 7 and 8, with 2 and 3 unassigned, so they are labels
        /// rather than a dense range.
        /// </summary>
        public const int Timesheet_Status_ManuallyUnlocked = 4;
        public const int Timesheet_Status_Locked = 5;
        public const int Timesheet_Status_ManuallyLocked = 6;
        public const int Timesheet_Status_ExtractedForPayroll = 7;
        public const int Timesheet_Status_Paid = 8;

        /// <summary>
        /// Pay rates are all three-character codes: STD and OT1 to OT4.
        /// </summary>
        public const string PayRate_Standard = "STD";
        public const string PayRate_OT1 = "OT1";
        public const string PayRate_OT2 = "OT2";
        public const string PayRate_OT3 = "OT3";
        public const string PayRate_OT4 = "OT4";

        public const string EmailTemplate_Standard = "Standard";
        /// <summary>
        /// Template names are shortened forms ("AppAccept", "AppReject"), different from the saved
        /// report IDs for the same emails.
        /// </summary>
        public const string EmailTemplate_ApplicationAccept = "AppAccept";
        public const string EmailTemplate_ApplicationReject = "AppReject";

        // IMAGES
        public const string ImageType_Property = "P";
        /// <summary>
        /// Image types are one-letter strings, not chars, so they compare with string equality.
        /// </summary>
        public const string ImageType_Room = "R";
        public const string ImageType_Tenancy = "T";
        public const string ImageType_Inventory = "I";
        public const string ImageType_CustomerService = "C";

        // Error Types
        public const int ErrorType_None = 0;
        /// <summary>
        /// Error types run 0 to 3, with 0 for no error.
        /// </summary>
        public const int ErrorType_Error = 1;
        public const int ErrorType_Info = 2;
        public const int ErrorType_Warning = 3;

        // RegEx ImportTypes
        public const string RegExImportType_Remove = "Remove";
        /// <summary>
        /// Import types are exact words.
        /// </summary>
        public const string RegExImportType_OrgMatch = "OrgMatch";

        /// <summary>
        /// Most values equal their field name without "FunctionAccess_".
        /// </summary>
        public const string FunctionAccess_AddFinancialTransactions = "AddFinancialTransactions";
        public const string FunctionAccess_MaintainLetters = "MaintainLetters";
        /// <summary>
        /// The value adds "View": FunctionAccess_Dashboards holds "ViewDashboards" and
        /// FunctionAccess_beADashboards holds "ViewbeADashboards".
        /// </summary>
        public const string FunctionAccess_Dashboards = "ViewDashboards";
        public const string FunctionAccess_beADashboards = "ViewbeADashboards";
        public const string FunctionAccess_LAABilling = "LAABilling";
        public const string FunctionAccess_MaintainParameters = "MaintainParameters";
        public const string FunctionAccess_MaintainUsers = "MaintainUsers";
        public const string FunctionAccess_MaintainStatusList = "MaintainStatusList";
        public const string FunctionAccess_ImportExportData = "ImportExportData";
        public const string FunctionAccess_MaintainDynamicData = "MaintainDynamicData";
        public const string FunctionAccess_MaintainCustomDates = "MaintainCustomDates";
        public const string FunctionAccess_CaseTools = "CaseTools";
        public const string FunctionAccess_ViewAnalysisReports = "ViewAnalysisReports";
        public const string FunctionAccess_ViewBillingReports = "ViewBillingReports";
        public const string FunctionAccess_ViewFinancialReports = "ViewFinancialReports";
        public const string FunctionAccess_ViewReferrerReport = "ViewReferrerReport";
        public const string FunctionAccess_MaintainAdvancedParameters = "MaintainAdvancedParameters";
        public const string FunctionAccess_ProcessIncomingDocs = "ProcessIncomingDocs";
        public const string FunctionAccess_BetaFeature1 = "BetaFeature1";
        public const string FunctionAccess_BetaFeature2 = "BetaFeature2";
        public const string FunctionAccess_BetaFeature3 = "BetaFeature3";

        // User Access
        public const string UserAccess_Full = "F";
        /// <summary>
        /// Access levels are one-letter strings "F", "R" and "N".
        /// </summary>
        public const string UserAccess_ReadOnly = "R";
        public const string UserAccess_None = "N";

        // Notification Types
        public const char Notification_User = 'U';
        /// <summary>
        /// Notifications are either 'U' or 'B'.
        /// </summary>
        public const char Notification_Broadcast = 'B';

        // Saved Report Ids
        public const string SavedReport_EmailFooter = "EMFT";
        /// <summary>
        /// Saved report IDs are short upper-case codes of two to five characters. "INV" here equals
        /// CriminalBillingStage_Investigation's text.
        /// </summary>
        public const string SavedReport_SMSFooter = "SMSFT";
        public const string SavedReport_ApplicationAcceptEmail = "APAE";
        public const string SavedReport_ApplicationRejectEmail = "APRE";
        public const string SavedReport_Invoice = "INV";
        public const string SavedReport_AccountStatement = "STMT";
        public const string SavedReport_PurchaseOrder = "PO";
        public const string SavedReport_Quotation = "QUO";
        public const string SavedReport_RequestPO = "RPO";
        public const string SavedReport_StatementOfWorks = "SOW";
        public const string SavedReport_CreditNote = "CRN";
        public const string SavedReport_ExpenseAnalysis1 = "EXA1";
        public const string SavedReport_IncomeAnalysis1 = "INCA1";
        public const string SavedReport_ProductSalesAnalysis1 = "PRDA1";

        // Reviews
        public const string FEReviewTask_Type = "R";
        /// <summary>
        /// These review types are one-letter strings, while the matching task types
        /// TaskType_FEReview, TaskType_SupervsisorReview and TaskType_OtherReview are chars 'R',
        /// 'S' and 'O'. Comparing a char with these strings needs a conversion first.
        /// </summary>
        public const string SupervisorReviewTask_Type = "S";
        public const string OtherReviewTask_Type = "O";


        /// <summary>
        /// The public constructor does nothing; an instance carries no state, because every other
        /// member is const or static.
        /// </summary>
        public MyEnums()
        {
        }

    }
}
