using System;
using System.Collections.Generic;
using System.Configuration;
using Newtonsoft.Json.Linq;
using NorteVo.baseAPI;
using NorteVo.Vehicle;

namespace NorteVo
{
    /// <summary>Vehicle lookup through the DVLA Vehicle Enquiry Service (the registration is looked up in the country given).</summary>
    public class VehicleAPI
    {
        public static string DVLAURL = ConfigurationSettings.AppSettings["DVLAURL"] ?? "https://driver-vehicle-licensing.api.gov.uk/vehicle-enquiry/v1";
        public static string DVLATestURL = ConfigurationSettings.AppSettings["DVLATestURL"] ?? "https://uat.driver-vehicle-licensing.api.gov.uk/vehicle-enquiry/v1";
        public static string DVLAApiKey = ConfigurationSettings.AppSettings["DVLAApiKey"];

        public class VehicleDetails
        {
            public string vrn { get; set; }
            public string make { get; set; }
            public string model { get; set; }
            public string MOTExpiryDate { get; set; }
            public DataKeys DataKeys { get; set; }
            public ClassificationDetails ClassificationDetails { get; set; }
            public VehicleStatus VehicleStatus { get; set; }
        }

        /// <summary>An unknown registration throws BaseAPICallerException whose message holds "NotFound".</summary>
        public VehicleDetails LookupVehicle(bool pTestSystem, string pDataSource, string pCountry, string pVRN)
        {
            if (pDataSource != "DVLA") throw new NotSupportedException("No vehicle lookup for " + pDataSource);
            baseApiCaller lCaller = new baseApiCaller(pTestSystem ? DVLATestURL : DVLAURL, null, new Dictionary<string, string> { { "x-api-key", DVLAApiKey } });
            JObject lReply = lCaller.Post<JObject>("vehicles", new { registrationNumber = pVRN.Replace(" ", "").ToUpperInvariant(), country = pCountry });
            Dvla lDvla = new Dvla { Make = (string)lReply["make"] };
            MotVed lMotVed = new MotVed { MotDue = (string)lReply["motExpiryDate"], VedExpiryDate = (string)lReply["taxDueDate"] };
            string lVrn = (string)lReply["registrationNumber"];
            return new VehicleDetails
            {
                vrn = lVrn, make = lDvla.Make, MOTExpiryDate = lMotVed.MotDue, DataKeys = new DataKeys { Vrm = lVrn },
                ClassificationDetails = new ClassificationDetails { Dvla = lDvla }, VehicleStatus = new VehicleStatus { MotVed = lMotVed }
            };
        }
    }
}
