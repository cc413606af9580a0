using System;
using SOLMELIN;
using Xunit;

namespace CSharp.Tests.Cases
{
    // S2: a case's accident, vehicles, hire vehicle, bus, insurance, funding and tags through SOLMELIN's classes.
    public class CaseDetailsTests
    {
        private static readonly string Conn = TestDb.Conn;

        [Fact]
        public void AnAccidentIsAddedUpdatedAndReadBack()
        {
            int caseID = TestDb.NewID();
            try
            {
                Accident acc = new Accident { CaseID = caseID, AccidentDetails = "Hit from behind", TimeOfAccident = "08:15", NoOfLanes = 2, SpeedLimit = 30,
                    SeatBeltsWorn = 'Y', Weather_Rain = true, Road_Wet = true, Circumstance_Rear = true, AccidentReported = 'N' };
                Assert.True(acc.Add(Conn) > 0);
                acc.Circumstance_CarPark = true;
                acc.WorkingLocation = 'O';
                Assert.Equal(1, acc.Update(Conn));

                Accident read = new Accident { CaseID = caseID };
                read.Read(Conn);
                Assert.Equal(new object[] { acc.ID, "Hit from behind", (short)30, 'Y', 'N', 'O', '\0' },
                    new object[] { read.ID, read.AccidentDetails, read.SpeedLimit, read.SeatBeltsWorn, read.AccidentReported, read.WorkingLocation, read.WalkingRunning });
                Assert.Equal(new[] { true, true, true, true, false }, new[] { read.Weather_Rain, read.Road_Wet, read.Circumstance_Rear, read.Circumstance_CarPark, read.Weather_Sun });
            }
            finally { CasesDb.DeleteCase(caseID); }
        }

        [Fact]
        public void AVehicleKeepsItsKeeperAndDriverUntilTheyAreCleared()
        {
            int caseID = TestDb.NewID();
            try
            {
                CaseVehicle car = new CaseVehicle { Registration = "CA53VAN", Make = "Ford", Year = 2015, Value = 4500.5f, RepairCost = 800.25f, TotalLoss = 'N',
                    MOTExpireDate = new DateTime(2025, 1, 31), RegKeeperID = "KEEP1", DriverID = "DRIV1" };
                car.Update(Conn, "tester", caseID, "PERS1");
                CaseVehicle read = new CaseVehicle();
                Assert.Equal(1, read.Read(Conn, caseID, "PERS1"));
                Assert.Equal(new object[] { "CA53VAN", "Ford", 2015, 4500.5f, 800.25f, 'N', new DateTime(2025, 1, 31), "KEEP1", "DRIV1" },
                    new object[] { read.Registration, read.Make, read.Year, read.Value, read.RepairCost, read.TotalLoss, read.MOTExpireDate, read.RegKeeperID, read.DriverID });

                read.RegKeeperID = null;
                read.DriverID = null;
                read.Update(Conn, "tester", caseID, "PERS1");
                read.Read(Conn, caseID, "PERS1");
                Assert.Equal(new[] { "", "" }, new[] { read.RegKeeperID, read.DriverID });
            }
            finally { CasesDb.DeleteCase(caseID); }
        }

        [Fact]
        public void RemovingTheHireVehicleKeepsOnlyWhetherOneWasRequiredAndProvided()
        {
            int caseID = TestDb.NewID();
            try
            {
                AltVeh hire = new AltVeh { CaseID = caseID, AltVehRequired = 'Y', AltVehProvided = 'Y', HireOngoing = 'Y', ProviderID = "HIRE1", ProviderContactID = "C1",
                    StartDate = new DateTime(2024, 2, 1), VRN = "HI12RED", EngineSize = 1600, VehicleRepairWanted = true, NoHireCarReason = "X" };
                hire.Add(Conn);
                AltVeh read = new AltVeh { CaseID = caseID };
                read.Read(Conn);
                Assert.Equal(new object[] { 'Y', "HIRE1", "C1", new DateTime(2024, 2, 1), "HI12RED", 1600, true, "X" },
                    new object[] { read.HireOngoing, read.ProviderID, read.ProviderContactID, read.StartDate, read.VRN, read.EngineSize, read.VehicleRepairWanted, read.NoHireCarReason });

                read.Remove(Conn);
                read.Read(Conn);
                Assert.Equal(new object[] { 'Y', 'Y', '\0', null, null, 0 }, new object[] { read.AltVehRequired, read.AltVehProvided, read.HireOngoing, read.ProviderID, read.VRN, read.EngineSize });
            }
            finally { CasesDb.DeleteCase(caseID); }
        }

        [Fact]
        public void TheBusAndTheFundingPolicyAreReadBack()
        {
            int caseID = TestDb.NewID();
            Insurance policy = new Insurance { CaseID = caseID, InsuranceCompanyID = "ATE1", PolicyNumber = "ATE-77", PolicyType = 'A', PolicyExcess = 250.5f,
                PolicyStartDate = new DateTime(2024, 1, 1), LegalExpenses = true, LevelOfCover = 50000f };
            try
            {
                new CaseBus { CaseID = caseID, DriverName = "Dan", NumPassengers = 30, EvidenceAvailable = 'N', EvidenceWhyNot = "No CCTV" }.Add(Conn);
                CaseBus bus = new CaseBus { CaseID = caseID };
                bus.Read(Conn);
                Assert.Equal(new object[] { "Dan", 30, 'N', "No CCTV" }, new object[] { bus.DriverName, bus.NumPassengers, bus.EvidenceAvailable, bus.EvidenceWhyNot });

                policy.Add(Conn, "ClientFunding", "tester");
                new CaseFunding { CaseID = caseID, FundingUndertaken = 'Y', CFA = 'Y', CFADate = new DateTime(2024, 1, 2), InsuranceID = policy.ID, BillingType = "C" }.Add(Conn);
                CaseFunding funding = new CaseFunding { CaseID = caseID };
                funding.Read(Conn);
                Insurance read = new Insurance { CaseID = caseID };
                Assert.Equal(1, read.ReadFundingIns(Conn, "FundingInsurance"));
                Assert.Equal(0, new Insurance { CaseID = caseID }.ReadFundingIns(Conn, "FundingMemberOrg"));
                Assert.Equal(new object[] { 'Y', new DateTime(2024, 1, 2), policy.ID, 0, "C" },
                    new object[] { funding.CFA, funding.CFADate, funding.InsuranceID, funding.MembershipOrganisationInsuranceID, funding.BillingType });
                Assert.Equal(new object[] { policy.ID, "ATE-77", 'A', 250.5f, true, 50000f }, new object[] { read.ID, read.PolicyNumber, read.PolicyType, read.PolicyExcess, read.LegalExpenses, read.LevelOfCover });

                policy.Delete(Conn, "tester");
                funding.Read(Conn);
                Assert.Equal(0, new Insurance { CaseID = caseID }.ReadFundingIns(Conn, "FundingInsurance"));
            }
            finally { CasesDb.DeleteCase(caseID); TestDb.Exec("DELETE FROM tblInsurance WHERE ID = @p0", policy.ID); }
        }

        [Fact]
        public void EachPartyHasItsOwnPolicyOnTheCase()
        {
            int caseID = TestDb.NewID();
            Insurance client = new Insurance { CaseID = caseID, PersonID = "CLI1", InsuranceCompanyID = "INS1", PolicyNumber = "P-1", ClaimHandler = "" };
            Insurance defendant = new Insurance { CaseID = caseID, PersonID = "DEF1", InsuranceCompanyID = "INS2", PolicyNumber = "P-2", ClaimHandler = "H1" };
            try
            {
                client.Add(Conn, "Client", "tester");
                defendant.Add(Conn, "Defendant", "tester");
                defendant.PolicyNumber = "P-2b";
                defendant.Update(Conn, "Defendant", "tester", caseID);

                Insurance readClient = new Insurance { CaseID = caseID }, readDef = new Insurance { PersonID = "DEF1" };
                Assert.Equal(1, readClient.ReadClientIns(Conn));
                Assert.Equal(1, readDef.ReadDefIns(Conn, caseID));
                Assert.Equal(new object[] { client.ID, "P-1", "CLI1", "" }, new object[] { readClient.ID, readClient.PolicyNumber, readClient.PersonID, readClient.ClaimHandler });
                Assert.Equal(new object[] { defendant.ID, "P-2b", "H1" }, new object[] { readDef.ID, readDef.PolicyNumber, readDef.ClaimHandler });
                Assert.Equal(0, new Insurance { PersonID = "CLI1" }.ReadDefIns(Conn, caseID));
            }
            finally { CasesDb.DeleteCase(caseID); TestDb.Exec("DELETE FROM tblInsurance WHERE ID IN (@p0, @p1)", client.ID, defendant.ID); }
        }

        [Fact]
        public void ATagIsHeldOnceByACase()
        {
            int caseID = TestDb.NewID();
            try
            {
                CaseTag urgent = new CaseTag { Tag = "Urgent" }, again = new CaseTag { Tag = "Urgent" }, vip = new CaseTag { Tag = "VIP" };
                urgent.AddUpdate(Conn, caseID, "tester");
                again.AddUpdate(Conn, caseID, "tester");
                vip.AddUpdate(Conn, caseID, "tester");
                Assert.Equal(urgent.ID, again.ID);
                Assert.Equal(new[] { "Urgent", "VIP" }, urgent.Read(Conn, caseID, "tester").ConvertAll(t => t.Tag));

                urgent.Delete(Conn);
                Assert.Equal(vip.ID, Assert.Single(vip.Read(Conn, caseID, "tester")).ID);
            }
            finally { CasesDb.DeleteCase(caseID); }
        }
    }
}
