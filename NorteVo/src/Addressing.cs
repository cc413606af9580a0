using System;
using System.Collections.Generic;
using System.Configuration;
using System.Globalization;
using System.Linq;
using System.Text;
using Newtonsoft.Json;

namespace NorteVo
{
    /// <summary>Address lookups through the Google Geocoding API.</summary>
    public class Addressing
    {
        public static string GeocodeURL = ConfigurationSettings.AppSettings["GoogleGeocodeURL"] ?? "https://maps.googleapis.com/maps/api/geocode/json";
        public static string GoogleApiKey = ConfigurationSettings.AppSettings["GoogleApiKey"];

        public class GoogeGeocodeResults
        {
            public List<Result> results { get; set; }
            public string status { get; set; }
            public string error_message { get; set; }
        }

        public class Result
        {
            public string formatted_address { get; set; }
            public Geometry geometry { get; set; }
            public string place_id { get; set; }
        }

        public class Geometry
        {
            public Location location { get; set; }
            public string location_type { get; set; }
        }

        public class Location
        {
            public double lat { get; set; }
            public double lng { get; set; }
        }

        /// <summary>Geocodes an address within a country (ISO 3166 code); a failure is reported through ErrorHandler and gives null.</summary>
        public GoogeGeocodeResults GetGoogleGeoCodeing(string pUserId, string pApplication, string pAppVersion, string pCompanyName, string pSMTPServer, int pSMTPServerPort, bool pSMTPServerUseSSL, string pSMTPUserID, string pSMTPPassword, string pAddress, string pISOCountryCode)
        {
            try
            {
                string lUrl = GeocodeURL + "?address=" + Uri.EscapeDataString(pAddress) + "&key=" + Uri.EscapeDataString(GoogleApiKey ?? "");
                if (!string.IsNullOrEmpty(pISOCountryCode))
                {
                    string lCountry = CultureInfo.GetCultures(CultureTypes.SpecificCultures).Select(c => new RegionInfo(c.LCID))
                        .Where(r => r.ThreeLetterISORegionName == pISOCountryCode).Select(r => r.TwoLetterISORegionName).FirstOrDefault() ?? pISOCountryCode;
                    lUrl += "&components=country:" + lCountry;
                }
                using (VELRIDEXWebClient lClient = new VELRIDEXWebClient())
                {
                    lClient.Encoding = Encoding.UTF8;
                    GoogeGeocodeResults lResults = JsonConvert.DeserializeObject<GoogeGeocodeResults>(lClient.DownloadString(lUrl));
                    if (lResults.status != "OK" && lResults.status != "ZERO_RESULTS") throw new Exception("Geocoding " + lResults.status + ": " + lResults.error_message);
                    return lResults;
                }
            }
            catch (Exception ex)
            {
                ErrorHandler.UnhandledExceptionHandler(ex, "Geocoding: " + pAddress, false, false, pUserId, pApplication, pAppVersion, pCompanyName, null, pSMTPServer, pSMTPServerPort, pSMTPServerUseSSL, pSMTPUserID, pSMTPPassword);
                return null;
            }
        }
    }
}
