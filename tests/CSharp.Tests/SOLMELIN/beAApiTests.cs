using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using NorteVo;
using RestSharp;
using SOLMELIN.beA;
using Xunit;

namespace CSharp.Tests.SOLMELINTests
{
    public class beAApiTests
    {
        private static readonly Encoding Latin1 = Encoding.GetEncoding(28591);

        // Answers the gateway call in process and keeps the JSON the client sent (form field "j", base64).
        private class Gateway : HttpMessageHandler
        {
            public string Answer = "{}";
            public JObject Sent;

            protected override async Task<HttpResponseMessage> SendAsync(HttpRequestMessage pRequest, CancellationToken pCancel)
            {
                string form = await pRequest.Content.ReadAsStringAsync();
                string j = form.Split('&').First(f => f.StartsWith("j=")).Substring(2);
                Sent = JObject.Parse(Encoding.UTF8.GetString(Convert.FromBase64String(Uri.UnescapeDataString(j.Replace('+', ' ')))));
                return new HttpResponseMessage(HttpStatusCode.OK) { Content = new StringContent(Answer, Encoding.UTF8, "application/json") };
            }
        }

        private static RestClient Client(Gateway pGateway)
        {
            return new RestClient(new HttpClient(pGateway), new RestClientOptions("http://bea.test/"));
        }

        private static byte[] Key(byte pSeed)
        {
            return Enumerable.Range(0, 32).Select(i => (byte)(i * 7 + pSeed)).ToArray();
        }

        private static object Gcm(byte[] pPlain, byte[] pKey)
        {
            var e = CryptoUtil.encrypt_gcm_bytes(pPlain, pKey);
            return new { value = Convert.ToBase64String(e.Item1), iv = Convert.ToBase64String(e.Item2), tag = Convert.ToBase64String(e.Item3) };
        }

        private static string Decrypt(JToken pEnc, byte[] pKey, Encoding pEncoding)
        {
            byte[] plain = CryptoUtil.DecryptWithBouncyCastle(Convert.FromBase64String((string)pEnc["data"]), Convert.FromBase64String((string)pEnc["iv"]),
                Convert.FromBase64String((string)pEnc["tag"]), pKey).Item2;
            return pEncoding.GetString(plain);
        }

        [Fact]
        public void SendMessageEncryptsSubjectAndAttachmentsWithTheMessageKey()
        {
            byte[] key = Key(1);
            Gateway gateway = new Gateway();
            attachment att = new attachment { name = "Klage <A&B>.txt", data = "Grüße aus Köln" };

            new beAApi().SendMessage(Client(gateway), "bex1", new Messageinfo { betreff = "Az 4 <O> & Co" }, new List<attachment> { att },
                new MessageInitResponse { messageToken = "T-1", key = new MessageKey { value = Convert.ToBase64String(key) } });

            JToken data = gateway.Sent["encryptedData"];
            Assert.Equal("T-1", (string)gateway.Sent["messageToken"]);
            Assert.Equal("Az 4 &lt;O&gt; &amp; Co", Decrypt(data["encSubject"], key, Encoding.UTF8));
            JToken sentAtt = data["attachments"].Single();
            Assert.Equal("Klage &lt;A&amp;B&gt;.txt", (string)sentAtt["name"]);
            Assert.Equal("Grüße aus Köln", Decrypt(sentAtt, key, Latin1));
            using (SHA256 sha = SHA256.Create())
                Assert.Equal(Convert.ToBase64String(sha.ComputeHash(Latin1.GetBytes("Grüße aus Köln"))), (string)sentAtt["hash"]);
        }

        [Fact]
        public void SaveMessageEncryptsAttachmentTextAsUtf8()
        {
            byte[] key = Key(2);
            Gateway gateway = new Gateway();

            new beAApi().SaveMessage(Client(gateway), "bex1", new Messageinfo { betreff = "Entwurf" }, new List<attachment> { new attachment { name = "n.txt", data = "Schriftsatz – Entwurf" } },
                new MessageInitResponse { messageToken = "T-2", key = new MessageKey { value = Convert.ToBase64String(key) } });

            JToken data = gateway.Sent["encryptedData"];
            Assert.Equal("Entwurf", Decrypt(data["encSubject"], key, Encoding.UTF8));
            Assert.Equal("Schriftsatz – Entwurf", Decrypt(data["attachments"].Single(), key, Encoding.UTF8));
        }

        // A received message: subject under the session key (GCM); the container's data key under the session key; the container (GCM)
        // names the attachment's key; the attachment is AES-256-CBC with its IV in front of the data.
        private static string ReceivedMessage(byte[] pSessionKey, string pSubject, byte[] pAttachment, bool pTamperSubject)
        {
            byte[] dataKey = Key(3), attKey = Key(4), iv = Enumerable.Range(0, 16).Select(i => (byte)(200 - i)).ToArray();
            string container = "<osci:ContentContainer xmlns:osci=\"http://www.osci.de/2002/04/osci\" xmlns:xenc=\"http://www.w3.org/2001/04/xmlenc#\" "
                + "xmlns:ds=\"http://www.w3.org/2000/09/xmldsig#\"><xenc:EncryptedData><ds:KeyInfo><ds:MgmtData>" + Convert.ToBase64String(attKey)
                + "</ds:MgmtData></ds:KeyInfo><xenc:CipherData><xenc:CipherReference URI=\"cid:schriftsatz.pdf\"/></xenc:CipherData></xenc:EncryptedData></osci:ContentContainer>";
            byte[] cbc;
            using (Aes aes = Aes.Create())
            {
                aes.Key = attKey; aes.IV = iv; aes.Mode = CipherMode.CBC; aes.Padding = PaddingMode.PKCS7;
                cbc = aes.CreateEncryptor().TransformFinalBlock(pAttachment, 0, pAttachment.Length);
            }
            var encKey = CryptoUtil.encrypt_gcm_bytes(dataKey, pSessionKey);
            var encContainer = CryptoUtil.encrypt_gcm_bytes(Encoding.UTF8.GetBytes(container), dataKey);
            JObject subject = JObject.FromObject(Gcm(Encoding.UTF8.GetBytes(pSubject), pSessionKey));
            if (pTamperSubject) subject["tag"] = Convert.ToBase64String(new byte[16]);
            return JsonConvert.SerializeObject(new
            {
                messageId = "M-9",
                metaData = new { subject, sender = new { safeId = "DE.BRAK.1" }, referenceNumber = "", referenceJustice = "" },
                encryptedObjects = new[] { new { enc_name = "project_coco", encKeyInfo = new { encKey = new { value = Convert.ToBase64String(encKey.Item1),
                    iv = Convert.ToBase64String(encKey.Item2), tag = Convert.ToBase64String(encKey.Item3) } },
                    enc_data = Convert.ToBase64String(encContainer.Item1), enc_iv = Convert.ToBase64String(encContainer.Item2), enc_tag = Convert.ToBase64String(encContainer.Item3) } },
                attachments = new[] { new { reference = "schriftsatz.pdf", iv = "", tag = "", symEncAlgorithm = "http://www.w3.org/2001/04/xmlenc#aes256-cbc",
                    type = "application/pdf", data = Convert.ToBase64String(iv.Concat(cbc).ToArray()) } }
            });
        }

        [Fact]
        public void GetMessageDecryptsSubjectContainerAndCbcAttachment()
        {
            byte[] session = Key(5), pdf = Encoding.ASCII.GetBytes("%PDF-1.4 Schriftsatz vom 3. Mai");
            Gateway gateway = new Gateway { Answer = ReceivedMessage(session, "Mahnbescheid 12/25", pdf, false) };

            GetMessageResponse msg = new beAApi().GetMessage(Client(gateway), "bex1", Convert.ToBase64String(session), "tok", "M-9");

            Assert.Equal("M-9", (string)gateway.Sent["messageId"]);
            Assert.Equal("Mahnbescheid 12/25", msg.decSubject);
            Assert.Contains("cid:schriftsatz.pdf", msg.decryptedObjects.Single().data);
            GetMessageResponse.DecryptedAttachment att = msg.decryptedAttachments.Single();
            Assert.Equal("schriftsatz.pdf", att.name);
            Assert.Equal(pdf, att.data);
        }

        [Fact]
        public void GetMessageRejectsATamperedSubject()
        {
            byte[] session = Key(6);
            Gateway gateway = new Gateway { Answer = ReceivedMessage(session, "Ladung", new byte[] { 1, 2, 3 }, true) };

            Assert.Throws<Org.BouncyCastle.Crypto.InvalidCipherTextException>(() => new beAApi().GetMessage(Client(gateway), "bex1", Convert.ToBase64String(session), "tok", "M-9"));
        }
    }
}
