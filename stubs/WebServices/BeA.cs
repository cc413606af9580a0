// Stand-in for the beA gateway: certificate login in three steps, sessions, postboxes and folders, identity search, init/send/save/validate and get message.
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;
using System.Text;
using System.Text.Json.Nodes;
using System.Xml.Linq;
using static Program;

public static class BeA
{
    class User { public string SafeId; public JsonObject Identity; }
    class Session { public User User; public byte[] Key; }
    class Folder { public string Id, Name, Type, SafeId, Parent; }
    class Draft { public Session Session; public JsonNode Info, Data; public byte[] Key; public List<string> Expected; }
    class Message { public string Id, FolderId, SafeId; public Draft Content; public DateTime Stored; }

    const string Gcm = "http://www.w3.org/2009/xmlenc11#aes256-gcm";
    static readonly XNamespace Osci = "http://www.osci.de/2002/04/osci", Xenc = "http://www.w3.org/2001/04/xmlenc#", Ds = "http://www.w3.org/2000/09/xmldsig#";
    static readonly Dictionary<string, string> CertNames = new() { ["2.5.4.3"] = "username", ["2.5.4.42"] = "firstname", ["2.5.4.4"] = "surname", ["2.5.4.7"] = "city", ["2.5.4.17"] = "postalcode", ["2.5.4.10"] = "organization", ["1.2.840.113549.1.9.1"] = "email" };
    static readonly Dictionary<string, string> SearchNames = new() { ["identitySafeId"] = "safeId", ["identityStatus"] = "status", ["identityType"] = "type", ["identityUsername"] = "username", ["identityFirstname"] = "firstname", ["identitySurname"] = "surname", ["identityPostalcode"] = "postalcode", ["identityCity"] = "city", ["identityChamberType"] = "chamber", ["identityChamberMembershipId"] = "chamberMembershipId", ["identityOfficeName"] = "organization" };
    static readonly Dictionary<string, Func<JsonNode, Res>> Calls = new()
    {
        ["bex_version"] = j => Ok(new { bex_Version = typeof(BeA).Assembly.GetName().Version.ToString() }),
        ["bea_login_step1"] = Step1, ["bea_login_step2"] = Step2, ["bea_login_step3"] = Step3,
        ["bea_check_session"] = j => Sessions.ContainsKey(Str(j, "token") ?? "") ? Ok(new { info = "session valid", token = Str(j, "token") }) : Fail("session invalid or expired"),
        ["bea_logout"] = j => Sessions.Remove(Str(j, "token") ?? "") ? Ok(new { info = "logged out" }) : NoSession(),
        ["bea_get_postboxes"] = j => Gated(j, s => Ok(new JsonObject { ["postboxes"] = new JsonArray(Postbox(s.User)), ["token"] = Str(j, "token") })),
        ["bea_get_folderstructure"] = j => Gated(j, s => Str(j, "postboxSafeId") == s.User.SafeId ? Ok(Postbox(s.User)) : Res.Json(403, new { error = "postbox not accessible" })),
        ["bea_add_folder"] = AddFolder, ["bea_get_folderoverview"] = Overview, ["bea_search"] = Search,
        ["bea_init_message"] = Init, ["bea_send_message"] = j => Store(j, true), ["bea_save_message"] = j => Store(j, false),
        ["bea_send_message_validation"] = Validate, ["bea_get_message"] = GetMessage,
    };
    static long Ids = 1000;
    static readonly Dictionary<string, User> Users = new();
    static readonly Dictionary<string, (string Thumbprint, byte[] Challenge, byte[] Validation)> Logins = new();
    static readonly Dictionary<string, (Session Session, byte[] Key)> Validations = new();
    static readonly Dictionary<string, Session> Sessions = new();
    static readonly Dictionary<string, Draft> Drafts = new(), Pending = new();
    static readonly List<Folder> Folders = new();
    static readonly List<Message> Messages = new();

    /// <summary>Every call is a POST whose form field j is the base64 of its JSON, under any base path; a client without a bex-ident is refused.</summary>
    public static void Register() => Route("POST", @".*/(?<call>bea_\w+|bex_\w+)", (r, m) =>
    {
        if (string.IsNullOrEmpty(r.Header("bex-ident"))) return Res.Json(401, new { error = "bex-ident missing" });
        if (!Calls.TryGetValue(m.Groups["call"].Value, out var lCall)) return Res.Json(404, new { error = "unknown call " + m.Groups["call"].Value });
        JsonNode j;
        try
        {
            string lText = Encoding.UTF8.GetString(Convert.FromBase64String((r.Form()["j"] ?? "").Replace(' ', '+')));
            j = lText == "" ? new JsonObject() : JsonNode.Parse(lText, new JsonNodeOptions { PropertyNameCaseInsensitive = true });
        }
        catch (Exception) { return Res.Json(400, new { error = "j is not base64 JSON" }); }
        return lCall(j);
    });

    static string B64(byte[] pData) => Convert.ToBase64String(pData);
    static string NewToken() => B64(RandomNumberGenerator.GetBytes(24)).Replace('+', '-').Replace('/', '_');
    static string NewId() => (++Ids).ToString();
    static Res Ok(object pBody) => Res.Json(200, pBody is JsonNode n ? n.ToJsonString() : pBody);
    static Res Fail(string pError) => Res.Json(200, new { error = pError });
    static Res NoSession() => Res.Json(401, new { error = "session invalid or expired" });
    static Res Gated(JsonNode j, Func<Session, Res> pCall) => Sessions.TryGetValue(Str(j, "token") ?? "", out var s) ? pCall(s) : NoSession();
    static User Owner(string pSafeId) => Users.Values.FirstOrDefault(u => u.SafeId == pSafeId);
    static string FolderOf(string pSafeId, string pType) => Folders.First(f => f.SafeId == pSafeId && f.Type == pType).Id;
    static List<string> Receivers(JsonNode pInfo) => (pInfo?["receivers"] as JsonArray ?? new()).Select(x => (string)x).Where(x => !string.IsNullOrEmpty(x)).Distinct().ToList();
    static JsonArray Array(IEnumerable<JsonNode> pItems) => new(pItems.ToArray());
    static JsonArray Attachments(Draft d) => d.Data?["attachments"] as JsonArray ?? new();
    static string Flag(JsonNode pInfo, string pName) => pInfo?[pName]?.ToJsonString() ?? "false";

    static (string Value, string Iv, string Tag) Seal(byte[] pPlain, byte[] pKey)
    {
        byte[] n = RandomNumberGenerator.GetBytes(12), c = new byte[pPlain.Length], t = new byte[16];
        using (var g = new AesGcm(pKey, 16)) g.Encrypt(n, pPlain, c, t);
        return (B64(c), B64(n), B64(t));
    }

    static JsonObject Sealed(byte[] pPlain, byte[] pKey, string pField = "value") { var s = Seal(pPlain, pKey); return new() { [pField] = s.Value, ["iv"] = s.Iv, ["tag"] = s.Tag }; }

    static byte[] Open(JsonNode pEnc, byte[] pKey)
    {
        byte[] c = Convert.FromBase64String(Str(pEnc, "data")), p = new byte[c.Length];
        using (var g = new AesGcm(pKey, 16)) g.Decrypt(Convert.FromBase64String(Str(pEnc, "iv")), c, Convert.FromBase64String(Str(pEnc, "tag")), p);
        return p;
    }

    /// <summary>Subject then attachments, as the gateway reads them with the message key.</summary>
    static List<byte[]> Plain(Draft d) => Attachments(d).Select(a => Open(a, d.Key)).Prepend(Open(d.Data["encSubject"], d.Key)).ToList();
    /// <summary>The client sends subject and names XML-escaped; readers get the text.</summary>
    static byte[] Subject(Draft d) => Encoding.UTF8.GetBytes(Text(Encoding.UTF8.GetString(Open(d.Data["encSubject"], d.Key))));
    static string Text(string pXml) => System.Net.WebUtility.HtmlDecode(pXml);

    static Res Step1(JsonNode j)
    {
        string lThumbprint = Str(j, "thumbprint");
        if (string.IsNullOrEmpty(lThumbprint)) return Fail("thumbprint missing");
        string lToken = NewToken();
        Logins[lToken] = (lThumbprint.ToUpperInvariant(), RandomNumberGenerator.GetBytes(32), RandomNumberGenerator.GetBytes(32));
        return Ok(new { tokenPAOS = lToken, challengeVal = B64(Logins[lToken].Challenge), challengeValidation = B64(Logins[lToken].Validation) });
    }

    /// <summary>The certificate must be the one step 1 named and have signed both challenges (SHA-256, PKCS#1); session and validation keys come back encrypted to it (RSA-OAEP).</summary>
    static Res Step2(JsonNode j)
    {
        if (!Logins.Remove(Str(j, "tokenPAOS") ?? "", out var l)) return Fail("tokenPAOS unknown or used");
        X509Certificate2 lCert;
        try { lCert = X509CertificateLoader.LoadCertificate(Convert.FromBase64String(Str(j, "userCert") ?? "")); }
        catch (Exception) { return Fail("userCert is not a certificate"); }
        using RSA lRsa = lCert.GetRSAPublicKey();
        if (lCert.Thumbprint != l.Thumbprint) return Fail("userCert does not match the thumbprint");
        if (lRsa == null || !Signed(lRsa, l.Challenge, Str(j, "challengeSigned")) || !Signed(lRsa, l.Validation, Str(j, "validationSigned"))) return Fail("challenge not signed with the certificate's key");
        if (!Users.TryGetValue(l.Thumbprint, out var u)) Users[l.Thumbprint] = u = NewUser(lCert);
        var s = new Session { User = u, Key = RandomNumberGenerator.GetBytes(32) };
        byte[] lValidKey = RandomNumberGenerator.GetBytes(32);
        string lToken = NewToken();
        Validations[lToken] = (s, lValidKey);
        return Ok(new { safeId = u.SafeId, sessionKey = B64(lRsa.Encrypt(s.Key, RSAEncryptionPadding.OaepSHA1)), tokenValidation = lToken, validationKey = B64(lRsa.Encrypt(lValidKey, RSAEncryptionPadding.OaepSHA1)) });
    }

    static bool Signed(RSA pKey, byte[] pData, string pSignature)
    {
        try { return pKey.VerifyData(pData, Convert.FromBase64String(pSignature ?? ""), HashAlgorithmName.SHA256, RSASignaturePadding.Pkcs1); }
        catch (FormatException) { return false; }
    }

    /// <summary>Step 3 takes the decrypted validation key (base64) back and opens the session.</summary>
    static Res Step3(JsonNode j)
    {
        if (!Validations.Remove(Str(j, "tokenValid") ?? "", out var v)) return Fail("tokenValid unknown or used");
        if (Str(j, "validKey") != B64(v.Key)) return Fail("validKey does not match");
        string lToken = NewToken();
        Sessions[lToken] = v.Session;
        return Ok(new { postboxes = new[] { v.Session.User.SafeId }, token = lToken });
    }

    /// <summary>A certificate's first login makes its identity (from the subject) and its postbox with the four standard folders.</summary>
    static User NewUser(X509Certificate2 pCert)
    {
        var u = new User { SafeId = "DE.BRAK." + pCert.Thumbprint[..8] + "-" + pCert.Thumbprint[8..16] };
        u.Identity = new JsonObject { ["safeId"] = u.SafeId };
        foreach (var n in pCert.SubjectName.EnumerateRelativeDistinguishedNames())
            if (CertNames.TryGetValue(n.GetSingleElementType().Value, out var lName)) u.Identity[lName] = n.GetSingleElementValue();
        foreach (var (lType, lName) in new[] { ("INBOX", "Posteingang"), ("SENT", "Gesendet"), ("DRAFTS", "Entwürfe"), ("TRASH", "Papierkorb") })
            Folders.Add(new Folder { Id = NewId(), Name = lName, Type = lType, SafeId = u.SafeId, Parent = "" });
        return u;
    }

    static JsonObject FolderJson(Folder f) => new() { ["id"] = f.Id, ["name"] = f.Name, ["postboxSafeId"] = f.SafeId, ["type"] = f.Type, ["parentFolderId"] = f.Parent };
    static JsonObject Postbox(User u) => new() { ["displayName"] = Str(u.Identity, "username") ?? u.SafeId, ["postboxSafeId"] = u.SafeId, ["folder"] = Array(Folders.Where(f => f.SafeId == u.SafeId).Select(FolderJson)) };

    static Res AddFolder(JsonNode j) => Gated(j, s =>
    {
        Folder lParent = Folders.FirstOrDefault(f => f.Id == Str(j, "parentFolderId") && f.SafeId == s.User.SafeId);
        if (lParent == null) return Res.Json(403, new { error = "parent folder not in the postbox" });
        if (string.IsNullOrWhiteSpace(Str(j, "newFolderName"))) return Res.Json(400, new { error = "newFolderName missing" });
        var f = new Folder { Id = NewId(), Name = Str(j, "newFolderName"), Type = "USER", SafeId = s.User.SafeId, Parent = lParent.Id };
        Folders.Add(f);
        return Ok(FolderJson(f));
    });

    /// <summary>A folder's messages with the subject encrypted under the reader's session key.</summary>
    static Res Overview(JsonNode j) => Gated(j, s =>
    {
        if (!Folders.Any(f => f.Id == Str(j, "folderId") && f.SafeId == s.User.SafeId)) return Res.Json(403, new { error = "folder not in the postbox" });
        return Ok(new JsonObject { ["token"] = Str(j, "token"), ["messages"] = Array(Messages.Where(m => m.FolderId == Str(j, "folderId")).Select(m => new JsonObject
        {
            ["messageId"] = m.Id, ["folderId"] = m.FolderId, ["encSubject"] = Sealed(Subject(m.Content), s.Key), ["sender"] = m.Content.Session.User.Identity.DeepClone(),
            ["addressees"] = Array(Receivers(m.Content.Info).Select(r => Owner(r).Identity.DeepClone())), ["attachments"] = Attachments(m.Content).Count.ToString(),
            ["referenceNumber"] = Str(m.Content.Info, "aktz_rcv"), ["referenceNumberJustice"] = Str(m.Content.Info, "aktz_sender"), ["urgent"] = Flag(m.Content.Info, "dringend"),
            ["checkRequired"] = Flag(m.Content.Info, "pruefen"), ["sent"] = m.Stored.ToString("s"), ["received"] = m.Stored.ToString("s"), ["symEncAlgorithm"] = Gcm
        })) });
    });

    /// <summary>Identities of the gateway's users; every criterion given must start the field it names (case ignored).</summary>
    static Res Search(JsonNode j) => Gated(j, s =>
    {
        var lGiven = SearchNames.Where(n => !string.IsNullOrEmpty(Str(j, n.Key))).ToList();
        var lFound = Users.Values.Where(u => lGiven.All(n => Str(u.Identity, n.Value)?.StartsWith(Str(j, n.Key), StringComparison.OrdinalIgnoreCase) == true));
        return Ok(new JsonObject { ["token"] = Str(j, "token"), ["results"] = Array(lFound.Select(u => u.Identity.DeepClone())) });
    });

    /// <summary>Opens a message from the caller's postbox to known receivers; the message key comes back in key.value.</summary>
    static Res Init(JsonNode j) => Gated(j, s =>
    {
        if (Str(j, "postboxSafeId") != s.User.SafeId) return Fail("postbox not accessible");
        List<string> lUnknown = Receivers(j["messageInfo"]).Where(r => Owner(r) == null).ToList();
        if (lUnknown.Count > 0) return Fail("unknown receiver " + string.Join(", ", lUnknown));
        string lToken = NewToken();
        Drafts[lToken] = new Draft { Session = s, Info = j["messageInfo"]?.DeepClone(), Key = RandomNumberGenerator.GetBytes(32) };
        return Ok(new { messageToken = lToken, key = new { value = B64(Drafts[lToken].Key) } });
    });

    /// <summary>Keeps the encrypted data as sent once it opens with the message key. Save files it in Drafts; send asks the sender to decrypt one SHA-256 per part first.</summary>
    static Res Store(JsonNode j, bool pSend)
    {
        if (!Drafts.TryGetValue(Str(j, "messageToken") ?? "", out var d)) return Fail("messageToken unknown or used");
        d.Data = j["encryptedData"]?.DeepClone();
        List<byte[]> lParts;
        try { lParts = Plain(d); }
        catch (Exception) { return Fail("encryptedData does not open with the message key"); }
        if (pSend && Receivers(d.Info).Count == 0) return Fail("no receiver");
        Drafts.Remove(Str(j, "messageToken"));
        if (!pSend) return Ok(new { info = "saved", messageId = Deliver(d, d.Session.User.SafeId, "DRAFTS").Id });
        string lToken = NewToken();
        d.Expected = lParts.Select(p => B64(SHA256.HashData(p))).ToList();
        Pending[lToken] = d;
        return Ok(new JsonObject { ["validationTokenMSG"] = lToken, ["validations"] = Array(d.Expected.Select((h, i) => { var v = Sealed(Convert.FromBase64String(h), d.Session.Key, "data"); v["id"] = i.ToString(); return v; })) });
    }

    static Message Deliver(Draft d, string pSafeId, string pType)
    {
        var m = new Message { Id = NewId(), FolderId = FolderOf(pSafeId, pType), SafeId = pSafeId, Content = d, Stored = DateTime.Now };
        Messages.Add(m);
        return m;
    }

    /// <summary>Every validation must come back decrypted; then the message goes to each receiver's inbox and the sender's sent folder.</summary>
    static Res Validate(JsonNode j)
    {
        if (!Pending.TryGetValue(Str(j, "validationTokenMSG") ?? "", out var d)) return Fail("validationTokenMSG unknown or used");
        var lGot = (j["validations"] as JsonArray ?? new()).ToLookup(v => Str(v, "id"), v => Str(v, "data"));
        if (d.Expected.Where((h, i) => !lGot[i.ToString()].Contains(h)).Any()) return Fail("validations do not match: message not sent");
        Pending.Remove(Str(j, "validationTokenMSG"));
        foreach (string r in Receivers(d.Info)) Deliver(d, r, "INBOX");
        return Ok(new { info = "sent", messageId = Deliver(d, d.Session.User.SafeId, "SENT").Id });
    }

    /// <summary>The subject re-encrypted under the reader's session key; attachments as sent, their key in a project_coco container and the body in beaMessage.json, each under a fresh key the session key wraps.</summary>
    static Res GetMessage(JsonNode j) => Gated(j, s =>
    {
        Message m = Messages.FirstOrDefault(x => x.Id == Str(j, "messageId") && x.SafeId == s.User.SafeId);
        if (m == null) return Fail("message not found in the postbox");
        Draft d = m.Content;
        byte[] lSubject = Subject(d);
        var lKeys = new XElement(Osci + "ContentContainer", Attachments(d).Select(a => new XElement(Xenc + "EncryptedData", new XElement(Ds + "KeyInfo", new XElement(Ds + "MgmtData", B64(d.Key))),
            new XElement(Xenc + "CipherData", new XElement(Xenc + "CipherReference", new XAttribute("URI", "cid:" + Text(Str(a, "name"))))))));
        string lBody = new JsonObject { ["messageSubject"] = Encoding.UTF8.GetString(lSubject), ["messageBody"] = Str(d.Info, "msg_text") }.ToJsonString();
        var lMessage = new XElement(Osci + "ContentContainer", new XElement(Osci + "Content", new XElement(Osci + "Base64Content", B64(Encoding.UTF8.GetBytes(lBody)))));
        JsonObject Person(User u) => new() { ["safeId"] = u.SafeId, ["name"] = Str(u.Identity, "username") };
        return Ok(new JsonObject
        {
            ["messageId"] = m.Id, ["token"] = Str(j, "token"), ["symEncAlgorithm"] = Gcm,
            ["metaData"] = new JsonObject
            {
                ["subject"] = Sealed(lSubject, s.Key), ["sender"] = Person(d.Session.User), ["addressees"] = Array(Receivers(d.Info).Select(r => Person(Owner(r)))),
                ["referenceNumber"] = Str(d.Info, "aktz_rcv") ?? "", ["referenceJustice"] = Str(d.Info, "aktz_sender") ?? "", ["urgent"] = Flag(d.Info, "dringend"), ["checkRequired"] = Flag(d.Info, "pruefen"),
                ["eebAngefordert"] = Flag(d.Info, "eeb_erforderlich"), ["created"] = m.Stored.ToString("s"), ["zugegangen"] = m.Stored.ToString("s")
            },
            ["encryptedObjects"] = new JsonArray(Packed("project_coco", lKeys, s), Packed("beaMessage.json", lMessage, s)),
            ["attachments"] = Array(Attachments(d).Select(a => new JsonObject { ["reference"] = Text(Str(a, "name")), ["iv"] = Str(a, "iv"), ["tag"] = Str(a, "tag"), ["data"] = Str(a, "data"), ["key"] = "",
                ["symEncAlgorithm"] = Gcm, ["type"] = Str(a, "att_type"), ["sizeKB"] = a["sizeKB"]?.DeepClone(), ["hashValue"] = Str(a, "hash") }))
        });
    });

    static JsonObject Packed(string pName, XElement pContainer, Session pReader)
    {
        byte[] lKey = RandomNumberGenerator.GetBytes(32);
        var c = Seal(Encoding.UTF8.GetBytes(pContainer.ToString(SaveOptions.DisableFormatting)), lKey);
        return new() { ["enc_name"] = pName, ["enc_data"] = c.Value, ["enc_iv"] = c.Iv, ["enc_tag"] = c.Tag, ["encKeyInfo"] = new JsonObject { ["safeId"] = pReader.User.SafeId, ["encKey"] = Sealed(lKey, pReader.Key) } };
    }
}
