using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using Org.BouncyCastle.Asn1.X509;
using Org.BouncyCastle.Crypto;
using Org.BouncyCastle.Crypto.Operators;
using Org.BouncyCastle.Security;
using Org.BouncyCastle.X509;
using RestSharp;
using SOLMELIN.beA;
using Xunit;

namespace CSharp.Tests.WebServices
{
    public class BeATests
    {
        private const string Ident = "insight-tests";
        private static readonly Encoding Latin1 = Encoding.GetEncoding(28591);
        private readonly RestClient mClient = new RestClient(WebStub.Url + "bea/");
        private readonly beAApi mApi = new beAApi();

        /// <summary>A lawyer's key pair and self-signed certificate (Mono has no CertificateRequest, so BouncyCastle writes the certificate), logged in or not.</summary>
        private class Lawyer
        {
            public RSA Key;
            public X509Certificate2 Cert;
            public string Surname, SafeId, Token, SessionKey;
        }

        private static Lawyer NewLawyer()
        {
            Lawyer l = new Lawyer { Key = RSA.Create(), Surname = "Richter" + WebStub.Digits(6) };
            l.Key.KeySize = 2048;
            AsymmetricCipherKeyPair lPair = DotNetUtilities.GetRsaKeyPair(l.Key.ExportParameters(true));
            X509Name lName = new X509Name("CN=Anna " + l.Surname + ", GIVENNAME=Anna, SURNAME=" + l.Surname + ", L=Köln, PostalCode=50667");
            X509V3CertificateGenerator lGen = new X509V3CertificateGenerator();
            lGen.SetSerialNumber(Org.BouncyCastle.Math.BigInteger.ValueOf(DateTime.Now.Ticks));
            lGen.SetIssuerDN(lName);
            lGen.SetSubjectDN(lName);
            lGen.SetNotBefore(DateTime.UtcNow.AddDays(-1));
            lGen.SetNotAfter(DateTime.UtcNow.AddYears(1));
            lGen.SetPublicKey(lPair.Public);
            l.Cert = new X509Certificate2(lGen.Generate(new Asn1SignatureFactory("SHA256WITHRSA", lPair.Private)).GetEncoded());
            return l;
        }

        private string Sign(RSA pKey, string pChallenge)
        {
            return Convert.ToBase64String(pKey.SignData(Convert.FromBase64String(pChallenge), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1));
        }

        private string Unwrap(Lawyer pLawyer, string pEncrypted)
        {
            return Convert.ToBase64String(pLawyer.Key.Decrypt(Convert.FromBase64String(pEncrypted), RSAEncryptionPadding.OaepSHA1));
        }

        private LoginStep2Response Step2(Lawyer pLawyer, RSA pSigner)
        {
            LoginStep1Response lStep1 = mApi.LoginStep1(mClient, Ident, pLawyer.Cert.Thumbprint);
            return mApi.LoginStep2(mClient, Ident, new LoginStep2Request { tokenPAOS = lStep1.tokenPAOS, userCert = Convert.ToBase64String(pLawyer.Cert.RawData),
                challengeSigned = Sign(pSigner, lStep1.challengeVal), validationSigned = Sign(pSigner, lStep1.challengeValidation) });
        }

        private Lawyer LoggedIn()
        {
            Lawyer l = NewLawyer();
            LoginStep2Response lStep2 = Step2(l, l.Key);
            LoginStep3Response lStep3 = mApi.LoginStep3(mClient, Ident, lStep2.tokenValidation, Unwrap(l, lStep2.validationKey));
            Assert.Null(lStep3.error);
            Assert.Equal(new[] { lStep2.safeId }, lStep3.postboxes);
            l.SafeId = lStep2.safeId;
            l.Token = lStep3.token;
            l.SessionKey = Unwrap(l, lStep2.sessionKey);
            return l;
        }

        private beA_folder Folder(Lawyer pLawyer, string pType)
        {
            return mApi.GetFolderStructure(mClient, Ident, pLawyer.Token, pLawyer.SafeId).folder.Single(f => f.type == pType);
        }

        private MessageInitResponse Init(Lawyer pFrom, Messageinfo pInfo)
        {
            return mApi.InitMessage(mClient, Ident, pFrom.Token, pFrom.SafeId, pInfo, pFrom.SessionKey);
        }

        private Messageinfo Info(string pSubject, params Lawyer[] pTo)
        {
            return new Messageinfo { betreff = pSubject, aktz_sender = "12 O 345/25", aktz_rcv = "K-77", msg_text = "Anbei die Klageschrift.", receivers = pTo.Select(t => t.SafeId).ToList() };
        }

        [Fact]
        public void LoginInThreeStepsOpensASessionUntilLogout()
        {
            Assert.NotEqual("", mApi.ConnectivityTest(mClient, Ident).Version);
            Lawyer l = LoggedIn();
            Assert.Equal(32, Convert.FromBase64String(l.SessionKey).Length);
            Assert.Null(mApi.CheckSession(mClient, Ident, l.Token).error);
            mApi.Logout(mClient, Ident, l.Token);
            Assert.NotNull(mApi.CheckSession(mClient, Ident, l.Token).error);
            Assert.Throws<Exception>(() => mApi.GetPostboxes(mClient, Ident, l.Token));
        }

        [Fact]
        public void PostboxHasStandardFoldersAndKeepsAnAddedOne()
        {
            Lawyer l = LoggedIn();
            beA_postbox lBox = mApi.GetPostboxes(mClient, Ident, l.Token).postboxes.Single();
            Assert.Equal(l.SafeId, lBox.postboxSafeId);
            Assert.Equal(new[] { "INBOX", "SENT", "DRAFTS", "TRASH" }, lBox.folder.Select(f => f.type));
            beA_folder lAdded = mApi.AddFolder(mClient, Ident, l.Token, Folder(l, "INBOX").id, "Mandat Meier");
            beA_folder lKept = mApi.GetFolderStructure(mClient, Ident, l.Token, l.SafeId).folder.Single(f => f.id == lAdded.id);
            Assert.Equal("Mandat Meier", lKept.name);
            Assert.Equal(Folder(l, "INBOX").id, lKept.parentFolderId);
        }

        [Fact]
        public void SearchFindsAnotherLawyerBySurnameStart()
        {
            Lawyer a = LoggedIn(), b = LoggedIn();
            SearchResponse lFound = mApi.Search(mClient, Ident, new SearchRequest { token = a.Token, identitySurname = b.Surname.Substring(0, b.Surname.Length - 1).ToLower(), identityCity = "Köln" });
            beA_identity lHit = lFound.results.Single();
            Assert.Equal(b.SafeId, lHit.safeId);
            Assert.Equal("Anna", lHit.firstname);
            Assert.Equal("50667", lHit.postalcode);
        }

        [Fact]
        public void SentMessageIsValidatedDeliveredAndDecryptedByTheReceiver()
        {
            Lawyer a = LoggedIn(), b = LoggedIn();
            byte[] lPdf = Latin1.GetBytes("%PDF-1.4 Schriftsatz vom 3. Mai \u00e4\u00f6\u00fc");
            MessageInitResponse lInit = Init(a, Info("Klage Meier ./. Schulz", b));
            SendMessageResponse lSent = mApi.SendMessage(mClient, Ident, Info("Klage Meier ./. Schulz", b),
                new List<attachment> { new attachment { name = "Klage <Meier>.pdf", att_type = "application/pdf", data = Latin1.GetString(lPdf) } }, lInit);
            Assert.Null(lSent.error);
            Assert.Equal(2, lSent.validations.Count);
            BasicResponse lDone = mApi.SendMessageValidation(mClient, Ident, lSent.validationTokenMSG, lSent.validations, a.SessionKey);
            Assert.Null(lDone.error);
            Assert.Equal(lDone.messageId, mApi.GetFolderOverview(mClient, Ident, a.Token, Folder(a, "SENT").id).messages.Single().messageId);

            beA_messages lListed = mApi.GetFolderOverview(mClient, Ident, b.Token, Folder(b, "INBOX").id).messages.Single();
            Assert.Equal(a.SafeId, lListed.sender.safeId);
            GetMessageResponse lMsg = mApi.GetMessage(mClient, Ident, b.SessionKey, b.Token, lListed.messageId);
            Assert.Equal("Klage Meier ./. Schulz", lMsg.decSubject);
            Assert.Equal("Anbei die Klageschrift.", lMsg.decMessage.messageBody);
            Assert.Equal("K-77", lMsg.metaData.referenceNumber);
            GetMessageResponse.DecryptedAttachment lAtt = lMsg.decryptedAttachments.Single();
            Assert.Equal("Klage <Meier>.pdf", lAtt.name);
            Assert.Equal(lPdf, lAtt.data);
        }

        [Fact]
        public void SavedDraftReadsBackFromDrafts()
        {
            Lawyer a = LoggedIn();
            BasicResponse lSaved = mApi.SaveMessage(mClient, Ident, Info("Entwurf <Frist>"), new List<attachment> { new attachment { name = "notiz.txt", data = "Frist – 14 Tage" } }, Init(a, Info("Entwurf")));
            Assert.Equal(lSaved.messageId, mApi.GetFolderOverview(mClient, Ident, a.Token, Folder(a, "DRAFTS").id).messages.Single().messageId);
            GetMessageResponse lMsg = mApi.GetMessage(mClient, Ident, a.SessionKey, a.Token, lSaved.messageId);
            Assert.Equal("Entwurf <Frist>", lMsg.decSubject);
            Assert.Equal("Frist – 14 Tage", Encoding.UTF8.GetString(lMsg.decryptedAttachments.Single().data));
        }

        [Fact]
        public void LoginRefusesChallengesSignedWithAnotherKeyAndAWrongValidationKey()
        {
            Lawyer l = NewLawyer();
            Assert.Contains("not signed", Step2(l, NewLawyer().Key).error);
            LoginStep2Response lStep2 = Step2(l, l.Key);
            LoginStep3Response lStep3 = mApi.LoginStep3(mClient, Ident, lStep2.tokenValidation, Unwrap(l, lStep2.sessionKey));
            Assert.Contains("validKey", lStep3.error);
            Assert.Null(lStep3.token);
        }

        [Fact]
        public void MessageIsDeliveredOnlyOnceEveryValidationComesBack()
        {
            Lawyer a = LoggedIn(), b = LoggedIn();
            SendMessageResponse lSent = mApi.SendMessage(mClient, Ident, Info("Ladung", b), new List<attachment>(), Init(a, Info("Ladung", b)));
            Assert.Contains("not sent", mApi.SendMessageValidation(mClient, Ident, lSent.validationTokenMSG, null, a.SessionKey).error);
            Assert.Empty(mApi.GetFolderOverview(mClient, Ident, b.Token, Folder(b, "INBOX").id).messages);
            Assert.Null(mApi.SendMessageValidationPJ(mClient, Ident, lSent.validationTokenMSG, lSent.validations, a.SessionKey).error);
            Assert.Single(mApi.GetFolderOverview(mClient, Ident, b.Token, Folder(b, "INBOX").id).messages);
        }

        [Fact]
        public void MessageToAnUnknownReceiverIsNotOpened()
        {
            Lawyer a = LoggedIn();
            MessageInitResponse lInit = Init(a, new Messageinfo { betreff = "x", receivers = new List<string> { "DE.BRAK.NOBODY" } });
            Assert.Contains("DE.BRAK.NOBODY", lInit.error);
            Assert.Null(lInit.messageToken);
        }

        [Fact]
        public void MessageNotEncryptedWithTheMessageKeyIsRefused()
        {
            Lawyer a = LoggedIn(), b = LoggedIn();
            MessageInitResponse lInit = Init(a, Info("Mahnung", b));
            lInit.key.value = Convert.ToBase64String(new byte[32]);
            Assert.Contains("message key", mApi.SendMessage(mClient, Ident, Info("Mahnung", b), new List<attachment>(), lInit).error);
        }

        [Fact]
        public void AnotherPostboxsMessageComesBackAsAnErrorWithNothingDecrypted()
        {
            Lawyer a = LoggedIn(), b = LoggedIn();
            BasicResponse lSaved = mApi.SaveMessage(mClient, Ident, Info("Intern"), new List<attachment>(), Init(a, Info("Intern")));
            GetMessageResponse lMsg = mApi.GetMessage(mClient, Ident, b.SessionKey, b.Token, lSaved.messageId);
            Assert.Contains("not found", lMsg.error);
            Assert.Null(lMsg.decSubject);
            Assert.Empty(lMsg.decryptedAttachments);
        }
    }
}
