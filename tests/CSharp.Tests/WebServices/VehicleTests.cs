using System;
using NorteVo;
using SOLMELIN.MOTHistory;
using Xunit;

namespace CSharp.Tests.WebServices
{
    public class VehicleTests
    {
        private readonly string mVrn = "WS" + WebStub.Digits(2) + WebStub.Letters(3);

        private void HoldVehicle()
        {
            WebStub.Post("_admin/vehicles", "{\"registration\":\"" + mVrn + "\",\"make\":\"FORD\",\"model\":\"FOCUS\",\"firstUsedDate\":\"2015.03.01\",\"fuelType\":\"Petrol\",\"primaryColour\":\"Blue\",\"motTests\":["
                + "{\"completedDate\":\"2024.02.20 10:15:00\",\"testResult\":\"PASSED\",\"expiryDate\":\"2025.02.28\",\"odometerValue\":\"61000\",\"odometerUnit\":\"mi\",\"motTestNumber\":\"1002\",\"rfrAndComments\":[]},"
                + "{\"completedDate\":\"2024.02.19 09:00:00\",\"testResult\":\"FAILED\",\"odometerValue\":\"60990\",\"odometerUnit\":\"mi\",\"motTestNumber\":\"1001\",\"rfrAndComments\":[{\"text\":\"Tyre worn\",\"type\":\"FAIL\"}]},"
                + "{\"completedDate\":\"2023.02.10 11:00:00\",\"testResult\":\"PASSED\",\"expiryDate\":\"2024.02.28\",\"odometerValue\":\"52000\",\"odometerUnit\":\"mi\",\"motTestNumber\":\"1000\",\"rfrAndComments\":[]}]}");
        }

        [Fact]
        public void MotHistoryListsTheVehiclesTests()
        {
            HoldVehicle();
            motHistoryResponse lHistory = new MOTAPI().getMOTHistory(WebStub.Url, mVrn);
            Assert.Equal("FOCUS", lHistory.model);
            Assert.Equal(new DateTime(2015, 3, 1), lHistory.dateFirstUsedDate);
            Assert.Equal(3, lHistory.motTests.Count);
            Assert.Equal("Tyre worn", lHistory.motTests[1].rfrAndComments[0].text);
            Assert.Equal(new DateTime(2025, 2, 28), lHistory.motTests[0].dateExpiryDate);
        }

        [Fact]
        public void UnknownRegistrationHasNoMotHistory()
        {
            Assert.Contains("Not Found", Assert.Throws<Exception>(() => new MOTAPI().getMOTHistory(WebStub.Url, mVrn)).Message);
        }

        [Fact]
        public void LookupGivesMakeAndTheLatestPassedMotExpiry()
        {
            HoldVehicle();
            VehicleAPI.VehicleDetails lDetails = new VehicleAPI().LookupVehicle(false, "DVLA", "GBR", mVrn.Insert(4, " ").ToLower());
            Assert.Equal(mVrn, lDetails.vrn);
            Assert.Equal("FORD", lDetails.make);
            Assert.Equal("2025-02-28", lDetails.MOTExpiryDate);
            Assert.Equal("2025-02-28", lDetails.VehicleStatus.MotVed.MotDue);
        }

        [Fact]
        public void UnknownVehicleIsReportedAsNotFoundForTheBatchToArchive()
        {
            Assert.Contains("NotFound", Assert.ThrowsAny<Exception>(() => new VehicleAPI().LookupVehicle(false, "DVLA", "GBR", mVrn)).Message);
        }

        [Fact]
        public void LookupFindsAVehicleUnderItsOwnCountryOnly()
        {
            HoldVehicle();
            string lIrish = "12D" + WebStub.Digits(4);
            WebStub.Post("_admin/vehicles", "{\"registration\":\"" + lIrish + "\",\"country\":\"IRL\",\"make\":\"SEAT\"}");
            Assert.Equal("SEAT", new VehicleAPI().LookupVehicle(false, "DVLA", "IRL", lIrish).make);
            Assert.Contains("NotFound", Assert.ThrowsAny<Exception>(() => new VehicleAPI().LookupVehicle(false, "DVLA", "GBR", lIrish)).Message);
            Assert.Contains("NotFound", Assert.ThrowsAny<Exception>(() => new VehicleAPI().LookupVehicle(false, "DVLA", "IRL", mVrn)).Message);
        }
    }
}
