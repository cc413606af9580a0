using System;
using System.Data.SqlClient;
using NorteVo;

namespace CSharp.Tests.Users
{
    /// <summary>Users written with plain SQL (no project code adds one) and their clearing up.</summary>
    internal static class UsersDb
    {
        /// <summary>A fee earner whose password (old-style hash) is pPassword; its address is ID@acme.example.</summary>
        public static string NewUser(string pPassword, string pRevoked = "N")
        {
            string id = "u" + TestDb.NewID();
            TestDb.Exec("INSERT INTO Users (ID, Surname, Forename, FeeEarner, Supervisor, ChargingRate, Password, Revoked, EmailAddress, DefaultCaseType, LastUpdatedTime) " +
                "VALUES (@p0, 'Tester', 'Tess', 'Y', 'N', 150.5, @p1, @p2, @p3, 'A', NOW())", id, TDES.SHA512_Unicode(pPassword.ToUpper()), pRevoked, id + "@acme.example");
            return id;
        }

        public static void DeleteUser(string pID)
        {
            foreach (string t in new[] { "tblUserTimeLog", "tblUserFunctionAccess", "tblUserCaseType", "tblUserEmailAddress", "tblTeamMember", "tblCaseChargingRate", "tblUserCaseLastEmailAddress" })
                TestDb.Exec("DELETE FROM " + t + " WHERE UserID = @p0", pID);
            TestDb.Exec("DELETE FROM tblUserDelegate WHERE UserID = @p0 OR DelegateUserID = @p0", pID);
            TestDb.Exec("DELETE FROM tblResource WHERE ResourceType = 'User' AND ResourceID2 = @p0", pID);
            TestDb.Exec("DELETE FROM Users WHERE ID = @p0", pID);
        }
    }
}
