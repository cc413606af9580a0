using System;
using System.Data.SqlClient;

namespace CSharp.Tests.Cases
{
    /// <summary>The test database, fresh case numbers and plain SQL for rows no project code writes (entity definitions) and for clearing up.</summary>
    internal static class CasesDb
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

        /// <summary>Deletes what a test left in the case tables for pCaseID.</summary>
        public static void DeleteCase(int pCaseID)
        {
            foreach (string t in new[] { "tblAccident", "tblCaseAltVeh", "tblCaseBus", "tblCaseFunding", "tblCaseVehicle", "tblCaseInsurance", "tblCaseTag", "tblCaseClient",
                "tblCaseDefendant", "tblCaseOrg", "tblCasePerson", "CaseDocument", "tblAlert", "tblCorrespondancePendingReview", "LAACaseBillingStage" })
                Exec("DELETE FROM " + t + " WHERE CaseID = @p0", pCaseID);
            Exec("DELETE FROM tblDynamicData WHERE DetailsCaseID = @p0", pCaseID);
        }

        public static void DeletePeople(params string[] pIDs)
        {
            foreach (string id in pIDs)
            {
                Exec("DELETE FROM tblOrgContact WHERE OrgID = @p0 OR ContactID = @p0", id);
                Exec("DELETE FROM tblOrganisation WHERE ID = @p0", id);
                Exec("DELETE FROM tblThirdParty WHERE ID = @p0", id);
            }
        }
    }
}
