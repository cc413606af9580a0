using System;
using System.Linq;
using NorteVo;
using SOLMELIN;
using Xunit;

namespace CSharp.Tests.Users
{
    // S9: login and password check, change password, shifts, resources, function access, access tokens, last email address per case.
    public class UserTests
    {
        private static readonly string Conn = TestDb.Conn;

        private static int Login(string pID, string pPassword, out User pUser, bool pMultipleEmails = false)
        {
            pUser = new User { ID = pID, Password = pPassword };
            return pUser.GetDetails(Conn, true, pMultipleEmails, false, 7, out _);
        }

        [Fact]
        public void LoginChecksTheOldHashThenMovesThePasswordToTheNewHash()
        {
            string id = UsersDb.NewUser("secret1");
            try
            {
                Assert.Equal(0, Login(id, "Secret1", out User user));
                Assert.Equal("Tess", user.Forename);
                Assert.True(user.FeeEarner);
                Assert.Equal(150.5m, user.ChargingRate);
                Assert.Equal('A', user.DefaultCaseType);
                Assert.Equal("Out", user.InOut);
                Assert.NotNull(user.LastLoginTime);
                Assert.Equal(TDES.SHA512_Encoding1252("SECRET1"), TestDb.Exec("SELECT TempPassword FROM Users WHERE ID = @p0", id));

                Assert.Equal(0, Login(id, "secret1", out _));
                Assert.Equal(-1, Login(id, "secret2", out _));
            }
            finally { UsersDb.DeleteUser(id); }
        }

        [Fact]
        public void ARevokedUserCannotLogIn()
        {
            string id = UsersDb.NewUser("secret1", "Y");
            try { Assert.Equal(-1, Login(id, "secret1", out _)); }
            finally { UsersDb.DeleteUser(id); }
        }

        [Fact]
        public void ChangePasswordNeedsTheCurrentPasswordAndTheNewOneLogsIn()
        {
            string id = UsersDb.NewUser("secret1");
            try
            {
                User user = new User { ID = id };
                Assert.Equal(-2, user.ChangeUserPassword(Conn, TDES.SHA512_Unicode("WRONG"), TDES.SHA512_Encoding1252("NEWPASS")));
                Assert.Equal(0, user.ChangeUserPassword(Conn, TDES.SHA512_Unicode("SECRET1"), TDES.SHA512_Encoding1252("NEWPASS")));
                Assert.Equal(-1, Login(id, "secret1", out _));
                Assert.Equal(0, Login(id, "newpass", out User read));
                Assert.False(read.ForcePasswordChange);
                Assert.Equal(DateTime.Today, read.LastPasswordChangeTime.Date);
                Assert.Equal(-1, new User { ID = "nobody" + id }.ChangeUserPassword(Conn, "x", "y"));
            }
            finally { UsersDb.DeleteUser(id); }
        }

        [Fact]
        public void ShiftSignInKeepsTheOpenShiftAndSignOutAddsItsMinutes()
        {
            string id = UsersDb.NewUser("secret1");
            try
            {
                User user = new User { ID = id };
                TestDb.Exec("INSERT INTO tblUserTimeLog (UserID, Type, StartTime, EndTime) VALUES (@p0, 'S', NOW() - INTERVAL 90 MINUTE, NOW() - INTERVAL 30 MINUTE)", id);
                user.StartEndShift(Conn, "In");
                DateTime? start = user.StartTime;
                Assert.NotNull(start);
                Assert.Equal(60, user.AlreadySignedInMins);
                user.StartEndShift(Conn, "In");
                Assert.Equal(start, user.StartTime);

                User read = new User { ID = id };
                read.GetDetails(Conn, false, false, false, 0, out _);
                Assert.Equal("In", read.InOut);
                Assert.Equal(start, read.StartTime);

                user.StartEndShift(Conn, "Out");
                Assert.Null(user.StartTime);
                Assert.Equal(60, user.AlreadySignedInMins);
                read = new User { ID = id };
                read.GetDetails(Conn, false, false, false, 0, out _);
                Assert.Equal("Out", read.InOut);
                Assert.Null(read.StartTime);
            }
            finally { UsersDb.DeleteUser(id); }
        }

        [Fact]
        public void AddResourceGivesTheUserACalendarResource()
        {
            string id = UsersDb.NewUser("secret1");
            try
            {
                int resource = new User { ID = id, Forename = "Tess", Surname = "Tester" }.AddResource(Conn);
                Assert.True(resource > 0);
                Assert.Equal(NorteVo.DevEx.DevExUtils.DexEvAppointmentResource(resource), TestDb.Exec("SELECT ResourceID FROM tblResource WHERE UniqueID = @p0", resource));
                User read = new User { ID = id };
                read.GetDetails(Conn, false, false, false, 0, out _);
                Assert.Equal(resource.ToString(), read.ResourceID);
            }
            finally { UsersDb.DeleteUser(id); }
        }

        [Fact]
        public void LoginLoadsFunctionAccessCaseTypesAddressesDelegatesAndTeams()
        {
            string id = UsersDb.NewUser("secret1"), other = UsersDb.NewUser("secret1");
            int team = 0;
            try
            {
                TestDb.Exec("INSERT INTO tblUserFunctionAccess (UserID, FunctionID, AccessType) SELECT @p0, ID, 'F' FROM tblUserFunction WHERE FunctionName = 'MaintainUsers'", id);
                TestDb.Exec("INSERT INTO tblUserCaseType (UserID, CaseType, ChargingRate) VALUES (@p0, 'A', 200), (@p0, 'C', NULL)", id);
                TestDb.Exec("INSERT INTO tblUserEmailAddress (UserID, EmailAddress) VALUES (@p0, 'b@acme.example')", id);
                TestDb.Exec("INSERT INTO tblUserDelegate (UserID, DelegateUserID) VALUES (@p0, @p1)", other, id);
                team = Convert.ToInt32(TestDb.Exec("INSERT INTO tblTeam (Name) VALUES (@p0); SELECT LAST_INSERT_ID();", "Team " + id));
                TestDb.Exec("INSERT INTO tblTeamMember (TeamID, UserID) VALUES (@p0, @p1)", team, id);

                Assert.Equal(0, Login(id, "secret1", out User user, true));
                Assert.Equal(21, user.UserFunctionAccess.Count);
                Assert.Equal("F", user.UserFunctionAccess.Single(f => f.FunctionName == MyEnums.FunctionAccess_MaintainUsers).AccessType);
                Assert.Equal(MyEnums.UserAccess_None, user.UserFunctionAccess.Single(f => f.FunctionName == MyEnums.FunctionAccess_LAABilling).AccessType);
                Assert.Equal(new[] { "A", "C" }, user.AuthorisedCaseTypes.Select(c => c.Code));
                Assert.Equal(new[] { 200m, 150.5m }, user.AuthorisedCaseTypes.Select(c => c.Rate));
                Assert.Equal(new[] { id + "@acme.example", "b@acme.example" }, user.EmailAddresses);
                Assert.Equal(new[] { other }, user.DelegateForUserIDs);
                Assert.Equal(team, Assert.Single(user.MemberOfTeams).ID);
            }
            finally
            {
                UsersDb.DeleteUser(id);
                UsersDb.DeleteUser(other);
                TestDb.Exec("DELETE FROM tblTeam WHERE ID = @p0", team);
            }
        }

        [Fact]
        public void ChargingRateIsTheCasesRateForTheUserThenForAllThenTheCaseTypes()
        {
            string id = UsersDb.NewUser("secret1");
            int caseID = TestDb.NewID();
            try
            {
                TestDb.Exec("INSERT INTO tblUserCaseType (UserID, CaseType, ChargingRate) VALUES (@p0, 'A', 200)", id);
                TestDb.Exec("INSERT INTO tblCaseChargingRate (CaseID, UserID, ChargingRate) VALUES (@p0, NULL, 175)", caseID);
                User user = new User { ID = id, ChargingRate = 150.5m };
                Assert.Equal(200m, user.GetChargingRate(Conn, caseID, "A", 0));
                Assert.Equal(175m, user.GetChargingRate(Conn, caseID, "A", 1));
                TestDb.Exec("INSERT INTO tblCaseChargingRate (CaseID, UserID, ChargingRate) VALUES (@p0, @p1, 250)", caseID, id);
                Assert.Equal(250m, user.GetChargingRate(Conn, caseID, "A", 1));
                Assert.Equal(250m, user.GetChargingRate(Conn, caseID, "Z", 1));
                Assert.Equal(200m, user.GetChargingRate(Conn, caseID + 1, "A", 1));
            }
            finally
            {
                UsersDb.DeleteUser(id);
                TestDb.Exec("DELETE FROM tblCaseChargingRate WHERE CaseID = @p0", caseID);
            }
        }

        [Fact]
        public void AccessTokensSignatureAndAddressLookUp()
        {
            string id = UsersDb.NewUser("secret1");
            try
            {
                DateTime until = new DateTime(2030, 1, 2, 3, 4, 5);
                new User { ID = id, AccessToken = "acc-" + id, RefreshToken = "ref-" + id, AccessTokenValidUntil = until, RefreshTokenValidUntil = until.AddDays(30) }.UpdateAccessToken(Conn);
                User read = new User { ID = id };
                read.GetDetails(Conn, false, false, false, 0, out _);
                Assert.Equal(new object[] { "acc-" + id, "ref-" + id, until, until.AddDays(30) }, new object[] { read.AccessToken, read.RefreshToken, read.AccessTokenValidUntil, read.RefreshTokenValidUntil });

                TestDb.Exec("UPDATE Users SET Signature = @p1 WHERE ID = @p0", id, new byte[] { 1, 2, 3 });
                Assert.Equal(new byte[] { 1, 2, 3 }, read.GetSignature(Conn));

                TestDb.Exec("INSERT INTO tblUserEmailAddress (UserID, EmailAddress) VALUES (@p0, @p1)", id, "other-" + id + "@acme.example");
                User found = new User();
                Assert.True(found.GetUserIDByEmailAddress(Conn, "other-" + id + "@acme.example"));
                Assert.Equal(new[] { id, "Tess", "Tester" }, new[] { found.ID, found.Forename, found.Surname });
                Assert.False(new User().GetUserIDByEmailAddress(Conn, "nobody-" + id + "@acme.example"));
            }
            finally { UsersDb.DeleteUser(id); }
        }

        [Fact]
        public void CaseAndTaskCountsLeaveOutClosedCasesAndCompletedTasks()
        {
            string id = UsersDb.NewUser("secret1");
            try
            {
                TestDb.Exec("INSERT INTO tblCase (Status, FeeEarnerID, SupervisorID) VALUES ('NEW', @p0, NULL), ('CLOSED', @p0, NULL), ('NEW', 'other', @p0)", id);
                TestDb.Exec("INSERT INTO tblTask (Status, Type, UserID, Task) VALUES ('N', 'M', @p0, 'call'), ('C', 'M', @p0, 'done')", id);
                Assert.Equal((1, 1, 1), new User { ID = id }.GetUserCasesAndTaskCount(Conn));
            }
            finally
            {
                TestDb.Exec("DELETE FROM tblCase WHERE FeeEarnerID = @p0 OR SupervisorID = @p0", id);
                TestDb.Exec("DELETE FROM tblTask WHERE UserID = @p0", id);
                UsersDb.DeleteUser(id);
            }
        }

        [Fact]
        public void LastEmailAddressPerCaseKeepsTheLatest()
        {
            string id = "u" + TestDb.NewID();
            int caseID = TestDb.NewID();
            try
            {
                new UserCaseLastEmailAddress { UserID = id, CaseID = caseID, EmailAddress = "first@acme.example" }.AddUpdate(Conn, id);
                new UserCaseLastEmailAddress { UserID = id, CaseID = caseID, EmailAddress = "second@acme.example" }.AddUpdate(Conn, id);
                UserCaseLastEmailAddress read = new UserCaseLastEmailAddress { UserID = id, CaseID = caseID };
                read.Read(Conn);
                Assert.Equal("second@acme.example", read.EmailAddress);
                read = new UserCaseLastEmailAddress { UserID = id, CaseID = caseID + 1 };
                read.Read(Conn);
                Assert.Equal("", read.EmailAddress);
            }
            finally { UsersDb.DeleteUser(id); }
        }
    }
}
