// Stand-in for the OIC claims portal's claims API under /oic (claims, messages, attachments, notifications, assignments, decisions); /oic/_admin plays the compensator.
using System.Globalization;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;
using static Program;

public static class Oic
{
    class Claim { public string Token; public JsonObject Data; }
    class Refusal : Exception { public Res Res; public Refusal(Res pRes) => Res = pRes; }

    const string Api = "/oic/claims/api";
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    static readonly Dictionary<string, Claim> Claims = new();
    static readonly List<JsonObject> Messages = new(), Attachments = new(), Notifications = new(), Assignments = new();
    static readonly List<string> ProUserTurns = new();
    static readonly string[] Sections = { "personalInformation", "signatoryDetails", "accident", "witness", "defendant", "otherVehicles", "medicalInformation", "losses" };
    static int Count;

    public static void Register()
    {
        Call("POST", "/claim", SubmitClaim);
        Call("GET", "/claim/(?<id>[^/]+)", (r, m, t) => Find(t, m.Groups["id"].Value).Data.ToJsonString());
        Call("POST", "/messages", PostMessage);
        Call("GET", "/messages", (r, m, t) => Results(Messages, Find(t, r.Query["claimID"]), Info));
        Call("GET", "/messages/(?<id>[^/]+)", (r, m, t) => Item(Messages, m.Groups["id"].Value, t, x => new JsonObject { ["messageInfo"] = Info(x), ["author"] = Str(x, "author"), ["note"] = Str(x, "note") }));
        Call("POST", "/attachments", PostAttachments);
        Call("GET", "/attachments", (r, m, t) => Results(Attachments, Find(t, r.Query["claimID"]), Info));
        Call("GET", "/attachments/(?<id>[^/]+)", (r, m, t) => Item(Attachments, m.Groups["id"].Value, t, x => new JsonObject { ["fileInfo"] = Info(x), ["fileStream"] = Str(x, "fileStream"), ["createdFileName"] = Str(x, "id") + "_" + Str(x, "fileName") }));
        Call("GET", "/notifications", (r, m, t) => Mine(Notifications, t, Day(r.Query["dateFrom"], "dateFrom"), Day(r.Query["dateTo"], "dateTo").AddDays(1), "notifications").ToJsonString());
        Call("GET", "/assignments", (r, m, t) => { JsonObject o = Mine(Assignments, t, Day(r.Query["dateFrom"], "dateFrom"), DateTime.MaxValue, "assignments"); o["dateFrom"] = r.Query["dateFrom"]; return o.ToJsonString(); });
        Action("/claim/submitClaim", "Pending-New", CompleteClaim);
        Action("/assignments/withdrawClaim", "Pending-.+", (b, c) => { Set(c.Data, "claimDetails", "withdrawalMotivation", b["withdrawalMotivation"]); Set(c.Data, "claimDetails", "withdrawalReason", b["withdrawalReason"]); return "Resolved-Withdrawn"; }, false);
        Action("/assignments/acknowledgeDispute", "Pending-Acknowledgement", (b, c) => "Pending-Medical");
        Action("/assignments/deniedLiability", "Pending-LiabilityRejected", DeniedLiability);
        Action("/assignments/prouserCDLUnresolvedLiability", "Pending-LiabilityCourtList", CourtQuestions);
        Action("/assignments/prouserCourtDocumentList", "Pending-(Offer|Fees|OfferFees)CourtList", CourtQuestions);
        Action("/assignments/postDocumentsToCourt", "Pending-(Liability|Offer|Fees|OfferFees)ListAccept", PostToCourt);
        Action("/assignments/acceptOfferDecision", "Pending-ReviewOffer", AcceptOffer);
        Action("/assignments/rejectOfferDecision", "Pending-ReviewOffer", RejectOffer);
        Action("/assignments/waitOutPrognosisOfferDecision", "Pending-ReviewOffer", (b, c) => { Set(c.Data, "losses", "offerAccepted", b["offerAccepted"]); return "Pending-WaitPrognosisOffer"; });
        Action("/assignments/acceptFeesDecision", "Pending-ReviewFeesOffer", AcceptFees);
        Action("/assignments/acceptZeroFeesDecision", "Pending-ReviewFeesOffer", AcceptZeroFees);
        Route("POST", "/oic/_admin/claims/(?<id>[^/]+)", Compensator);
    }

    static string Now() => DateTime.Now.ToString("s", Inv);
    static decimal Num(JsonNode pNode, string pName) => pNode?[pName] is JsonValue v && (v.TryGetValue(out decimal d) || decimal.TryParse(v.ToString(), NumberStyles.Number, Inv, out d)) ? d : 0;
    static bool Yes(JsonNode pNode, string pName) => Regex.IsMatch(pNode?[pName]?.ToString() ?? "", "^(true|yes|y)$", RegexOptions.IgnoreCase);
    static Refusal Error(int pStatus, string pId, string pMessage, params (string Path, string Text)[] pInvalid) => new(Res.Json(pStatus, new { code = pStatus.ToString(), description = pMessage,
        content = new { code = pId, description = pMessage, content = new { errors = new[] { new { ID = pId, message = pMessage, ValidationMessages = pInvalid.Select(v => new { v.Path, ValidationMessage = v.Text }) } } } } }));
    static Refusal Invalid(params (string Path, string Text)[] pInvalid) => Error(400, "VALIDATION_FAILED", "The request is not valid", pInvalid);
    static Refusal NotFound(string pWhat) => new(Res.Json(404, new { code = "404", description = "Not Found", content = pWhat + " was not found" }));

    /// <summary>A client route: a bearer token is required; a Refusal becomes its answer.</summary>
    static void Call(string pMethod, string pPath, Func<Req, Match, string, string> pHandler) => Route(pMethod, Api + pPath, (r, m) =>
    {
        string h = r.Header("Authorization");
        if (h == null || !h.StartsWith("Bearer ") || h[7..].Trim() == "") return Res.Json(401, new { error = "Unauthorized: a bearer token is required" });
        try { return Res.Json(200, pHandler(r, m, h[7..].Trim())); }
        catch (Refusal ex) { return ex.Res; }
    });

    /// <summary>A step on a claim, allowed while its status matches pFrom; pDo changes the claim and gives its next status. pTurn: the pro user is due to act in each pFrom status.</summary>
    static void Action(string pPath, string pFrom, Func<JsonObject, Claim, string> pDo, bool pTurn = true)
    {
        if (pTurn) ProUserTurns.Add(pFrom);
        Call("POST", pPath, (r, m, t) =>
        {
            if (Clean(r.Json()) is not JsonObject b) throw Invalid(("", "A JSON body is required"));
            Claim c = Find(t, Str(b, "claimID"));
            string lStatus = Str(c.Data, "claimStatus");
            if (!Regex.IsMatch(lStatus, "^(" + pFrom + ")$")) throw Error(409, "INVALID_CLAIM_STATUS", $"{pPath[(pPath.LastIndexOf('/') + 1)..]} is not allowed while the claim is {lStatus}");
            SetStatus(c, pDo(b, c));
            return "{\"ActionStatus\":\"Success\"}";
        });
    }

    static JsonNode Clean(JsonNode pNode)
    {
        if (pNode is JsonObject o) foreach (var p in o.ToList()) { if (p.Value == null) o.Remove(p.Key); else Clean(p.Value); }
        else if (pNode is JsonArray a) foreach (var i in a) Clean(i);
        return pNode;
    }

    static void Merge(JsonObject pInto, JsonObject pFrom)
    {
        foreach (var p in pFrom.ToList())
            if (p.Value is JsonObject o && pInto[p.Key] is JsonObject t) Merge(t, o);
            else pInto[p.Key] = p.Value?.DeepClone();
    }

    static void Set(JsonObject pClaim, string pSection, string pName, JsonNode pValue)
    {
        if (pClaim[pSection] is not JsonObject s) pClaim[pSection] = s = new JsonObject();
        s[pName] = pValue?.DeepClone();
    }

    static Claim Find(string pToken, string pId) => pId != null && Claims.TryGetValue(pId, out Claim c) && c.Token == pToken ? c : throw NotFound("Claim " + pId);

    static DateTime Day(string pText, string pName) => DateTime.TryParse(pText, Inv, DateTimeStyles.None, out DateTime d) ? d.Date : throw Invalid((pName, pName + " must be a date"));

    static string Author(Claim c) => c.Data["signatoryDetailsProuserOrUnrepuser"] is JsonNode s ? $"{Str(s, "firstName")} {Str(s, "lastName")}" : null;

    static void SetStatus(Claim c, string pStatus)
    {
        string lNow = Now(), lId = Str(c.Data, "claimID");
        c.Data["claimStatus"] = pStatus;
        c.Data["statusChangeDateTime"] = lNow;
        if (pStatus.StartsWith("Resolved-")) c.Data["claimResolvedDate"] = lNow;
        Assignments.RemoveAll(a => Str(a, "claimID") == lId);
        Notifications.Add(new JsonObject { ["notificationID"] = "N" + ++Count, ["claimID"] = lId, ["notificationType"] = pStatus, ["createdDateTime"] = lNow });
        if (ProUserTurns.Any(t => Regex.IsMatch(pStatus, "^(" + t + ")$")))
            Assignments.Add(new JsonObject { ["assignmentID"] = "A" + ++Count, ["claimID"] = lId, ["claimStatus"] = pStatus, ["assignmentType"] = pStatus[(pStatus.IndexOf('-') + 1)..], ["instructions"] = Str(c.Data, "claimNote"), ["createdDateTime"] = lNow });
    }

    static JsonObject Mine(List<JsonObject> pList, string pToken, DateTime pFrom, DateTime pTo, string pName) => new()
    {
        [pName] = new JsonArray(pList.Where(x => Claims[Str(x, "claimID")].Token == pToken && DateTime.Parse(Str(x, "createdDateTime"), Inv) is var d && d >= pFrom && d < pTo).Select(x => x.DeepClone()).ToArray())
    };

    static JsonObject Info(JsonObject x) => new() { ["id"] = Str(x, "id"), ["category"] = Str(x, "category"), ["author"] = Str(x, "author"), ["createdDateTime"] = Str(x, "createdDateTime"), ["fileName"] = Str(x, "fileName") };
    static string Results(List<JsonObject> pList, Claim c, Func<JsonObject, JsonObject> pInfo) => new JsonObject { ["results"] = new JsonArray(pList.Where(x => Str(x, "claimID") == Str(c.Data, "claimID")).Select(pInfo).ToArray()) }.ToJsonString();
    static string Item(List<JsonObject> pList, string pId, string pToken, Func<JsonObject, JsonObject> pShape) => pList.FirstOrDefault(x => Str(x, "id") == pId && Claims[Str(x, "claimID")].Token == pToken) is JsonObject x ? pShape(x).ToJsonString() : throw NotFound("Item " + pId);

    /// <summary>A new claim (Pending-New) from the claimant's details; its compensator is the defendant's insurer where known.</summary>
    static string SubmitClaim(Req r, Match m, string t)
    {
        JsonObject b = Clean(r.Json()) as JsonObject ?? new JsonObject();
        var lInvalid = new List<(string, string)>();
        foreach (string p in new[] { "personalInformation.firstName", "personalInformation.lastName", "personalInformation.dateOfBirth", "accident.accidentDate", "signatoryDetails.firstName", "signatoryDetails.lastName" })
            if (string.IsNullOrWhiteSpace(Str(b[p.Split('.')[0]], p.Split('.')[1]))) lInvalid.Add(("." + p, "Value is required"));
        foreach (string p in new[] { "personalInformation.dateOfBirth", "accident.accidentDate" })
            if (Str(b[p.Split('.')[0]], p.Split('.')[1]) is string s && !(DateTime.TryParseExact(s, "yyyy-MM-dd", Inv, DateTimeStyles.None, out DateTime d) && d <= DateTime.Today)) lInvalid.Add(("." + p, "Must be a date (yyyy-MM-dd) not in the future"));
        if (lInvalid.Count > 0) throw Invalid(lInvalid.ToArray());
        string lId = "OIC" + (++Count).ToString("D7");
        var c = new Claim { Token = t, Data = new JsonObject { ["claimID"] = lId, ["claimCreatedDate"] = Now() } };
        Claims[lId] = c;
        Take(c, b);
        SetStatus(c, "Pending-New");
        return new JsonObject { ["claimID"] = lId, ["compensator"] = Str(c.Data, "compensatorOrgName") }.ToJsonString();
    }

    static void Take(Claim c, JsonObject b)
    {
        foreach (string s in Sections)
            if (b[s] != null) c.Data[s == "signatoryDetails" ? "signatoryDetailsProuserOrUnrepuser" : s] = b[s].DeepClone();
        c.Data["compensatorOrgName"] = Str(c.Data["defendant"], "insurerName");
    }

    static string CompleteClaim(JsonObject b, Claim c)
    {
        if (!Yes(b, "signedSCNF") || !Yes(b, "isSignedSCNFAccurate")) throw Invalid((".signedSCNF", "The claimant must sign the claim notification form and confirm it is accurate"));
        if (Yes(b, "isCaseToBeUpdated")) Take(c, b);
        c.Data["signedDetails"] = new JsonObject { ["isCaseToBeUpdated"] = Yes(b, "isCaseToBeUpdated"), ["signedSCNF"] = true, ["isSignedSCNFAccurate"] = true };
        c.Data["claimSubmittedDate"] = Now();
        return Str(c.Data, "compensatorOrgName") == null ? "Pending-CompensatorAssignment" : "Pending-Liability";
    }

    static string DeniedLiability(JsonObject b, Claim c)
    {
        if (string.IsNullOrWhiteSpace(Str(b, "claimantDecision"))) throw Invalid((".claimantDecision", "Value is required"));
        if (c.Data["claimDetails"]?["liability"] is not JsonObject) Set(c.Data, "claimDetails", "liability", new JsonObject());
        var l = (JsonObject)c.Data["claimDetails"]["liability"];
        l["claimantDecisionOnLiability"] = Str(b, "claimantDecision");
        l["claimantCommentOnLiabilityDecision"] = Str(b, "note");
        return Str(b, "claimantDecision").Equals("Accept", StringComparison.OrdinalIgnoreCase) ? "Resolved-RejectedLiability" : "Pending-LiabilityCourtList";
    }

    static string CourtQuestions(JsonObject b, Claim c)
    {
        b.Remove("claimID");
        c.Data["unresolvedAdditionalCourtQuestions"] = b.DeepClone();
        return Str(c.Data, "claimStatus").Replace("CourtList", "ListReview");
    }

    /// <summary>Sends the claim's own attachments to court; the claim resolves at court on what the list was for.</summary>
    static string PostToCourt(JsonObject b, Claim c)
    {
        string[] lIds = (b["documentIdList"] as JsonArray ?? new()).Select(d => Str(d, "documentId")).ToArray();
        var lDocs = lIds.Select(i => Attachments.FirstOrDefault(a => Str(a, "id") == i && Str(a, "claimID") == Str(c.Data, "claimID"))).ToArray();
        if (lIds.Length == 0) throw Invalid((".documentIdList", "At least one document is required"));
        if (lDocs.Contains(null)) throw Invalid(lIds.Where((i, n) => lDocs[n] == null).Select(i => (".documentIdList", $"Document {i} is not attached to this claim")).ToArray());
        c.Data["prouserDocumentList"] = new JsonObject { ["documentID"] = new JsonArray(lIds.Select(i => (JsonNode)i).ToArray()), ["category"] = new JsonArray(lDocs.Select(d => (JsonNode)Str(d, "category")).ToArray()) };
        return "Resolved-Court" + Regex.Match(Str(c.Data, "claimStatus"), "Pending-(Liability|Offer|Fees)").Groups[1].Value;
    }

    static string AcceptOffer(JsonObject b, Claim c)
    {
        if (!Yes(b, "offerAccepted")) throw Invalid((".offerAccepted", "An offer not accepted is rejected or waited out"));
        Set(c.Data, "losses", "offerAccepted", b["offerAccepted"]);
        c.Data["claimantOfferAccepted"] = true;
        if (b["signatoryDetails"] != null) c.Data["signatoryDetailsClaimant"] = b["signatoryDetails"].DeepClone();
        return "Resolved-Completed";
    }

    /// <summary>Counters the compensator's offer loss by loss; each item names a loss the offer holds.</summary>
    static string RejectOffer(JsonObject b, Claim c)
    {
        var lItems = (b["items"] as JsonArray ?? new()).OfType<JsonObject>().ToList();
        var lLosses = (c.Data["losses"]?["otherLosses"] as JsonArray ?? new()).OfType<JsonObject>().ToList();
        if (lItems.Count == 0) throw Invalid((".items", "At least one counter offer is required"));
        var lUnknown = lItems.Where(i => !lLosses.Any(l => Str(l, "category") == Str(i, "lossCategory"))).Select(i => (".items.lossCategory", $"The offer holds no {Str(i, "lossCategory")} loss")).ToArray();
        if (lUnknown.Length > 0) throw Invalid(lUnknown);
        foreach (JsonObject i in lItems)
        {
            JsonObject l = lLosses.First(x => Str(x, "category") == Str(i, "lossCategory"));
            l["counterOffer"] = Num(i, "counterOffer").ToString(Inv);
            l["counterOfferComment"] = Str(i, "reason");
            l["claimantValuation"] = Num(i, "claimantValuation");
            l["counterInjuryDuration"] = Str(i, "injuryDuration");
        }
        Set(c.Data, "losses", "offerAccepted", b["offerAccepted"]);
        Set(c.Data, "losses", "totalCounterOffer", lItems.Sum(i => Num(i, "counterOffer")).ToString(Inv));
        return "Pending-RespondCounter";
    }

    static string AcceptFees(JsonObject b, Claim c)
    {
        var lOffer = (b["offer"] as JsonArray ?? new()).ToList();
        bool lAccepted = Yes(b, "proposalAccepted");
        if (!lAccepted && lOffer.Count == 0) throw Invalid((".offer", "A counter proposal is required when the fees are not accepted"));
        Set(c.Data, "fees", "proposalAccepted", b["proposalAccepted"]);
        if (lAccepted) return "Resolved-Completed";
        Set(c.Data, "fees", "counterProposal", lOffer.Sum(o => Num(o, "amount")));
        c.Data["disputedFees"] = new JsonObject { ["disputingFor"] = new JsonArray(lOffer.Select(o => (JsonNode)new JsonObject { ["disputingFor"] = Str(o, "category") }).ToArray()) };
        return "Pending-RespondCounterFees";
    }

    static string AcceptZeroFees(JsonObject b, Claim c)
    {
        if (Num(c.Data["fees"], "feeProposalAmount") != 0) throw Invalid((".proposalAccepted", $"The fee proposal is {Str(c.Data["fees"], "feeProposalAmount")}, not zero"));
        Set(c.Data, "fees", "proposalAccepted", b["proposalAccepted"]);
        return "Resolved-Completed";
    }

    static string PostMessage(Req r, Match m, string t)
    {
        JsonNode b = r.Json();
        Claim c = Find(t, Str(b, "claimID"));
        if (string.IsNullOrWhiteSpace(Str(b, "note"))) throw Invalid((".note", "Value is required"));
        Messages.Add(new JsonObject { ["id"] = "M" + ++Count, ["claimID"] = Str(c.Data, "claimID"), ["category"] = Str(b, "category"), ["note"] = Str(b, "note"), ["author"] = Author(c), ["createdDateTime"] = Now() });
        return "{\"ActionStatus\":\"Success\"}";
    }

    static string PostAttachments(Req r, Match m, string t)
    {
        JsonNode b = r.Json();
        Claim c = Find(t, Str(b, "claimID"));
        var lDocs = (b?["documents"] as JsonArray ?? new()).ToList();
        var lInvalid = lDocs.SelectMany((d, n) => new[] { string.IsNullOrWhiteSpace(Str(d, "fileName")) ? ($".documents({n + 1}).fileName", "Value is required") : default,
            Convert.TryFromBase64String(Str(d, "fileStream") ?? "", new byte[(Str(d, "fileStream") ?? "").Length], out int k) && k > 0 ? default : ($".documents({n + 1}).fileStream", "The file must be base64 content") }).Where(v => v.Item1 != null).ToArray();
        if (lDocs.Count == 0 || lInvalid.Length > 0) throw Invalid(lDocs.Count == 0 ? new[] { (".documents", "At least one document is required") } : lInvalid);
        foreach (JsonNode d in lDocs)
            Attachments.Add(new JsonObject { ["id"] = "D" + ++Count, ["claimID"] = Str(c.Data, "claimID"), ["category"] = Str(d, "fileCategory"), ["fileName"] = Str(d, "fileName"), ["fileStream"] = Str(d, "fileStream"), ["author"] = Author(c), ["createdDateTime"] = Now() });
        return "{\"ActionStatus\":\"Success\"}";
    }

    /// <summary>The compensator's side: merges what it decides into the claim and moves it to the claimStatus given.</summary>
    static Res Compensator(Req r, Match m)
    {
        if (Clean(r.Json()) is not JsonObject b || Str(b, "claimStatus") is not string lStatus) return Res.Json(400, new { error = "a JSON body with claimStatus is required" });
        if (!Claims.TryGetValue(m.Groups["id"].Value, out Claim c)) return Res.Json(404, new { error = "no such claim" });
        b.Remove("claimStatus");
        Merge(c.Data, b);
        SetStatus(c, lStatus);
        return Res.Json(200, c.Data.ToJsonString());
    }
}
