// Stand-in for HMRC's APIs: OAuth, Hello, VAT (MTD), agent invitations, test users, fraud-header validation, monthly exchange-rate XML.
using System.Globalization;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using static Program;

public static class Hmrc
{
    class Token { public string ClientId, Scope, Refresh; public bool User; public DateTime Expires; }
    class Vat { public Dictionary<string, (JsonNode Return, DateTime Received)> Returns = new(); public List<(decimal Amount, DateTime Received)> Payments = new(); }

    const int Lifetime = 14400;
    static readonly DateTime MtdStart = new(2019, 4, 1);
    static long Bundle = 100000000000L;
    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    static readonly Dictionary<string, string> Clients = new();
    static readonly Dictionary<string, (string ClientId, string Redirect, string Scope)> Codes = new();
    static readonly Dictionary<string, Token> Tokens = new(), Refreshes = new();
    static readonly Dictionary<string, Vat> Vats = new();
    static readonly Dictionary<string, JsonArray> Rates = new();
    static readonly List<JsonNode> Invitations = new(), Users = new();
    static readonly string[] FraudHeaders = { "Gov-Client-Connection-Method", "Gov-Client-Device-ID", "Gov-Client-User-IDs", "Gov-Client-Timezone", "Gov-Client-Local-IPs", "Gov-Client-Local-IPs-Timestamp", "Gov-Client-MAC-Addresses", "Gov-Client-Screens", "Gov-Client-Window-Size", "Gov-Client-User-Agent", "Gov-Client-Multi-Factor", "Gov-Vendor-Version", "Gov-Vendor-License-IDs", "Gov-Vendor-Product-Name" };

    public static void Register()
    {
        Route("GET", "/oauth/authorize", Authorize);
        Route("POST", "/oauth/token", IssueToken);
        Route("POST", "/_admin/oauth/expire", (r, m) => { if (!Tokens.TryGetValue(r.Query["access_token"] ?? "", out var t)) return NotFound(); t.Expires = DateTime.UtcNow; return new Res(204, ""); });
        Route("GET", "/hello/user", (r, m) => Auth(r, true, out _) ?? Res.Json(200, new { message = "Hello User" }));
        Route("GET", @"/organisations/vat/(?<vrn>[^/]+)/obligations", (r, m) => VatCall(r, m, v => Obligations(r, v)));
        Route("POST", @"/organisations/vat/(?<vrn>[^/]+)/returns", (r, m) => VatCall(r, m, v => SubmitReturn(r, v)));
        Route("GET", @"/organisations/vat/(?<vrn>[^/]+)/returns/(?<key>[^/]+)", (r, m) => VatCall(r, m, v => v.Returns.TryGetValue(m.Groups["key"].Value, out var x) ? Res.Json(200, x.Return.ToJsonString()) : NotFound()));
        Route("GET", @"/organisations/vat/(?<vrn>[^/]+)/liabilities", (r, m) => VatCall(r, m, v => Liabilities(r, v)));
        Route("GET", @"/organisations/vat/(?<vrn>[^/]+)/payments", (r, m) => VatCall(r, m, v => Range(r, out var f, out var t) ?? List("payments", v.Payments.Where(p => p.Received >= f && p.Received <= t).Select(p => new JsonObject { ["amount"] = p.Amount, ["received"] = D(p.Received) }))));
        Route("POST", @"/_admin/vat/(?<vrn>\d{9})/payments", AddPayment);
        Route("POST", @"/agents/(?<arn>[^/]+)/invitations", Invite);
        Route("POST", @"/create-test-user/(?<type>[^/]+)", CreateUser);
        Route("GET", "/test/fraud-prevention-headers/validate", ValidateFraudHeaders);
        Route("GET", @"/softwaredevelopers/rates/exrates-monthly-(?<p>\d{4})\.xml", (r, m) => Rates.TryGetValue(m.Groups["p"].Value, out var a) ? new Res(200, RatesXml(m.Groups["p"].Value, a), "text/xml") : new Res(404, "Not Found", "text/plain"));
        Route("POST", @"/_admin/exrates/(?<p>\d{4})", (r, m) => r.Json() is JsonArray a ? Res.Json(201, (Rates[m.Groups["p"].Value] = a).ToJsonString()) : Error(400, "INVALID_REQUEST", "A JSON array of rates is required"));
    }

    static string NewId() => Guid.NewGuid().ToString("N");
    static string D(DateTime pDate) => pDate.ToString("yyyy-MM-dd", Inv);
    static decimal Num(JsonNode pNode, string pName) => pNode?[pName] is JsonValue v && v.TryGetValue(out decimal d) ? d : 0;
    static bool TryDate(string pText, out DateTime pDate) => DateTime.TryParseExact(pText, "yyyy-MM-dd", Inv, DateTimeStyles.None, out pDate);
    static Res Error(int pStatus, string pCode, string pMessage, object pErrors = null) => Res.Json(pStatus, pErrors == null ? new { code = pCode, message = pMessage } : new { code = pCode, message = pMessage, errors = pErrors });
    static Res NotFound() => Error(404, "NOT_FOUND", "The remote endpoint has indicated that no data can be found");
    static Res List(string pName, IEnumerable<JsonObject> pItems) { var a = new JsonArray(pItems.ToArray<JsonNode>()); return a.Count == 0 ? NotFound() : Res.Json(200, new JsonObject { [pName] = a }.ToJsonString()); }
    static string PeriodKey(DateTime pStart) => $"{pStart:yy}A{(pStart.Month + 2) / 3}";
    static DateTime PeriodStart(string pKey) => new(2000 + int.Parse(pKey[..2]), (pKey[3] - '1') * 3 + 1, 1);
    static DateTime PeriodEnd(DateTime pStart) => pStart.AddMonths(3).AddDays(-1);
    static DateTime Due(DateTime pStart) => PeriodEnd(pStart).AddMonths(1).AddDays(7);

    static Res Authorize(Req r, Match m)
    {
        string lClient = r.Query["client_id"], lRedirect = r.Query["redirect_uri"], lState = r.Query["state"];
        if (r.Query["response_type"] != "code" || string.IsNullOrEmpty(lClient) || string.IsNullOrEmpty(lRedirect)) return Res.Json(400, new { error = "invalid_request" });
        string lCode = NewId();
        Codes[lCode] = (lClient, lRedirect, r.Query["scope"] ?? "");
        return new Res(303, "", "text/plain", new() { ["Location"] = lRedirect + (lRedirect.Contains('?') ? "&" : "?") + "code=" + lCode + (lState == null ? "" : "&state=" + Uri.EscapeDataString(lState)) });
    }

    /// <summary>A client's secret is pinned at its first use; refresh tokens and codes are single-use.</summary>
    static Res IssueToken(Req r, Match m)
    {
        var f = r.Form();
        string lClient = f["client_id"], lSecret = f["client_secret"], lScope;
        if (string.IsNullOrEmpty(lClient) || string.IsNullOrEmpty(lSecret) || Clients.TryGetValue(lClient, out var s) && s != lSecret) return Res.Json(401, new { error = "invalid_client", error_description = "invalid client id or secret" });
        Clients[lClient] = lSecret;
        bool lUser = true;
        switch (f["grant_type"])
        {
            case "client_credentials": lScope = f["scope"] ?? ""; lUser = false; break;
            case "authorization_code":
                if (f["code"] == null || !Codes.Remove(f["code"], out var c) || c.ClientId != lClient || c.Redirect != f["redirect_uri"]) return Res.Json(400, new { error = "invalid_grant", error_description = "code is invalid" });
                lScope = c.Scope; break;
            case "refresh_token":
                if (f["refresh_token"] == null || !Refreshes.Remove(f["refresh_token"], out var t) || t.ClientId != lClient) return Res.Json(400, new { error = "invalid_grant", error_description = "refresh_token is invalid" });
                lScope = t.Scope; break;
            default: return Res.Json(400, new { error = "unsupported_grant_type" });
        }
        var lToken = new Token { ClientId = lClient, Scope = lScope, User = lUser, Expires = DateTime.UtcNow.AddSeconds(Lifetime), Refresh = lUser ? NewId() : null };
        string lAccess = NewId();
        Tokens[lAccess] = lToken;
        if (lUser) Refreshes[lToken.Refresh] = lToken;
        return Res.Json(200, lUser ? new { access_token = lAccess, refresh_token = lToken.Refresh, expires_in = Lifetime, scope = lScope, token_type = "bearer" } : new { access_token = lAccess, expires_in = Lifetime, scope = lScope, token_type = "bearer" });
    }

    static Res Auth(Req r, bool pUserRestricted, out Token pToken)
    {
        pToken = null;
        string h = r.Header("Authorization");
        if (h == null || !h.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase)) return Error(401, "MISSING_CREDENTIALS", "Authentication information is not provided");
        if (!Tokens.TryGetValue(h[7..].Trim(), out pToken) || pToken.Expires <= DateTime.UtcNow) return Error(401, "INVALID_CREDENTIALS", "Invalid Authentication information provided");
        return pUserRestricted && !pToken.User ? Error(401, "INCORRECT_ACCESS_TOKEN_TYPE", "Access token type is incorrect") : null;
    }

    static Res VatCall(Req r, Match m, Func<Vat, Res> pCall)
    {
        Res lDenied = Auth(r, true, out _);
        if (lDenied != null) return lDenied;
        string lVrn = m.Groups["vrn"].Value;
        if (!Regex.IsMatch(lVrn, @"^\d{9}$")) return Error(400, "VRN_INVALID", "The provided VRN is invalid");
        if (!Vats.TryGetValue(lVrn, out var v)) Vats[lVrn] = v = new Vat();
        return pCall(v);
    }

    static Res Range(Req r, out DateTime pFrom, out DateTime pTo)
    {
        if (!TryDate(r.Query["from"], out pFrom)) { pTo = default; return Error(400, "INVALID_DATE_FROM", "Invalid date from"); }
        if (!TryDate(r.Query["to"], out pTo)) return Error(400, "INVALID_DATE_TO", "Invalid date to");
        if (pTo < pFrom) return Error(400, "INVALID_DATE_RANGE", "Invalid date range");
        return (pTo - pFrom).TotalDays > 366 ? Error(400, "DATE_RANGE_TOO_LARGE", "The date of the requested return cannot be further than four years from the current date.") : null;
    }

    /// <summary>Calendar-quarter obligations; one is fulfilled (F) once its return is held. Status O alone lists open ones since MTD began.</summary>
    static Res Obligations(Req r, Vat v)
    {
        string lStatus = r.Query["status"];
        if (lStatus != null && lStatus != "O" && lStatus != "F") return Error(400, "INVALID_STATUS", "Invalid status");
        DateTime lFrom = MtdStart, lTo = DateTime.Today;
        if (lStatus != "O" || r.Query["from"] != null || r.Query["to"] != null)
        {
            Res lBad = Range(r, out lFrom, out lTo);
            if (lBad != null) return lBad;
        }
        var lList = new List<JsonObject>();
        for (DateTime q = new(lFrom.Year, (lFrom.Month - 1) / 3 * 3 + 1, 1); q <= lTo; q = q.AddMonths(3))
        {
            bool lMet = v.Returns.TryGetValue(PeriodKey(q), out var lReturn);
            if (lStatus != null && lStatus != (lMet ? "F" : "O")) continue;
            var o = new JsonObject { ["start"] = D(q), ["end"] = D(PeriodEnd(q)), ["due"] = D(Due(q)), ["status"] = lMet ? "F" : "O", ["periodKey"] = PeriodKey(q) };
            if (lMet) o["received"] = D(lReturn.Received);
            lList.Add(o);
        }
        return List("obligations", lList);
    }

    static Res SubmitReturn(Req r, Vat v)
    {
        JsonNode b = r.Json();
        string k = Str(b, "periodKey");
        if (b is not JsonObject || k == null || !Regex.IsMatch(k, @"^\d\dA[1-4]$")) return Error(400, "PERIOD_KEY_INVALID", "Invalid period key");
        if (!(b["finalised"] is JsonValue f && f.TryGetValue(out bool lFinal) && lFinal)) return Error(403, "NOT_FINALISED", "The return cannot be accepted without a declaration it is finalised");
        if (v.Returns.ContainsKey(k)) return Error(403, "DUPLICATE_SUBMISSION", "The VAT return was already submitted for the given period");
        decimal lTotal = Num(b, "totalVatDue"), lReclaimed = Num(b, "vatReclaimedCurrPeriod");
        var lErrors = new List<object>();
        if (lTotal != Num(b, "vatDueSales") + Num(b, "vatDueAcquisitions")) lErrors.Add(new { code = "VAT_TOTAL_VALUE", message = "totalVatDue should be equal to vatDueSales + vatDueAcquisitions", path = "/totalVatDue" });
        if (Num(b, "netVatDue") != Math.Abs(lTotal - lReclaimed)) lErrors.Add(new { code = "VAT_NET_VALUE", message = "netVatDue should be the difference between totalVatDue and vatReclaimedCurrPeriod", path = "/netVatDue" });
        if (lErrors.Count > 0) return Error(400, "INVALID_REQUEST", "Invalid request", lErrors);
        DateTime lNow = DateTime.UtcNow;
        v.Returns[k] = (b, lNow);
        string lStamp = lNow.ToString("yyyy-MM-dd'T'HH:mm:ss.fff'Z'", Inv), lBundle = (++Bundle).ToString();
        var lHeaders = new Dictionary<string, string> { ["Receipt-ID"] = Guid.NewGuid().ToString(), ["Receipt-Timestamp"] = lStamp };
        return Res.Json(201, lTotal > lReclaimed ? new { processingDate = lStamp, paymentIndicator = "BANK", formBundleNumber = lBundle, chargeRefNumber = "XM00" + lBundle[..10] } : new { processingDate = lStamp, paymentIndicator = "BANK", formBundleNumber = lBundle, chargeRefNumber = (string)null }, lHeaders);
    }

    /// <summary>Each return with VAT to pay is a liability; payments settle the oldest first.</summary>
    static Res Liabilities(Req r, Vat v)
    {
        Res lBad = Range(r, out var lFrom, out var lTo);
        if (lBad != null) return lBad;
        decimal lPaid = v.Payments.Sum(p => p.Amount);
        var lList = new List<JsonObject>();
        foreach (var x in v.Returns.OrderBy(x => x.Key, StringComparer.Ordinal).Where(x => Num(x.Value.Return, "totalVatDue") > Num(x.Value.Return, "vatReclaimedCurrPeriod")))
        {
            decimal lOwed = Num(x.Value.Return, "netVatDue"), lSettled = Math.Min(lPaid, lOwed);
            lPaid -= lSettled;
            DateTime s = PeriodStart(x.Key);
            if (PeriodEnd(s) >= lFrom && s <= lTo)
                lList.Add(new JsonObject { ["taxPeriod"] = new JsonObject { ["from"] = D(s), ["to"] = D(PeriodEnd(s)) }, ["type"] = "VAT Return Debit Charge", ["originalAmount"] = lOwed, ["outstandingAmount"] = lOwed - lSettled, ["due"] = D(Due(s)) });
        }
        return List("liabilities", lList);
    }

    static Res AddPayment(Req r, Match m)
    {
        JsonNode b = r.Json();
        if (!TryDate(Str(b, "received"), out var lReceived) || Num(b, "amount") <= 0) return Error(400, "INVALID_REQUEST", "amount and received (yyyy-MM-dd) are required");
        if (!Vats.TryGetValue(m.Groups["vrn"].Value, out var v)) Vats[m.Groups["vrn"].Value] = v = new Vat();
        v.Payments.Add((Num(b, "amount"), lReceived));
        return Res.Json(201, b.ToJsonString());
    }

    static Res Invite(Req r, Match m)
    {
        Res lDenied = Auth(r, true, out _);
        if (lDenied != null) return lDenied;
        JsonNode b = r.Json();
        if (b?["service"] is not JsonArray s || s.Count == 0 || s.Any(x => !(x is JsonValue xv && xv.TryGetValue(out string sv) && sv == "MTD-VAT"))) return Error(400, "SERVICE_NOT_SUPPORTED", "The service requested is not supported");
        if (Str(b, "clientIdType") != "vrn" || !Regex.IsMatch(Str(b, "clientId") ?? "", @"^\d{9}$")) return Error(400, "CLIENT_ID_FORMAT_INVALID", "Client identifier has invalid format");
        if (!TryDate(Str(b, "knownFact"), out _)) return Error(400, "VAT_REG_DATE_FORMAT_INVALID", "VAT registration date has invalid format");
        string lId = NewId()[..13].ToUpperInvariant();
        b["id"] = lId;
        Invitations.Add(b);
        return new Res(204, "", "application/json", new() { ["Location"] = $"/agents/{m.Groups["arn"].Value}/invitations/{lId}" });
    }

    static Res CreateUser(Req r, Match m)
    {
        Res lDenied = Auth(r, false, out _);
        if (lDenied != null) return lDenied;
        string lType = m.Groups["type"].Value.ToLowerInvariant();
        if (lType is not ("organisations" or "individuals" or "agents")) return NotFound();
        var lServices = (r.Json()?["serviceNames"] as JsonArray)?.Select(x => x?.ToString()).ToList() ?? new();
        int n = Users.Count + 1;
        var u = new JsonObject { ["userId"] = (100000000000L + n).ToString(), ["password"] = NewId()[..12], ["userFullName"] = $"Test User {n}", ["emailAddress"] = $"test.user{n}@example.com" };
        JsonObject Address() => new() { ["line1"] = $"{n} Test Street", ["line2"] = "Testtown", ["postcode"] = "TS1 1AA" };
        if (lType == "organisations") u["organisationDetails"] = new JsonObject { ["name"] = $"Test Organisation {n} Ltd", ["address"] = Address() };
        if (lType == "individuals") u["individualDetails"] = new JsonObject { ["firstName"] = "Test", ["lastName"] = $"User {n}", ["dateOfBirth"] = "1980-01-01", ["address"] = Address() };
        if (lServices.Contains("mtd-vat")) u["vrn"] = (100000000 + n).ToString();
        if (lServices.Contains("self-assessment")) u["saUtr"] = (1000000000L + n).ToString();
        if (lServices.Contains("corporation-tax")) u["ctUtr"] = (2000000000L + n).ToString();
        if (lServices.Contains("national-insurance")) u["nino"] = $"AA{n:D6}A";
        if (lServices.Contains("agent-services")) u["agentServicesAccountNumber"] = $"XARN{n:D7}";
        Users.Add(u);
        return Res.Json(201, u.ToJsonString());
    }

    /// <summary>Missing headers are errors, empty ones warnings.</summary>
    static Res ValidateFraudHeaders(Req r, Match m)
    {
        Res lDenied = Auth(r, false, out _);
        if (lDenied != null) return lDenied;
        JsonArray Entry(string pCode, string pMessage, Func<string, bool> pTest)
        {
            var lHeaders = FraudHeaders.Where(pTest).Select(h => (JsonNode)h.ToLowerInvariant()).ToArray();
            return lHeaders.Length == 0 ? new JsonArray() : new JsonArray(new JsonObject { ["code"] = pCode, ["message"] = pMessage, ["headers"] = new JsonArray(lHeaders) });
        }
        JsonArray lErrors = Entry("MISSING_HEADER", "Header required", h => r.Header(h) == null), lWarnings = Entry("EMPTY_HEADER", "Value is empty", h => r.Header(h) == "");
        string lCode = lErrors.Count > 0 ? "INVALID_HEADERS" : lWarnings.Count > 0 ? "POTENTIALLY_INVALID_HEADERS" : "VALID_HEADERS";
        return Res.Json(200, new JsonObject { ["specVersion"] = "3.1", ["code"] = lCode, ["message"] = lCode == "VALID_HEADERS" ? "All headers appear to be valid" : "At least 1 header is invalid or missing", ["errors"] = lErrors, ["warnings"] = lWarnings }.ToJsonString());
    }

    static string RatesXml(string pMonthYear, JsonArray pRates)
    {
        DateTime s = DateTime.ParseExact("01" + pMonthYear, "ddMMyy", Inv);
        var lList = new XElement("exchangeRateMonthList", new XAttribute("Period", s.ToString("dd/MMM/yyyy", Inv) + " to " + s.AddMonths(1).AddDays(-1).ToString("dd/MMM/yyyy", Inv)),
            pRates.Select(x => new XElement("exchangeRate", new[] { "countryName", "countryCode", "currencyName", "currencyCode", "rateNew" }.Select(n => new XElement(n, x?[n]?.ToString())))));
        return "<?xml version=\"1.0\" encoding=\"UTF-8\"?>\n" + lList;
    }
}
