// Stand-in for DVLA's Vehicle Enquiry Service, the MOT history API, the Clockwork/DynMark/dotdigital SMS gateways and Google geocoding, over what /_admin is given.
using System.Globalization;
using System.Text;
using System.Text.Json;
using System.Text.Json.Nodes;
using System.Text.RegularExpressions;
using System.Xml.Linq;
using static Program;

public static class Services
{
    public class Account { public string provider, key, user, password, apiSpaceId, token; public decimal balance, price = 1; }

    static readonly CultureInfo Inv = CultureInfo.InvariantCulture;
    static readonly Dictionary<string, JsonObject> Vehicles = new();
    static readonly List<Account> Accounts = new();
    static readonly JsonArray Sent = new();
    static readonly List<JsonObject> Places = new();

    public static void Register()
    {
        Route("POST", "/_admin/vehicles", (r, m) => r.Json() is JsonObject v && Reg(Str(v, "registration")) != "" ? Res.Json(201, (Vehicles[VehicleKey(Str(v, "country"), Str(v, "registration"))] = v).ToJsonString()) : Res.Json(400, new { message = "a vehicle with a registration (and its country, GBR if none) is required" }));
        Route("GET", "/trade/vehicles/mot-tests", MotTests);
        Route("POST", "/vehicle-enquiry/v1/vehicles", VehicleEnquiry);
        Route("POST", "/_admin/sms/accounts", AddAccount);
        Route("GET", "/_admin/sms", (r, m) => Res.Json(200, Sent.ToJsonString()));
        Route("POST", "/xml/balance.aspx", ClockworkBalance);
        Route("POST", "/xml/send.aspx", ClockworkSend);
        Route("GET", "/HttpServices/GetCreditBalance.ashx", (r, m) => DynMarkLogin(r) is Account a ? new Res(200, a.balance.ToString(Inv), "text/plain") : new Res(401, "Unable to logon with the supplied credentials", "text/plain"));
        Route("GET", "/HttpServices/SendMessage.ashx", DynMarkSend);
        Route("GET", "/v2/account-info", DotdigitalAccount);
        Route("POST", "/apispaces/(?<space>[^/]+)/messages", DotdigitalSend);
        Route("POST", "/_admin/places", (r, m) => r.Json() is JsonObject p && Str(p, "address") != null && p["lat"] != null && p["lng"] != null ? Res.Json(201, Add(Places, p).ToJsonString()) : Res.Json(400, new { message = "address, lat and lng are required" }));
        Route("GET", "/maps/api/geocode/json", Geocode);
    }

    static T Add<T>(List<T> pList, T pItem) { pList.Add(pItem); return pItem; }
    static string Reg(string pText) => Regex.Replace(pText ?? "", @"\s", "").ToUpperInvariant();
    static string VehicleKey(string pCountry, string pReg) => (string.IsNullOrEmpty(pCountry) ? "GBR" : pCountry.ToUpperInvariant()) + " " + Reg(pReg);
    static string Norm(string pText) => Regex.Replace(pText ?? "", "[^A-Za-z0-9]", "").ToUpperInvariant();

    static Res MotTests(Req r, Match m)
    {
        if (string.IsNullOrEmpty(r.Header("x-api-key"))) return Res.Json(403, new { message = "Forbidden" });
        string lReg = Reg(r.Query["registration"]);
        return Vehicles.TryGetValue(VehicleKey("GBR", lReg), out var v) ? Res.Json(200, new JsonArray(v.DeepClone()).ToJsonString()) : Res.Json(404, new { httpStatus = "404", errorMessage = "No MOT Tests found with vehicle registration : " + lReg });
    }

    /// <summary>The MOT expiry is that of the latest passed test the vehicle holds.</summary>
    static Res VehicleEnquiry(Req r, Match m)
    {
        if (string.IsNullOrEmpty(r.Header("x-api-key"))) return Res.Json(403, new { message = "Forbidden" });
        JsonNode lBody = r.Json();
        string lReg = Reg(Str(lBody, "registrationNumber"));
        if (!Regex.IsMatch(lReg, "^[A-Z0-9]{1,7}$")) return Res.Json(400, new { errors = new[] { new { status = "400", code = "ENQ103", title = "Bad Request", detail = "Invalid format for field - vehicle registration number" } } });
        if (!Vehicles.TryGetValue(VehicleKey(Str(lBody, "country"), lReg), out var v)) return Res.Json(404, new { errors = new[] { new { status = "404", code = "404", title = "Vehicle Not Found", detail = "Record for vehicle not found" } } });
        DateTime? lExpiry = (v["motTests"] as JsonArray ?? new()).Where(t => Str(t, "testResult") == "PASSED" && Str(t, "expiryDate") != null)
            .Select(t => (DateTime?)DateTime.ParseExact(Str(t, "expiryDate"), "yyyy.MM.dd", Inv)).Max();
        var o = new JsonObject { ["registrationNumber"] = lReg, ["make"] = Str(v, "make"), ["colour"] = Str(v, "primaryColour"), ["fuelType"] = Str(v, "fuelType"), ["motStatus"] = lExpiry == null ? "No details held by DVLA" : lExpiry >= DateTime.Today ? "Valid" : "Not valid" };
        if (lExpiry != null) o["motExpiryDate"] = lExpiry.Value.ToString("yyyy-MM-dd", Inv);
        if (Str(v, "firstUsedDate") is string lFirst && lFirst.Length >= 4) o["yearOfManufacture"] = int.Parse(lFirst[..4]);
        return Res.Json(200, o.ToJsonString());
    }

    static Res AddAccount(Req r, Match m)
    {
        Account a;
        try { a = JsonSerializer.Deserialize<Account>(r.Body, new JsonSerializerOptions { IncludeFields = true, PropertyNameCaseInsensitive = true }); }
        catch (JsonException) { a = null; }
        if (a?.provider is not ("clockwork" or "dynmark" or "dotdigital")) return Res.Json(400, new { message = "provider must be clockwork, dynmark or dotdigital" });
        Accounts.Add(a);
        return Res.Json(201, r.Body);
    }

    /// <summary>Charges one price per 160 characters (153 a part when longer); null when the balance cannot cover it.</summary>
    static string Charge(Account pAccount, string pTo, string pFrom, string pText)
    {
        decimal lCost = (pText.Length <= 160 ? 1 : (pText.Length + 152) / 153) * pAccount.price;
        if (pAccount.balance < lCost) return null;
        pAccount.balance -= lCost;
        string lId = pAccount.provider.ToUpperInvariant()[..2] + "_" + (Sent.Count + 1);
        Sent.Add(new JsonObject { ["provider"] = pAccount.provider, ["id"] = lId, ["to"] = pTo, ["from"] = pFrom, ["text"] = pText, ["cost"] = lCost, ["sent"] = DateTime.UtcNow.ToString("o") });
        return lId;
    }

    static Res Xml(XElement pReply) => new(200, pReply.ToString(SaveOptions.DisableFormatting), "text/xml");
    static XElement XmlError(string pRoot, int pNumber, string pText) => new(pRoot, new XElement("ErrNo", pNumber), new XElement("ErrDesc", pText));
    static XElement ParseXml(string pText) { try { return XElement.Parse(pText); } catch { return null; } }
    static Account Clockwork(XElement pRequest) => Accounts.LastOrDefault(a => a.provider == "clockwork" && a.key != null && a.key == (string)pRequest?.Element("Key"));

    static Res ClockworkBalance(Req r, Match m) => Clockwork(ParseXml(r.Body)) is Account a
        ? Xml(new XElement("Balance_Resp", new XElement("AccountType", "PAYG"), new XElement("Balance", a.balance), new XElement("Currency", new XElement("Code", "GBP"), new XElement("Symbol", "£"))))
        : Xml(XmlError("Balance_Resp", 2, "Invalid API Key"));

    static Res ClockworkSend(Req r, Match m)
    {
        XElement lRequest = ParseXml(r.Body);
        if (Clockwork(lRequest) is not Account a) return Xml(XmlError("Message_Resp", 2, "Invalid API Key"));
        var lReply = new XElement("Message_Resp");
        foreach (XElement s in lRequest.Elements("SMS"))
        {
            string lTo = (string)s.Element("To"), lId = string.IsNullOrEmpty(lTo) ? null : Charge(a, lTo, (string)s.Element("From"), (string)s.Element("Content") ?? "");
            lReply.Add(lId != null ? new XElement("SMS_Resp", new XElement("To", lTo), new XElement("MessageID", lId))
                : new XElement("SMS_Resp", new XElement("To", lTo), XmlError("x", string.IsNullOrEmpty(lTo) ? 10 : 25, string.IsNullOrEmpty(lTo) ? "Invalid 'To' Parameter" : "Insufficient credit").Elements()));
        }
        return Xml(lReply);
    }

    static Account DynMarkLogin(Req r) => Accounts.LastOrDefault(a => a.provider == "dynmark" && a.user == r.Query["user"] && a.password == r.Query["password"]);

    static Res DynMarkSend(Req r, Match m)
    {
        if (DynMarkLogin(r) is not Account a) return new Res(401, "Unable to logon with the supplied credentials", "text/plain");
        if (!Regex.IsMatch(r.Query["to"] ?? "", @"^\d{10,15}$")) return new Res(400, "Invalid recipient number", "text/plain");
        string lId = Charge(a, r.Query["to"], r.Query["from"], r.Query["text"] ?? "");
        return lId == null ? new Res(402, "Insufficient credit", "text/plain") : new Res(200, lId, "text/plain");
    }

    static Res DotdigitalAccount(Req r, Match m)
    {
        string h = r.Header("Authorization");
        string[] lLogin = h != null && h.StartsWith("Basic ") ? Encoding.UTF8.GetString(Convert.FromBase64String(h[6..])).Split(':', 2) : null;
        if (lLogin?.Length != 2 || Accounts.LastOrDefault(a => a.provider == "dotdigital" && a.user == lLogin[0] && a.password == lLogin[1]) is not Account a) return Res.Json(401, new { message = "Authorization has been denied for this request." });
        return Res.Json(200, new { id = Accounts.IndexOf(a) + 1, properties = new[] { new { name = "Name", type = "String", value = a.user }, new { name = "AvailableSmsCredits", type = "Decimal", value = a.balance.ToString(Inv) } } });
    }

    static Res DotdigitalSend(Req r, Match m)
    {
        if (Accounts.LastOrDefault(a => a.provider == "dotdigital" && a.apiSpaceId == m.Groups["space"].Value && "Bearer " + a.token == r.Header("Authorization")) is not Account a) return Res.Json(401, new { message = "Unauthorized" });
        JsonNode b = r.Json();
        string lTo = Str(b?["to"], "phoneNumber"), lBody = Str(b, "body");
        if (lTo == null || lBody == null) return Res.Json(400, new { message = "body and to.phoneNumber are required" });
        string lId = Charge(a, lTo, Str(b["channelOptions"]?["sms"], "from"), lBody);
        return lId == null ? Res.Json(402, new { message = "Insufficient credit" }) : Res.Json(201, new { messageId = lId });
    }

    /// <summary>A held place matches when the address holds its postcode (or is its address), within the components country if both name one.</summary>
    static Res Geocode(Req r, Match m)
    {
        if (string.IsNullOrEmpty(r.Query["key"])) return Res.Json(200, new { results = Array.Empty<object>(), status = "REQUEST_DENIED", error_message = "You must use an API key to authenticate each request to Google Maps Platform APIs." });
        if (string.IsNullOrWhiteSpace(r.Query["address"])) return Res.Json(200, new { results = Array.Empty<object>(), status = "INVALID_REQUEST" });
        string lAddress = Norm(r.Query["address"]), lCountry = Regex.Match(r.Query["components"] ?? "", @"country:(\w+)", RegexOptions.IgnoreCase).Groups[1].Value;
        var lResults = Places.Where(p => (lCountry == "" || Str(p, "country") == null || Str(p, "country").Equals(lCountry, StringComparison.OrdinalIgnoreCase))
                && (Norm(Str(p, "postcode")) is var pc && pc != "" ? lAddress.Contains(pc) : lAddress == Norm(Str(p, "address"))))
            .Select(p => new { formatted_address = Str(p, "address"), geometry = new { location = new { lat = (double)p["lat"], lng = (double)p["lng"] }, location_type = "ROOFTOP" }, place_id = "place-" + Places.IndexOf(p), types = new[] { "street_address" } }).ToList();
        return Res.Json(200, new { results = lResults, status = lResults.Count > 0 ? "OK" : "ZERO_RESULTS" });
    }
}
