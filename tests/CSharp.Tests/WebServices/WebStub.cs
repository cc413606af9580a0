using System;
using System.Net;
using NorteVo;
using SOLMELIN.oAuth;

namespace CSharp.Tests.WebServices
{
    /// <summary>The web stand-in (stubs/WebServices) at WEBSTUB_URL, default http://127.0.0.1:8089; points NorteVo's clients at it.</summary>
    internal static class WebStub
    {
        public static readonly string Url = (Environment.GetEnvironmentVariable("WEBSTUB_URL") ?? "http://127.0.0.1:8089").TrimEnd('/') + "/";
        public const string Redirect = "http://localhost/hmrc-callback", MapsKey = "maps-key";
        private static readonly Random Rnd = new Random();

        static WebStub()
        {
            Network.ExternalIPServiceURL = Url + "no-such-service";
            SMSUtils.ClockworkURL = SMSUtils.DynMarkURL = SMSUtils.dotdigitalURL = SMSUtils.dotdigitalAccountURL = Url.TrimEnd('/');
            VehicleAPI.DVLAURL = Url + "vehicle-enquiry/v1";
            VehicleAPI.DVLAApiKey = "dvla-key";
            Addressing.GeocodeURL = Url + "maps/api/geocode/json";
            Addressing.GoogleApiKey = MapsKey;
        }

        /// <summary>Runs the static constructor, for tests that change the settings it makes.</summary>
        public static void Use()
        {
        }

        public static string Digits(int pCount)
        {
            lock (Rnd)
            {
                char[] lDigits = new char[pCount];
                for (int i = 0; i < pCount; i++) lDigits[i] = (char)('0' + (i == 0 ? Rnd.Next(1, 10) : Rnd.Next(10)));
                return new string(lDigits);
            }
        }

        public static string Letters(int pCount)
        {
            lock (Rnd)
            {
                char[] lLetters = new char[pCount];
                for (int i = 0; i < pCount; i++) lLetters[i] = (char)('A' + Rnd.Next(26));
                return new string(lLetters);
            }
        }

        public static string Get(string pPath)
        {
            using (WebClient lClient = new WebClient()) return lClient.DownloadString(Url + pPath);
        }

        public static string Post(string pPath, string pJson)
        {
            using (WebClient lClient = new WebClient())
            {
                lClient.Headers[HttpRequestHeader.ContentType] = "application/json";
                return lClient.UploadString(Url + pPath, pJson);
            }
        }

        /// <summary>Signs in at oauth/authorize as a browser would and trades the code through oAuthAPI.GetToken.</summary>
        public static tokenResponse UserToken(string pClientId)
        {
            HttpWebRequest lRequest = (HttpWebRequest)WebRequest.Create(Url + "oauth/authorize?response_type=code&client_id=" + pClientId + "&scope=read:vat+write:vat&redirect_uri=" + Uri.EscapeDataString(Redirect));
            lRequest.AllowAutoRedirect = false;
            string lLocation;
            using (WebResponse lResponse = lRequest.GetResponse()) lLocation = lResponse.Headers["Location"];
            string lCode = lLocation.Substring(lLocation.IndexOf("code=") + 5);
            return new oAuthAPI().GetToken(lCode, Url, pClientId, "secret", Redirect);
        }
    }
}
