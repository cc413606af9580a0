/*
 * Typed wrapper over the OIC claims routes. Every service method builds a fresh baseApiCaller from
 * the base URL and token passed in, issues one Get or Post to a fixed /claims/api path, and
 * returns the result typed as the matching Responses class. OICAPI has no fields, so nothing is
 * shared between calls and no set-up order is needed on this side; the caller supplies the URL and
 * token on each call. GET methods put their arguments into the path or query with string.Format,
 * and POST methods hand the request object to Post unchanged. CreateTestClaim only builds a sample
 * submitClaimRequest in memory and sends nothing.
 */
using System;
using RestSharp;
using SOLMELIN.OIC.Requests;
using SOLMELIN.OIC.Responses;
using NorteVo.baseAPI;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace SOLMELIN.OIC
{
    public class OICAPI
    {
        /// <summary>
        /// GETs the message list for one claim; claimID is placed in the query as given, with no
        /// encoding, so "123" produces the path /claims/api/messages?claimID=123.
        /// </summary>
        public messagesResponse getMessageList(string OICBase_URL, string token, string claimID)
        {

           
            try
            {
                // The third constructor argument is null in every method here, and the caller
                // object lives for this one request only.
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                // string.Format writes a null argument as empty text, so a null claimID still
                // sends ?claimID= with no value.
                messagesResponse ret = caller.Get<messagesResponse>(string.Format("/claims/api/messages?claimID={0}", claimID));
                return ret;
            }
            catch (Exception ex)
            {
                // Rethrows the same exception object, so the caller receives whatever type Get
                // threw.
                throw ex;
            }
        }

        /// <summary>
        /// GETs one message with messageID as a path segment: "M1" gives /claims/api/messages/M1.
        /// </summary>
        public messageResponse getMessage(string OICBase_URL, string token, string messageID)
        {
            try
            {
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                // A null messageID formats as empty text, giving /claims/api/messages/ with a
                // trailing slash.
                messageResponse ret = caller.Get<messageResponse>(string.Format("/claims/api/messages/{0}", messageID));
                return ret;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// POSTs a new message; newMessage goes to Post unchanged, and the reply holds only an
        /// ActionStatus string with no message identifier.
        /// </summary>
        public actionStatusResponse submitMessage(string OICBase_URL, string token, messagesRequest newMessage)
        {
            try
            {
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                actionStatusResponse ret = caller.Post<actionStatusResponse>("/claims/api/messages", newMessage);
                return ret;
            }
            catch (BaseAPICallerException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// GETs attachment details for one claim through the claimID query parameter, in the same
        /// way as getMessageList.
        /// </summary>
        public attachmentsResponse getAttachmentList(string OICBase_URL, string token, string claimID)
        {
            try
            {
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                // As with messages, a null claimID yields claimID= with an empty value.
                attachmentsResponse ret = caller.Get<attachmentsResponse>(string.Format("/claims/api/attachments?claimID={0}", claimID));
                return ret;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// GETs one attachment with attachmentID as a path segment; the attachmentResponse type
        /// decides which fields are read from the reply.
        /// </summary>
        public attachmentResponse getAttachment(string OICBase_URL, string token, string attachmentID)
        {
            try
            {
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                attachmentResponse ret = caller.Get<attachmentResponse>(string.Format("/claims/api/attachments/{0}", attachmentID));
                return ret;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// POSTs the attachment request to the attachments collection route, the POST counterpart
        /// of getAttachmentList, and returns only an action status.
        /// </summary>
        public actionStatusResponse SubmitAttachment(string OICBase_URL, string token, submitAttachmentRequest documents)
        {
            try
            {
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                actionStatusResponse ret = caller.Post<actionStatusResponse>("/claims/api/attachments", documents);
                return ret;
            }
            catch (BaseAPICallerException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// GETs notifications for a range. Both dates go into the query exactly as given, with no
        /// parsing or checking here, so their format must already suit the service: "{from}" and
        /// "{to}" produce ?dateFrom={from}&amp;dateTo={to}.
        /// </summary>
        public notificationsResponse getNotifications(string OICBase_URL, string token, string dateFrom, string dateTo)
        {
            try
            {
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                // If either date is null its parameter is still sent, with an empty value.
                notificationsResponse ret = caller.Get<notificationsResponse>(string.Format("/claims/api/notifications?dateFrom={0}&dateTo={1}", dateFrom, dateTo));
                return ret;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// POSTs a new claim; it is the only POST here that returns submitClaimResponse rather than
        /// actionStatusResponse. CreateTestClaim builds a request of this type.
        /// </summary>
        public submitClaimResponse submitClaim(string OICBase_URL, string token, submitClaimRequest newClaim)
        {
            try
            {
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                submitClaimResponse ret = caller.Post<submitClaimResponse>("/claims/api/claim", newClaim);
                return ret;
            }
            catch (BaseAPICallerException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// POSTs a submitClaimCMCRequest to the claim/submitClaim sub-route; both the request type
        /// and the route differ from submitClaim, and only an action status comes back.
        /// </summary>
        public actionStatusResponse completeSubmitClaim(string OICBase_URL, string token, submitClaimCMCRequest claimToUpdate)
        {
            try
            {
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                actionStatusResponse ret = caller.Post<actionStatusResponse>("/claims/api/claim/submitClaim", claimToUpdate);
                return ret;
            }
            catch (BaseAPICallerException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// POSTs the withdrawClaimRequest unchanged to the withdrawClaim assignment route.
        /// </summary>
        public actionStatusResponse withdrawClaim(string OICBase_URL, string token, withdrawClaimRequest claim)
        {
            try
            {
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                actionStatusResponse ret = caller.Post<actionStatusResponse>("/claims/api/assignments/withdrawClaim", claim);
                return ret;
            }
            catch (BaseAPICallerException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// GETs one claim with claimID as a path segment, so "C1" gives /claims/api/claim/C1; this
        /// is the same singular claim route that submitClaim posts to.
        /// </summary>
        public getClaimResponse getClaim(string OICBase_URL, string token, string claimID)
        {
            try
            {
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                getClaimResponse ret = caller.Get<getClaimResponse>(string.Format("/claims/api/claim/{0}", claimID));
                return ret;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// POSTs a claimIDRequest to acknowledgeDispute; no other method takes that request type.
        /// </summary>
        public actionStatusResponse acknowledgeDispute(string OICBase_URL, string token, claimIDRequest claim)
        {
            try
            {
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                actionStatusResponse ret = caller.Post<actionStatusResponse>("/claims/api/assignments/acknowledgeDispute", claim);
                return ret;
            }
            catch (BaseAPICallerException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// GETs assignments from a start date only. Unlike getNotifications there is no upper
        /// bound, and dateFrom is passed through unchanged.
        /// </summary>
        public getAssignmentsResponse getAssignments(string OICBase_URL, string token , string dateFrom )
        {
            try
            {
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                // A null dateFrom gives /claims/api/assignments?dateFrom= with an empty value.
                getAssignmentsResponse ret = caller.Get<getAssignmentsResponse>(string.Format("/claims/api/assignments?dateFrom={0}", dateFrom));
                return ret;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// POSTs a deniedLiabilityRequest to the deniedLiability assignment route and returns the
        /// service's action status.
        /// </summary>
        public actionStatusResponse deniedLiability(string OICBase_URL, string token, deniedLiabilityRequest deniedLiability)
        {
            try
            {
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                actionStatusResponse ret = caller.Post<actionStatusResponse>("/claims/api/assignments/deniedLiability", deniedLiability);
                return ret;
            }
            catch (BaseAPICallerException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// POSTs court document list details. prouserCDLUnresolvedLiability takes the same
        /// prouserCourtDocumentListRequest type, so only the route decides which action runs.
        /// </summary>
        public actionStatusResponse prouserCourtDocumentList(string OICBase_URL, string token, prouserCourtDocumentListRequest prousercourtinfo)
        {
            try
            {
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                actionStatusResponse ret = caller.Post<actionStatusResponse>("/claims/api/assignments/prouserCourtDocumentList", prousercourtinfo);
                return ret;
            }
            catch (BaseAPICallerException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// Same request type as prouserCourtDocumentList, sent to the unresolved-liability route
        /// instead.
        /// </summary>
        public actionStatusResponse prouserCDLUnresolvedLiability(string OICBase_URL, string token, prouserCourtDocumentListRequest prousercourtinfo)
        {
            try
            {
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                actionStatusResponse ret = caller.Post<actionStatusResponse>("/claims/api/assignments/prouserCDLUnresolvedLiability", prousercourtinfo);
                return ret;
            }
            catch (BaseAPICallerException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// POSTs a postDocumentsToCourtRequest to the postDocumentsToCourt assignment route.
        /// </summary>
        public actionStatusResponse postDocumentsToCourt(string OICBase_URL, string token, postDocumentsToCourtRequest documentlist)
        {
            try
            {
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                actionStatusResponse ret = caller.Post<actionStatusResponse>("/claims/api/assignments/postDocumentsToCourt", documentlist);
                return ret;
            }
            catch (BaseAPICallerException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// POSTs an offerDecisionRequest to accept an offer. waitOutPrognosisOfferDecision sends
        /// the same type to another route, while rejectOfferDecision uses
        /// disputeOfferDecisionRequest.
        /// </summary>
        public actionStatusResponse acceptOfferDecision(string OICBase_URL, string token, offerDecisionRequest acceptOffer)
        {
            try
            {
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                actionStatusResponse ret = caller.Post<actionStatusResponse>("/claims/api/assignments/acceptOfferDecision", acceptOffer);
                return ret;
            }
            catch (BaseAPICallerException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// Rejection uses its own disputeOfferDecisionRequest type rather than
        /// offerDecisionRequest.
        /// </summary>
        public actionStatusResponse rejectOfferDecision(string OICBase_URL, string token, disputeOfferDecisionRequest rejectOffer)
        {
            try
            {
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                actionStatusResponse ret = caller.Post<actionStatusResponse>("/claims/api/assignments/rejectOfferDecision", rejectOffer);
                return ret;
            }
            catch (BaseAPICallerException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// Shares offerDecisionRequest with acceptOfferDecision; only the route differs.
        /// </summary>
        public actionStatusResponse waitOutPrognosisOfferDecision(string OICBase_URL, string token, offerDecisionRequest waitOut)
        {
            try
            {
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                actionStatusResponse ret = caller.Post<actionStatusResponse>("/claims/api/assignments/waitOutPrognosisOfferDecision", waitOut);
                return ret;
            }
            catch (BaseAPICallerException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// POSTs a feesDecisionRequest. acceptZeroFeesDecision sends the same type to a separate
        /// route, so picking the method picks the action.
        /// </summary>
        public actionStatusResponse acceptFeesDecision(string OICBase_URL, string token, feesDecisionRequest acceptFees)
        {
            try
            {
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                actionStatusResponse ret = caller.Post<actionStatusResponse>("/claims/api/assignments/acceptFeesDecision", acceptFees);
                return ret;
            }
            catch (BaseAPICallerException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }
        /// <summary>
        /// Same feesDecisionRequest as acceptFeesDecision, posted to the zero-fees route.
        /// </summary>
        public actionStatusResponse acceptZeroFeesDecision(string OICBase_URL, string token, feesDecisionRequest acceptFees)
        {
            try
            {
                baseApiCaller caller = new baseApiCaller(OICBase_URL, token, null);
                actionStatusResponse ret = caller.Post<actionStatusResponse>("/claims/api/assignments/acceptZeroFeesDecision", acceptFees);
                return ret;
            }
            catch (BaseAPICallerException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        // test items
        public submitClaimRequest CreateTestClaim(bool hasNino)
        {
            // Builds a fully populated sample claim in memory without calling the service. Each
            // nested address and vehicle is created with its own new, so changing one leaves the
            // others as they are. The lists of other losses and other vehicles are empty but not
            // null.
            var claim = new submitClaimRequest
            {
                personalInformation = new Classes.PersonalInformation()
                {
                    firstName = "test",
                    lastName = "test2",
                    middleName = "test3",
                    otherSource = "true",
                    phoneNumber = "01632960000",
                    title = "Mr.",
                    yourReference = "12345",
                    titleOther = "",
                    dateOfBirth = "1994-12-11",
                    vehicleInformation = new Classes.VehicleInformation()
                    {
                        colour = "black",
                        correctVehicle = true,
                        isRegKnown = true,
                        make = "Other",
                        model = "Other",
                        vehicleMake = "Other",
                        vehicleModel = "Other",
                        vrm = "Z453AAM"
                    },
                    referredSource = "Prefer not to say",
                    address = new Classes.AddressHomePostCode()
                    {
                        addressLine1 = "2",
                        addressLine2 = "2",
                        addressLine3 = "3",
                        city = "derby",
                        country = "United Kingdom",
                        county = "derbyshire",
                        homePostcode = "AB1 2CD"
                    },
                    askCuePI = "1000002345",
                    clientInvolvementInAccident = "The driver",
                    emailAddress = "test.claimant@mail.example"
                },
                losses = new Classes.LossesDetails()
                {
                    claimOtherLosses = false,
                    hireCarNeeded = true,
                    hireCompanyName = "true",
                    noHireCarReason = "Other",
                    noRepairReason = "Other",
                    vehicleRepairWanted = true,
                    otherLosses = new System.Collections.Generic.List<Classes.OtherLoss>()
                },
                defendant = new Classes.Defendant()
                {
                    defendantDescription = "true",
                    detailsObtainedFrom = "true",
                    involvementDetail = "true",
                    address = new Classes.AddressHomePostCode()
                    {
                        addressLine1 = "2",
                        addressLine2 = "2",
                        addressLine3 = "3",
                        city = "derby",
                        country = "United Kingdom",
                        county = "derbyshire",
                        homePostcode = "AB1 2CD"
                    },
                    age = "20",
                    firstName = "test",
                    gender = "Male",
                    lastName = "lastname",
                    vehicle = new Classes.VehicleInformation()
                    {
                        colour = "black",
                        correctVehicle = true,
                        isRegKnown = true,
                        make = "Other",
                        model = "Other",
                        vehicleMake = "Other",
                        vehicleModel = "Other",
                        vrm = "Z453AAM"
                    }
                },
                accident = new Classes.Accident()
                {
                    accidentDate = "2021-01-01",
                    accidentDescription = "test",
                    busDetails = new Classes.BusDetails()
                    {
                        busCompanyName = "TB Test",
                        busDriverID = "1",
                        busDriverName = "Alex",
                        route = "86"
                    },
                    isDashcamEvidence = false,
                    locationDescription = "test",
                    policeDetails = new Classes.PoliceDetails()
                    {
                        policeReferenceNumber = "test",
                        policeStationAddress = new Classes.AddressHomePostCode()
                        {
                            addressLine1 = "2",
                            addressLine2 = "2",
                            addressLine3 = "3",
                            city = "derby",
                            country = "United Kingdom",
                            county = "derbyshire",
                            homePostcode = "AB1 2CD"
                        },
                        reportingOfficer = new Classes.reportingOfficer()
                        {
                            fullName = "alex sample"
                        }
                    },
                    accidentTime = "17:43:00",
                    accidentType = "Hit in the rear",
                    hasPoliceAttended = false,
                    isOwnerOfVehicle = true,
                    isPassengerResponsibleForAccident = false,
                    locationAddress = new Classes.AddressHomePostCode()
                    {
                        addressLine1 = "2",
                        addressLine2 = "2",
                        addressLine3 = "3",
                        city = "derby",
                        country = "United Kingdom",
                        county = "derbyshire",
                        homePostcode = "AB1 2CD"
                    },
                    numberOfPassengers = "1",
                    travelEvidenceAvailable = false,
                    wasReported = false,
                    wasWearingSeatbelt = "Yes",
                    wereWitnesses = false,
                    otherVehiclesInvolved = false
                },
                medicalInformation = new Classes.MedicalInformation()
                {
                    injury = new Classes.InjuryDetails()
                    {
                        injury = new System.Collections.Generic.List<Classes.Injury>()
                        {
                            new Classes.Injury(){
                                // The value here is the text "true", not a bool; several sample
                                // fields are filled the same way.
                                injurySustained = "true",
                                injuryType = "Multiple injuries"
                            }
                        },
                        timeOffDaysTotal = "22",
                        circumstancesExceptional = true,
                        exceptionallySevere = true,
                        explainCircumstancesExceptional = "true",
                        furtherTreatmentRecommended = true,
                        hadOtherClinicalAttendance = true,
                        hospitalName = "true",
                        hospitalStayNightRange = "No overnight stay",
                        timeOffTaken = true,
                        isGpAttended = true,
                        medicalAttentionSought = true,
                        seenByOther = "true",
                        stillOffWork = false,
                        wasHospitalAttended = true,
                        whyExceptionallySevere = "true"
                    }
                },
                otherVehicles = new System.Collections.Generic.List<Classes.OtherVehicle>(),
                signatoryDetails = new Classes.SignatoryDetails()
                {
                    jobTitle = "Lawyer",
                    firstName = "Alex",
                    lastName = "sample",
                    middleName = "test"
                },
                witness = new System.Collections.Generic.List<Classes.Witness>()
                {
                    new Classes.Witness()
                    {
                        // Witness addresses use AddressPostCode with a postcode field, while the
                        // claimant, defendant, police and accident addresses use
                        // AddressHomePostCode with homePostcode.
                        address = new Classes.AddressPostCode()
                        {
                            addressLine1 = "2",
                            addressLine2 = "2",
                            addressLine3 = "3",
                            city = "derby",
                            country = "United Kingdom",
                            county = "derbyshire",
                            postcode = "AB1 2CD"
                        },
                        emailAddress = "test@test.com",
                        fullName = "test",
                        howClientKnowsWitness = "brother",
                        phoneNumber = "01632960000",
                        wasWitnessKnownPriorToAccident = false
                    }
                }
            };
            // The nino block is the only part that depends on hasNino. true gives hasNInumber
            // true, the fixed nationalInsuranceNumber and a null reasonWhyNoNINumber; false gives
            // a null number and the "Not a UK resident" reason.
            claim.personalInformation.nino = new Classes.Nino
            {
                employmentDescription= "test",
                employmentStatus= "Employed",
                hasNInumber= hasNino,
                nationalInsuranceNumber= hasNino? "JZ121212C":null,
                reasonWhyNoNINumber=hasNino?null:"Not a UK resident"
            };
            // Each call returns a new object graph, so changes made by one caller do not reach
            // another.
            return claim;
        }
    }
}
