using System;
using System.Data.SqlClient;
using NorteVo;

namespace CSharp.Tests.Users
{
    /// <summary>The test database, fresh keys and plain SQL for rows no project code writes (users, their grants, teams).</summary>
    internal static class UsersDb
    {
        public static readonly string Conn = Environment.GetEnvironmentVariable("INSIGHT_TEST_CONN") ?? "Server=127.0.0.1;Database=Insight;User ID=insight;Password=insight";
        private static readonly Random Rnd = new Random();

        public static int NewID()
        {
            lock (Rnd) return Rnd.Next(1000000, int.MaxValue);
        }

        public static object Exec(string pSql, params object[] pValues)
        {
            using (SqlConnection conn = new SqlConnection(Conn))
            using (SqlCommand cmd = new SqlCommand(pSql, conn))
            {
                for (int i = 0; i < pValues.Length; i++) cmd.Parameters.AddWithValue("@p" + i, pValues[i] ?? DBNull.Value);
                conn.Open();
                return cmd.ExecuteScalar();
            }
        }

        /// <summary>A fee earner whose password (old-style hash) is pPassword; its address is ID@acme.example.</summary>
        public static string NewUser(string pPassword, string pRevoked = "N")
        {
            string id = "u" + NewID();
            Exec("INSERT INTO Users (ID, Surname, Forename, FeeEarner, Supervisor, ChargingRate, Password, Revoked, EmailAddress, DefaultCaseType, LastUpdatedTime) " +
                "VALUES (@p0, 'Tester', 'Tess', 'Y', 'N', 150.5, @p1, @p2, @p3, 'A', NOW())", id, TDES.SHA512_Unicode(pPassword.ToUpper()), pRevoked, id + "@acme.example");
            return id;
        }

        public static void DeleteUser(string pID)
        {
            foreach (string t in new[] { "tblUserTimeLog", "tblUserFunctionAccess", "tblUserCaseType", "tblUserEmailAddress", "tblTeamMember", "tblCaseChargingRate", "tblUserCaseLastEmailAddress" })
                Exec("DELETE FROM " + t + " WHERE UserID = @p0", pID);
            Exec("DELETE FROM tblUserDelegate WHERE UserID = @p0 OR DelegateUserID = @p0", pID);
            Exec("DELETE FROM tblResource WHERE ResourceType = 'User' AND ResourceID2 = @p0", pID);
            Exec("DELETE FROM Users WHERE ID = @p0", pID);
        }
    }
}
