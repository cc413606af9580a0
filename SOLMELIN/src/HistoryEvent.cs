using System;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
    /// <summary>One history line against an organisation, third party and/or job (a value type: callers start from Nothing or New).</summary>
    public struct HistoryEvent
    {
        public string OrgId { get; set; }
        public string ThirdPartyID { get; set; }
        public int JobID { get; set; }
        public string UserID { get; set; }
        public string Narrative { get; set; }
        public char TypeofEntry { get; set; }
        public string FileName { get; set; }

        /// <summary>Adds the line through uspAddHistoryEvent; inside the caller's transaction when pSqlConn and pSqlTrans are given.</summary>
        public bool AddHistoryRecord(string pConn, SqlConnection pSqlConn, SqlTransaction pSqlTrans, string pUserID)
        {
            SqlConnection myConnection = pSqlConn ?? new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.CommandType = CommandType.StoredProcedure;
            myCommand.CommandText = "uspAddHistoryEvent";
            myCommand.Transaction = pSqlTrans;

            myCommand.Parameters.Add("@OrgID", SqlDbType.NVarChar, 50).Value = (object)OrgId ?? DBNull.Value;
            myCommand.Parameters.Add("@ThirdPartyID", SqlDbType.NVarChar, 50).Value = (object)ThirdPartyID ?? DBNull.Value;
            myCommand.Parameters.Add("@JobID", SqlDbType.Int).Value = JobID;
            myCommand.Parameters.Add("@HistoryUserID", SqlDbType.NVarChar, 50).Value = (object)UserID ?? DBNull.Value;
            myCommand.Parameters.Add("@Narrative", SqlDbType.NVarChar, -1).Value = (object)Narrative ?? DBNull.Value;
            myCommand.Parameters.Add("@TypeofEntry", SqlDbType.NChar, 1).Value = TypeofEntry == '\0' ? (object)DBNull.Value : TypeofEntry.ToString();
            myCommand.Parameters.Add("@FileName", SqlDbType.NVarChar, 500).Value = (object)FileName ?? DBNull.Value;
            myCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUserID;

            try
            {
                if (pSqlConn == null) myConnection.Open();
                myCommand.ExecuteNonQuery();
            }
            finally
            {
                if (pSqlConn == null)
                {
                    myConnection.Close();
                    myConnection.Dispose();
                }
                myCommand.Dispose();
            }

            return true;
        }
    }
}
