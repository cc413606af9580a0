using System;
using System.Data.SqlClient;

namespace CSharp.Tests
{
    /// <summary>The test database (started by stubs/start.sh), fresh numeric keys and plain SQL for rows no project code writes and for clearing up.</summary>
    internal static class TestDb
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
    }
}
