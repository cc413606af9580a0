using NorteVo;
using Xunit;

namespace CSharp.Tests.WebServices
{
    public class AddressingTests
    {
        public AddressingTests()
        {
            WebStub.Use();
        }

        private static Addressing.GoogeGeocodeResults Geocode(string pAddress)
        {
            return new Addressing().GetGoogleGeoCodeing("U1", "GeocodeTest", "1.0", "ACME", null, 0, false, null, null, pAddress, "GBR");
        }

        [Fact]
        public void AddressIsGeocodedByItsPostcode()
        {
            string lPostcode = "ZZ" + WebStub.Digits(2) + " 1AB";
            WebStub.Post("_admin/places", "{\"address\":\"2 Mill Road, Testtown " + lPostcode + "\",\"postcode\":\"" + lPostcode + "\",\"country\":\"GB\",\"lat\":52.2053,\"lng\":0.1218}");
            Addressing.GoogeGeocodeResults lResult = Geocode("Unit 2, Mill Road, " + lPostcode.Replace(" ", "").ToLower());
            Assert.Equal("OK", lResult.status);
            Assert.Equal(52.2053, lResult.results[0].geometry.location.lat);
            Assert.Equal(0.1218, lResult.results[0].geometry.location.lng);
            Assert.Empty(Geocode("1 Nowhere Lane, XX9 9XX").results);
        }

        [Fact]
        public void RefusedLookupGivesNull()
        {
            Addressing.GoogleApiKey = null;
            try { Assert.Null(Geocode("2 Mill Road")); }
            finally { Addressing.GoogleApiKey = WebStub.MapsKey; }
        }
    }
}
