using System;
using System.Collections;
using System.Data.SqlClient;
using SOLMELIN;
using Xunit;

namespace CSharp.Tests.Cases
{
    using Org = SOLMELIN.Org;

    // S1: clients, third parties, organisations, contacts and address blocks through SOLMELIN's classes.
    public class PeopleTests
    {
        private static readonly string Conn = TestDb.Conn;

        private static ThirdParty NewPerson(string pType, string pSurname)
        {
            ThirdParty p = new ThirdParty { TypeOfPerson = pType, Title = "Ms", Forename = "Ann", Surname = pSurname, HouseID = "12", Street1 = "High Street",
                Town = "Leeds", Postcode = "LS1 1AA", WorkPhone = "0113 000", EmailAddress = "ann@acme.example", Status = "Active" };
            p.Add(Conn, "tester", 0);
            return p;
        }

        [Fact]
        public void AnOrganisationWithItsContactReadsBackWithItsAddressBlock()
        {
            ThirdParty contact = NewPerson("Contact", "Case" + TestDb.NewID() % 1000);
            Org org = new Org { Entity = "Insurer", Name = "Acme Insurance", HouseID = "1", Street1 = "Main Road", Street2 = "", District = "", Town = "York",
                County = "", Country = "United Kingdom", Postcode = "YO1 1AA", Phone = "01904 1", Fax = "", EmailAddress = "", Status = "Active",
                AlternativeID = "ACM" + TestDb.NewID(), SecureID = Guid.NewGuid().ToString("N"), ContactIDs = new ArrayList { contact.ID } };
            try
            {
                org.Add(Conn, "tester");
                Org read = new Org { ID = org.ID };
                read.MoveToGlobals(Conn);
                BasicOrgDetails details = read.GetOrgDetails(Conn, false);

                Assert.StartsWith("ACMEIN", org.ID);
                Assert.Equal(new object[] { "Insurer", "Acme Insurance", "York", org.AlternativeID }, new object[] { read.Entity, read.Name, read.Town, read.AlternativeID });
                Assert.Equal(new[] { contact.ID }, read.ContactIDs.ToArray());
                Assert.Equal("1 Main Road" + Environment.NewLine + "York" + Environment.NewLine + "YO1 1AA" + Environment.NewLine +
                    "Tel: 01904 1" + Environment.NewLine, details.AddressBlock());
                Assert.Equal(contact.Surname, Assert.Single(read.GetOrgContacts(Conn)).Surname);
                Assert.True(new Org().GetOrgIDByAlternativeID(Conn, org.AlternativeID, null, "Insurer"));
                Assert.Equal(org.ID, new Org { SecureID = org.SecureID }.GetOrgDetails(Conn, true).ID);

                read.Town = "Selby";
                read.Update(Conn, "tester");
                Assert.Equal("Selby", read.GetOrgDetails(Conn, false).Town);
            }
            finally { CasesDb.DeletePeople(org.ID, contact.ID); }
        }

        [Fact]
        public void AClientAddedOnACaseReadsBackWithEmploymentAndVehicle()
        {
            int caseID = TestDb.NewID();
            Client client = new Client { Title = "Mr", Forename = "Bob", Surname = "Client", Suffix = "Jr", Gender = 'M', DateofBirth = new DateTime(1980, 5, 6),
                NINumber = "AB123456C", HouseID = "3", Street1 = "Low Lane", Town = "Hull", Postcode = "HU1 1AA", PreferredContactMethod = 'E',
                EmploymentStatus = 'E', Profession = "Welder", Salary = 25000.5f, StillOffWork = true, Registration = "AB12CDE" };
            try
            {
                client.Add(Conn, "tester", caseID);
                client.AppendClientNotes(Conn, "first call");
                Client read = new Client { ID = client.ID };
                read.GetDetails(Conn, caseID);

                Assert.Equal(new object[] { "Mr", "Jr", 'M', new DateTime(1980, 5, 6), "AB123456C", "United Kingdom", "first call" },
                    new object[] { read.Title, read.Suffix, read.Gender, read.DateofBirth, read.NINumber, read.Country, read.Notes });
                Assert.Equal(new object[] { 'E', "Welder", 25000.5f, true, "AB12CDE" }, new object[] { read.EmploymentStatus, read.Profession, read.Salary, read.StillOffWork, read.Registration });
            }
            finally { CasesDb.DeleteCase(caseID); CasesDb.DeletePeople(client.ID); }
        }

        [Fact]
        public void ADefendantOnACaseCarriesItsVehicleAndNominatedSolicitorUntilTheSolicitorIsRemoved()
        {
            int caseID = TestDb.NewID();
            ThirdParty def = NewPerson("Defendant", "Defend");
            try
            {
                def.Registration = "XY99ZZZ";
                def.DNSID = "ORG1";
                def.DNSRef = "REF/1";
                def.UpdateDefendantVehicle(Conn, caseID);
                def.UpdateDNS(Conn, caseID);
                def.Dept = "Claims";
                def.Update(Conn, "tester", caseID);
                ThirdParty read = new ThirdParty { ID = def.ID };
                read.GetDetails(Conn, caseID);
                Assert.Equal(new[] { "Claims", "XY99ZZZ", "ORG1", "", "REF/1" }, new[] { read.Dept, read.Registration, read.DNSID, read.DNSContactID, read.DNSRef });

                read.DeleteDNS(Conn, caseID);
                read.GetDetails(Conn, caseID);
                Assert.Equal(new[] { "XY99ZZZ", "", "" }, new[] { read.Registration, read.DNSID, read.DNSRef });
            }
            finally { CasesDb.DeleteCase(caseID); CasesDb.DeletePeople(def.ID); }
        }

        [Fact]
        public void PeopleWithTheSameNameGetTheNextNumber()
        {
            string surname = "";
            for (int i = 0, n = TestDb.NewID(); i < 5; i++, n /= 26) surname += (char)('a' + n % 26);
            ThirdParty first = NewPerson("Contact", surname), second = NewPerson("Contact", surname);
            try
            {
                Assert.Equal(new[] { surname.ToUpper() + "A0001", surname.ToUpper() + "A0002" }, new[] { first.ID, second.ID });
            }
            finally { CasesDb.DeletePeople(first.ID, second.ID); }
        }

        [Fact]
        public void UpdatingAnOrganisationThatIsNotThereFails()
        {
            Org gone = new Org { ID = "NONE" + TestDb.NewID() % 100000, Name = "Gone" };
            Exception e = Assert.Throws<Exception>(() => gone.Update(Conn, "tester"));
            Assert.Contains("Record Not Updated", e.Message);
        }

        [Fact]
        public void AnLAACodeNamesOnePoliceStation()
        {
            string code = "PS" + TestDb.NewID();
            Org first = new Org { Name = "Central Police Station", AlternativeID = code, Status = "Active" };
            Org second = new Org { Name = "Other Police Station", AlternativeID = code, Status = "Active" };
            try
            {
                first.UpdateRapidOrg(Conn, "tester", "LAAPolice");
                Assert.Throws<SqlException>(() => second.UpdateRapidOrg(Conn, "tester", "LAAPolice"));
                Assert.Null(second.ID);
                Org read = new Org { ID = first.ID };
                read.MoveToGlobals(Conn);
                Assert.Equal(new[] { "LAAPolice", code }, new[] { read.Entity, read.AlternativeID });
            }
            finally { CasesDb.DeletePeople(first.ID); }
        }

        [Fact]
        public void CourtDutyClientsAreTheClientsOfCasesConcludedAsCourtDuty()
        {
            int dutyCase = TestDb.NewID(), otherCase = TestDb.NewID();
            Client duty = new Client { Forename = "Dee", Surname = "Duty", EmployerID = "EMP1" }, other = new Client { Forename = "Oli", Surname = "Other", EmployerID = "EMP1" };
            try
            {
                duty.Add(Conn, "tester", dutyCase);
                other.Add(Conn, "tester", otherCase);
                TestDb.Exec("INSERT INTO LAACaseBillingStage (CaseID, OutcomeCode) VALUES (@p0, 'PROD'), (@p1, 'CN01')", dutyCase, otherCase);
                var ids = new ArrayList();
                foreach (System.Data.DataRow r in new Client().GetCourtDutyClients(Conn).Rows) ids.Add(r["ClientID"]);
                Assert.Contains(duty.ID, ids.ToArray());
                Assert.DoesNotContain(other.ID, ids.ToArray());
            }
            finally { CasesDb.DeleteCase(dutyCase); CasesDb.DeleteCase(otherCase); CasesDb.DeletePeople(duty.ID, other.ID); }
        }
    }
}
