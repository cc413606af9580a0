using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using Newtonsoft.Json;
using NorteVo.baseAPI;
using SOLMELIN.OIC;
using SOLMELIN.OIC.Requests;
using SOLMELIN.OIC.Responses;
using Xunit;

namespace CSharp.Tests.WebServices
{
    // S16: the OIC claims portal through OICAPI against the web stand-in's /oic; /oic/_admin plays the compensator.
    public class OicTests
    {
        private static readonly string Url = WebStub.Url + "oic";
        private readonly OICAPI mApi = new OICAPI();
        private readonly string mToken = Guid.NewGuid().ToString("N");
        private static string Today => DateTime.Today.ToString("yyyy-MM-dd");

        private string NewClaim(string pInsurer = "Acme Insurance")
        {
            submitClaimRequest lClaim = mApi.CreateTestClaim(true);
            lClaim.accident.accidentDate = "2022-03-04";
            lClaim.defendant.insurerName = pInsurer;
            return mApi.submitClaim(Url, mToken, lClaim).claimID;
        }

        private void Complete(string pClaimID)
        {
            mApi.completeSubmitClaim(Url, mToken, new submitClaimCMCRequest { claimID = pClaimID, signedSCNF = true, isSignedSCNFAccurate = true });
        }

        private static void Compensator(string pClaimID, string pJson)
        {
            WebStub.Post("oic/_admin/claims/" + pClaimID, pJson);
        }

        private string Status(string pClaimID)
        {
            return mApi.getClaim(Url, mToken, pClaimID).claimStatus;
        }

        private static BaseAPICallerException Refused(HttpStatusCode pStatus, Action pCall)
        {
            BaseAPICallerException ex = Assert.Throws<BaseAPICallerException>(pCall);
            Assert.Equal(pStatus, ex.StatusCode);
            return ex;
        }

        private string Attach(string pClaimID, string pFileName, string pText)
        {
            mApi.SubmitAttachment(Url, mToken, new submitAttachmentRequest { claimID = pClaimID, documents = new List<SOLMELIN.OIC.Classes.Document> { new SOLMELIN.OIC.Classes.Document { fileName = pFileName, fileCategory = "Evidence", fileStream = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(pText)) } } });
            return mApi.getAttachmentList(Url, mToken, pClaimID).results.Last().id;
        }

        [Fact]
        public void SubmittedClaimIsWhatGetClaimReturns()
        {
            submitClaimResponse lNew = mApi.submitClaim(Url, mToken, mApi.CreateTestClaim(true));
            Assert.Null(lNew.compensator);
            getClaimResponse lClaim = mApi.getClaim(Url, mToken, lNew.claimID);
            Assert.Equal("Pending-New", lClaim.claimStatus);
            Assert.Equal("JZ121212C", lClaim.personalInformation.nino.nationalInsuranceNumber);
            Assert.Equal("Z453AAM", lClaim.defendant.vehicle.vrm);
            Assert.Equal("sample", lClaim.signatoryDetailsProuserOrUnrepuser.lastName);
            Assert.Equal("Multiple injuries", lClaim.medicalInformation.injury.injury[0].injuryType);
        }

        [Fact]
        public void CompletedClaimTakesItsUpdatesAndWaitsForTheCompensator()
        {
            string lClaimID = NewClaim();
            submitClaimRequest lUpdate = mApi.CreateTestClaim(false);
            lUpdate.personalInformation.phoneNumber = "01632960999";
            Assert.Equal("Success", mApi.completeSubmitClaim(Url, mToken, new submitClaimCMCRequest { claimID = lClaimID, isCaseToBeUpdated = true, signedSCNF = true, isSignedSCNFAccurate = true, personalInformation = lUpdate.personalInformation }).ActionStatus);
            getClaimResponse lClaim = mApi.getClaim(Url, mToken, lClaimID);
            Assert.Equal("Pending-Liability", lClaim.claimStatus);
            Assert.Equal("Acme Insurance", lClaim.compensatorOrgName);
            Assert.Equal("01632960999", lClaim.personalInformation.phoneNumber);
            Assert.Equal("Not a UK resident", lClaim.personalInformation.nino.reasonWhyNoNINumber);
            Assert.True(lClaim.signedDetails.signedSCNF);
            Assert.NotNull(lClaim.claimSubmittedDate);

            string lNoInsurer = NewClaim(null);
            Complete(lNoInsurer);
            Assert.Equal("Pending-CompensatorAssignment", Status(lNoInsurer));
        }

        [Fact]
        public void WithdrawnClaimIsResolvedWithItsReason()
        {
            string lClaimID = NewClaim();
            Complete(lClaimID);
            mApi.withdrawClaim(Url, mToken, new withdrawClaimRequest { claimID = lClaimID, withdrawalReason = "Settled privately", withdrawalMotivation = "Client instruction" });
            getClaimResponse lClaim = mApi.getClaim(Url, mToken, lClaimID);
            Assert.Equal("Resolved-Withdrawn", lClaim.claimStatus);
            Assert.Equal("Settled privately", lClaim.claimDetails.withdrawalReason);
            Assert.NotNull(lClaim.claimResolvedDate);
            Refused((HttpStatusCode)409, () => mApi.withdrawClaim(Url, mToken, new withdrawClaimRequest { claimID = lClaimID }));
        }

        [Fact]
        public void MessagesPostedAreListedAndRead()
        {
            string lClaimID = NewClaim();
            mApi.submitMessage(Url, mToken, new messagesRequest { claimID = lClaimID, category = "General", note = "Medical report to follow" });
            mApi.submitMessage(Url, mToken, new messagesRequest { claimID = lClaimID, category = "Chaser", note = "Any news?" });
            messagesResponse lList = mApi.getMessageList(Url, mToken, lClaimID);
            Assert.Equal(new[] { "General", "Chaser" }, lList.results.Select(m => m.category));
            messageResponse lMessage = mApi.getMessage(Url, mToken, lList.results[0].id);
            Assert.Equal("Medical report to follow", lMessage.note);
            Assert.Equal("Alex sample", lMessage.author);
            Assert.Equal(DateTime.Today, lMessage.messageInfo.createdDateTime.Date);
        }

        [Fact]
        public void AttachmentsSubmittedAreListedAndReadBack()
        {
            string lClaimID = NewClaim();
            string lID = Attach(lClaimID, "photo.txt", "dented bumper");
            attachmentInfo lInfo = Assert.Single(mApi.getAttachmentList(Url, mToken, lClaimID).results);
            Assert.Equal("photo.txt", lInfo.fileName);
            Assert.Equal("Evidence", lInfo.category);
            attachmentResponse lFile = mApi.getAttachment(Url, mToken, lID);
            Assert.Equal("dented bumper", System.Text.Encoding.UTF8.GetString(Convert.FromBase64String(lFile.fileStream)));
            Assert.EndsWith("photo.txt", lFile.createdFileName);
        }

        [Fact]
        public void NotificationsListTheClaimsStatusChanges()
        {
            string lClaimID = NewClaim();
            Complete(lClaimID);
            List<Notification> lNotes = mApi.getNotifications(Url, mToken, Today, Today).notifications;
            Assert.Equal(new[] { "Pending-New", "Pending-Liability" }, lNotes.Select(n => n.notificationType));
            Assert.All(lNotes, n => Assert.Equal(lClaimID, n.claimID));
            Assert.Empty(mApi.getNotifications(Url, mToken, "2020-01-01", "2020-12-31").notifications);
        }

        [Fact]
        public void AssignmentsListWhatAwaitsTheProUser()
        {
            string lClaimID = NewClaim();
            Complete(lClaimID);
            Assert.Empty(mApi.getAssignments(Url, mToken, Today).assignments);
            Compensator(lClaimID, "{\"claimStatus\":\"Pending-Acknowledgement\",\"claimNote\":\"Causation disputed\"}");
            Assignment lTask = Assert.Single(mApi.getAssignments(Url, mToken, Today).assignments);
            Assert.Equal(lClaimID, lTask.claimID);
            Assert.Equal("Pending-Acknowledgement", lTask.claimStatus);
            Assert.Equal("Causation disputed", lTask.instructions);
            mApi.acknowledgeDispute(Url, mToken, new claimIDRequest { claimID = lClaimID });
            Assert.Equal("Pending-Medical", Status(lClaimID));
            Assert.Empty(mApi.getAssignments(Url, mToken, Today).assignments);
        }

        [Fact]
        public void DeniedLiabilityAcceptedResolvesTheClaim()
        {
            string lClaimID = NewClaim();
            Complete(lClaimID);
            Compensator(lClaimID, "{\"claimStatus\":\"Pending-LiabilityRejected\",\"claimDetails\":{\"liability\":{\"liabilityDecision\":\"Denied\"}}}");
            mApi.deniedLiability(Url, mToken, new deniedLiabilityRequest { claimID = lClaimID, claimantDecision = "Accept", note = "No evidence" });
            getClaimResponse lClaim = mApi.getClaim(Url, mToken, lClaimID);
            Assert.Equal("Resolved-RejectedLiability", lClaim.claimStatus);
            Assert.Equal("Denied", lClaim.claimDetails.liability.liabilityDecision);
            Assert.Equal("No evidence", lClaim.claimDetails.liability.claimantCommentOnLiabilityDecision);
        }

        [Fact]
        public void DisputedLiabilityGoesToCourtWithTheClaimsDocuments()
        {
            string lClaimID = NewClaim();
            Complete(lClaimID);
            string lDoc = Attach(lClaimID, "statement.txt", "witness statement");
            Compensator(lClaimID, "{\"claimStatus\":\"Pending-LiabilityRejected\"}");
            mApi.deniedLiability(Url, mToken, new deniedLiabilityRequest { claimID = lClaimID, claimantDecision = "Court" });
            Assert.Equal("Pending-LiabilityCourtList", Status(lClaimID));
            Refused((HttpStatusCode)409, () => mApi.prouserCourtDocumentList(Url, mToken, new prouserCourtDocumentListRequest { claimID = lClaimID }));
            mApi.prouserCDLUnresolvedLiability(Url, mToken, new prouserCourtDocumentListRequest { claimID = lClaimID, anyCourtDecisions = false, infoOnCourtOrder = "none" });
            Assert.Equal("Pending-LiabilityListReview", Status(lClaimID));
            Compensator(lClaimID, "{\"claimStatus\":\"Pending-LiabilityListAccept\"}");

            string lOther = Attach(NewClaim(), "other.txt", "another claim's file");
            BaseAPICallerException ex = Refused(HttpStatusCode.BadRequest, () => mApi.postDocumentsToCourt(Url, mToken, new postDocumentsToCourtRequest { claimID = lClaimID, documentIdList = new List<docID> { new docID { documentId = lDoc }, new docID { documentId = lOther } } }));
            Assert.Contains(lOther, JsonConvert.DeserializeObject<error2>(ex.ResponseBody).content.content.errors[0].ValidationMessages[0].ValidationMessage);
            mApi.postDocumentsToCourt(Url, mToken, new postDocumentsToCourtRequest { claimID = lClaimID, documentIdList = new List<docID> { new docID { documentId = lDoc } } });
            getClaimResponse lClaim = mApi.getClaim(Url, mToken, lClaimID);
            Assert.Equal("Resolved-CourtLiability", lClaim.claimStatus);
            Assert.Equal(new[] { lDoc }, lClaim.prouserDocumentList.documentID);
        }

        [Fact]
        public void OfferIsCounteredLossByLossThenAccepted()
        {
            string lClaimID = NewClaim();
            Complete(lClaimID);
            const string Offer = "{\"claimStatus\":\"Pending-ReviewOffer\",\"losses\":{\"totalOfferAmount\":\"1100\",\"otherLosses\":[{\"category\":\"Vehicle repair\",\"offerAmount\":\"800\"},{\"category\":\"Injury\",\"offerAmount\":\"300\"}]}}";
            Compensator(lClaimID, Offer);
            mApi.waitOutPrognosisOfferDecision(Url, mToken, new offerDecisionRequest { claimID = lClaimID, offerAccepted = "false" });
            Assert.Equal("Pending-WaitPrognosisOffer", Status(lClaimID));
            Compensator(lClaimID, Offer);
            Refused(HttpStatusCode.BadRequest, () => mApi.rejectOfferDecision(Url, mToken, new disputeOfferDecisionRequest { claimID = lClaimID, items = new List<items> { new items { lossCategory = "Hire", counterOffer = 50 } } }));
            mApi.rejectOfferDecision(Url, mToken, new disputeOfferDecisionRequest { claimID = lClaimID, offerAccepted = "false", items = new List<items> { new items { lossCategory = "Vehicle repair", counterOffer = 950.5m, reason = "Invoice attached", claimantValuation = 1000 } } });
            getClaimResponse lClaim = mApi.getClaim(Url, mToken, lClaimID);
            Assert.Equal("Pending-RespondCounter", lClaim.claimStatus);
            Assert.Equal("950.5", lClaim.losses.otherLosses[0].counterOffer);
            Assert.Equal("Invoice attached", lClaim.losses.otherLosses[0].counterOfferComment);
            Assert.Null(lClaim.losses.otherLosses[1].counterOffer);
            Assert.Equal("950.5", lClaim.losses.totalCounterOffer);

            Compensator(lClaimID, "{\"claimStatus\":\"Pending-ReviewOffer\"}");
            mApi.acceptOfferDecision(Url, mToken, new offerDecisionRequest { claimID = lClaimID, offerAccepted = "true", signatoryDetails = new SOLMELIN.OIC.Classes.SignatoryDetails { firstName = "Pat", lastName = "Claimant" } });
            lClaim = mApi.getClaim(Url, mToken, lClaimID);
            Assert.Equal("Resolved-Completed", lClaim.claimStatus);
            Assert.True(lClaim.claimantOfferAccepted);
            Assert.Equal("Claimant", lClaim.signatoryDetailsClaimant.lastName);
        }

        [Fact]
        public void FeesProposalIsCounteredAndZeroFeesOnlyWhenNothingIsProposed()
        {
            string lClaimID = NewClaim();
            Complete(lClaimID);
            Compensator(lClaimID, "{\"claimStatus\":\"Pending-ReviewFeesOffer\",\"fees\":{\"feeProposalAmount\":\"500\"}}");
            Refused(HttpStatusCode.BadRequest, () => mApi.acceptZeroFeesDecision(Url, mToken, new feesDecisionRequest { claimID = lClaimID, proposalAccepted = "true" }));
            mApi.acceptFeesDecision(Url, mToken, new feesDecisionRequest { claimID = lClaimID, proposalAccepted = "false", offer = new List<Offer> { new Offer { category = "Legal costs", amount = 400 }, new Offer { category = "Medical report", amount = 180 } } });
            getClaimResponse lClaim = mApi.getClaim(Url, mToken, lClaimID);
            Assert.Equal("Pending-RespondCounterFees", lClaim.claimStatus);
            Assert.Equal(580m, lClaim.fees.counterProposal);
            Assert.Equal(new[] { "Legal costs", "Medical report" }, lClaim.disputedFees.disputingFor.Select(d => d.disputingFor));

            Compensator(lClaimID, "{\"claimStatus\":\"Pending-ReviewFeesOffer\",\"fees\":{\"feeProposalAmount\":\"0\"}}");
            mApi.acceptZeroFeesDecision(Url, mToken, new feesDecisionRequest { claimID = lClaimID, proposalAccepted = "true" });
            Assert.Equal("Resolved-Completed", Status(lClaimID));
        }

        [Fact]
        public void MissingTokenIsUnauthorisedAndAnotherTokensClaimIsNotFound()
        {
            string lClaimID = NewClaim();
            Refused(HttpStatusCode.Unauthorized, () => mApi.getClaim(Url, null, lClaimID));
            Refused(HttpStatusCode.NotFound, () => mApi.getClaim(Url, "other-" + mToken, lClaimID));
            Refused(HttpStatusCode.NotFound, () => mApi.submitMessage(Url, "other-" + mToken, new messagesRequest { claimID = lClaimID, note = "hello" }));
        }

        [Fact]
        public void InvalidClaimIsRefusedWithTheFieldsToFix()
        {
            submitClaimRequest lClaim = mApi.CreateTestClaim(true);
            lClaim.signatoryDetails = null;
            lClaim.accident.accidentDate = DateTime.Today.AddDays(1).ToString("yyyy-MM-dd");
            BaseAPICallerException ex = Refused(HttpStatusCode.BadRequest, () => mApi.submitClaim(Url, mToken, lClaim));
            submitClaimResponse lAnswer = JsonConvert.DeserializeObject<submitClaimResponse>(ex.ResponseBody);
            Assert.Equal(new[] { ".signatoryDetails.firstName", ".signatoryDetails.lastName", ".accident.accidentDate" }, lAnswer.content.content.errors[0].ValidationMessages.Select(v => v.Path));
        }

        [Fact]
        public void UnsignedClaimCannotBeCompletedNorDecidedOutOfTurn()
        {
            string lClaimID = NewClaim();
            Refused(HttpStatusCode.BadRequest, () => mApi.completeSubmitClaim(Url, mToken, new submitClaimCMCRequest { claimID = lClaimID, signedSCNF = true }));
            Refused((HttpStatusCode)409, () => mApi.acceptOfferDecision(Url, mToken, new offerDecisionRequest { claimID = lClaimID, offerAccepted = "true" }));
            Assert.Equal("Pending-New", Status(lClaimID));
        }
    }
}
