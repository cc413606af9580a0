using System;
using System.Configuration;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Text;
using System.Xml.Linq;
using Newtonsoft.Json.Linq;

namespace NorteVo
{
    /// <summary>Credit checks and sends through the Clockwork (XML API), DynMark (HTTP services) and dotdigital SMS gateways.</summary>
    public class SMSUtils
    {
        public static string ClockworkURL = ConfigurationSettings.AppSettings["ClockworkURL"] ?? "https://api.clockworksms.com";
        public static string DynMarkURL = ConfigurationSettings.AppSettings["DynMarkURL"] ?? "https://services.dynmark.com";
        public static string dotdigitalURL = ConfigurationSettings.AppSettings["dotdigitalURL"] ?? "https://api.comapi.com";
        public static string dotdigitalAccountURL = ConfigurationSettings.AppSettings["dotdigitalAccountURL"] ?? "https://r1-api.dotdigital.com";

        /// <summary>Clockwork balance for an API key; with pRequireCredit an empty balance throws.</summary>
        public decimal CheckBalance(string pKey, bool pRequireCredit)
        {
            XElement lReply = Clockwork("/xml/balance.aspx", new XElement("Balance", new XElement("Key", pKey)));
            return Credit(decimal.Parse(lReply.Element("Balance").Value, CultureInfo.InvariantCulture), pRequireCredit);
        }

        /// <summary>Sends through Clockwork with the API key; returns the message id.</summary>
        public string SendSMS(string pKey, string pTo, string pMessage, string pOriginator)
        {
            XElement lReply = Clockwork("/xml/send.aspx", new XElement("Message", new XElement("Key", pKey),
                new XElement("SMS", new XElement("To", pTo), new XElement("From", pOriginator), new XElement("Content", pMessage))));
            return lReply.Element("SMS_Resp").Element("MessageID").Value;
        }

        public decimal CheckCreditDynMark(string pUser, string pPassword, bool pRequireCredit)
        {
            string lReply = Call(DynMarkURL + "/HttpServices/GetCreditBalance.ashx" + Query("user", pUser, "password", pPassword), null, null, null);
            return Credit(decimal.Parse(lReply.Trim(), CultureInfo.InvariantCulture), pRequireCredit);
        }

        public string SendSMSDynMark(string pUser, string pPassword, string pTo, string pMessage, string pOriginator)
        {
            return Call(DynMarkURL + "/HttpServices/SendMessage.ashx" + Query("user", pUser, "password", pPassword, "to", pTo, "from", pOriginator, "text", pMessage), null, null, null).Trim();
        }

        /// <summary>SMS credits of the dotdigital account (account-info property AvailableSmsCredits).</summary>
        public decimal CheckCreditSdotdigital(string pUser, string pPassword, bool pRequireCredit)
        {
            JObject lReply = JObject.Parse(Call(dotdigitalAccountURL + "/v2/account-info", null, null, "Basic " + Convert.ToBase64String(Encoding.UTF8.GetBytes(pUser + ":" + pPassword))));
            string lCredits = (string)lReply["properties"].First(p => (string)p["name"] == "AvailableSmsCredits")["value"];
            return Credit(decimal.Parse(lCredits, CultureInfo.InvariantCulture), pRequireCredit);
        }

        /// <summary>Sends through the dotdigital Enterprise Communications API (API space id and its token); returns the message id.</summary>
        public string SendSMSdotdigital(string pApiSpaceId, string pToken, string pTo, string pMessage, string pOriginator)
        {
            JObject lMessage = new JObject { ["body"] = pMessage, ["to"] = new JObject { ["phoneNumber"] = pTo }, ["rules"] = new JArray("sms"), ["channelOptions"] = new JObject { ["sms"] = new JObject { ["from"] = pOriginator } } };
            return (string)JObject.Parse(Call(dotdigitalURL + "/apispaces/" + Uri.EscapeDataString(pApiSpaceId) + "/messages", lMessage.ToString(), "application/json", "Bearer " + pToken))["messageId"];
        }

        private static decimal Credit(decimal pBalance, bool pRequireCredit)
        {
            if (pRequireCredit && pBalance <= 0) throw new Exception("SMS credits not available: balance " + pBalance.ToString(CultureInfo.InvariantCulture));
            return pBalance;
        }

        private static XElement Clockwork(string pPath, XElement pRequest)
        {
            XElement lReply = XElement.Parse(Call(ClockworkURL + pPath, pRequest.ToString(SaveOptions.DisableFormatting), "text/xml", null));
            XElement lError = lReply.Descendants("ErrDesc").FirstOrDefault();
            if (lError != null) throw new Exception("Clockwork error " + (string)lReply.Descendants("ErrNo").FirstOrDefault() + ": " + lError.Value);
            return lReply;
        }

        private static string Query(params string[] pNamesAndValues)
        {
            StringBuilder lQuery = new StringBuilder();
            for (int i = 0; i < pNamesAndValues.Length; i += 2)
                lQuery.Append(i == 0 ? "?" : "&").Append(pNamesAndValues[i]).Append('=').Append(Uri.EscapeDataString(pNamesAndValues[i + 1] ?? ""));
            return lQuery.ToString();
        }

        /// <summary>GET, or POST when a body is given; an HTTP error throws with the gateway's reply but not the URL (it may hold a password).</summary>
        private static string Call(string pUrl, string pBody, string pContentType, string pAuthorization)
        {
            using (VELRIDEXWebClient lClient = new VELRIDEXWebClient())
            {
                lClient.Encoding = Encoding.UTF8;
                if (pAuthorization != null) lClient.Headers[HttpRequestHeader.Authorization] = pAuthorization;
                try
                {
                    if (pBody == null) return lClient.DownloadString(pUrl);
                    lClient.Headers[HttpRequestHeader.ContentType] = pContentType;
                    return lClient.UploadString(pUrl, "POST", pBody);
                }
                catch (WebException ex) when (ex.Response is HttpWebResponse)
                {
                    using (StreamReader lReader = new StreamReader(ex.Response.GetResponseStream()))
                        throw new Exception("SMS gateway " + (int)((HttpWebResponse)ex.Response).StatusCode + ": " + lReader.ReadToEnd(), ex);
                }
            }
        }
    }
}
