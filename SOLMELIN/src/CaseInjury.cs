/*
 * Loads and saves the injury rows for one case. ReadCaseInjury returns every row from
 * uspRetrieveCaseInjury for a case ID as new CaseInjury objects. The caller edits that list, marks
 * entries with the public added, updated and deleted flags, and hands it to UpdateInjuryDetails.
 * That method replays each flagged entry as a delete or an update call inside one transaction.
 * Entries with no flag set are skipped, so only the flags decide what reaches the database.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
    public class CaseInjury
    {
        /// <summary>
        /// UpdateInjuryDetails acts on these markers. deleted is checked first, so an entry marked
        /// both added and deleted is only deleted.
        /// </summary>
        public bool added;
        public bool updated;
        public bool deleted;

        public int ID { get; set; }
        public int CaseID { get; set; }
        public string InjuryType { get; set; }
        public bool WhipLash { get; set; }
        public bool Fracture { get; set; }
        public string InjurySubType { get; set; }
        public string InjuryDescription { get; set; }
        public DateTime LastUpdatedTime { get; set; }
        public string LastUpdatedUser { get; set; }
        /// <summary>
        /// Reads nothing from this instance's own fields and returns a new list, which is empty
        /// when the case has no rows.
        /// </summary>
        public List<CaseInjury> ReadCaseInjury(string pConn, int pCaseID)
        {
            List<CaseInjury> Injuries = new List<CaseInjury>();

            SqlConnection sqlConn = new SqlConnection(pConn);
            SqlCommand sqlCmd = sqlConn.CreateCommand();
            sqlCmd.CommandText = "uspRetrieveCaseInjury";
            sqlCmd.CommandType = CommandType.StoredProcedure;
            sqlCmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = pCaseID;

            try
            {
                sqlConn.Open();
                SqlDataReader sqlDr = sqlCmd.ExecuteReader();

                // Columns are read by position 0 to 8, so the result set must keep this order: ID,
                // CaseID, InjuryType, WhipLash, Fracture, InjurySubType, InjuryDescription,
                // LastUpdatedTime, LastUpdatedUser. A NULL column leaves the property's default:
                // null for strings, false for flags, 0 for IDs and DateTime.MinValue for the time.
                while (sqlDr.Read())
                {
                    CaseInjury injury = new CaseInjury();
                    if (!sqlDr.IsDBNull(0))
                    {
                        injury.ID = sqlDr.GetInt32(0);
                    }
                    if (!sqlDr.IsDBNull(1))
                    {
                        injury.CaseID = sqlDr.GetInt32(1);
                    }
                    if (!sqlDr.IsDBNull(2))
                    {
                        injury.InjuryType = sqlDr.GetString(2);
                    }
                    if (!sqlDr.IsDBNull(3))
                    {
                        injury.WhipLash = sqlDr.GetBoolean(3);
                    }
                    if (!sqlDr.IsDBNull(4))
                    {
                        injury.Fracture = sqlDr.GetBoolean(4);
                    }
                    if (!sqlDr.IsDBNull(5))
                    {
                        injury.InjurySubType = sqlDr.GetString(5);
                    }
                    if (!sqlDr.IsDBNull(6))
                    {
                        injury.InjuryDescription = sqlDr.GetString(6);
                    }
                    if (!sqlDr.IsDBNull(7))
                    {
                        injury.LastUpdatedTime = sqlDr.GetDateTime(7); 
                    }
                    if (!sqlDr.IsDBNull(8))
                    {
                        injury.LastUpdatedUser = sqlDr.GetString(8);
                    }

                    Injuries.Add(injury);
                }

                sqlDr.Close();
            }
            catch
            {
                throw;
            }
            finally
            {
                // Closing here returns the connection even when the read throws.
                sqlConn.Close();
                sqlCmd.Dispose();
                sqlCmd = null;
            }
            return Injuries ;
        }

        /// <summary>
        /// Applies the flagged changes in pCaseInjuries for pCaseID as one transaction. Either
        /// every delete and update takes effect, or on any error all are rolled back and the
        /// exception is rethrown. A null list commits an empty transaction, and the method returns
        /// 0 whenever it completes.
        /// </summary>
        public int UpdateInjuryDetails(string pConn, string pUserID, int pCaseID, List<CaseInjury> pCaseInjuries)
        {
            SqlConnection sqlConn = new SqlConnection(pConn);
            SqlTransaction sqlTrans = null;

            // One command object is reused for every entry. Its parameters are cleared at the top
            // of each pass, so the previous entry's values are not sent again.
            SqlCommand sqlCmd = sqlConn.CreateCommand();
            sqlCmd.CommandType = CommandType.StoredProcedure;

            try
            {
                sqlConn.Open();
                sqlTrans = sqlConn.BeginTransaction();

                if (pCaseInjuries != null)
                {
                    foreach (CaseInjury injury in pCaseInjuries)
                    {
                        sqlCmd.Parameters.Clear();
                        if (injury.deleted)
                        {
                            sqlCmd.CommandText = "uspDeleteCaseInjury";

                            sqlCmd.Parameters.Add("@ID", SqlDbType.Int).Value = injury.ID;

                            sqlCmd.Transaction = sqlTrans;

                            sqlCmd.ExecuteNonQuery();
                        }
                        else if (injury.added || injury.updated)
                        {
                            // Added and updated entries both go through uspUpdateCaseInjury with
                            // the same parameters. An entry created in code without setting ID
                            // therefore sends ID 0.
                            sqlCmd.CommandText = "uspUpdateCaseInjury";

                            sqlCmd.Parameters.Add("@ID", SqlDbType.Int).Value = injury.ID;
                            // The case ID comes from pCaseID, not from the entry's own CaseID.
                            sqlCmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = pCaseID;
                            // InjuryType and InjurySubType are sent as fixed two-character values.
                            sqlCmd.Parameters.Add("@InjuryType", SqlDbType.Char, 2).Value = injury.InjuryType;
                            sqlCmd.Parameters.Add("@Whiplash", SqlDbType.Bit).Value = injury.WhipLash;
                            sqlCmd.Parameters.Add("@Fracture", SqlDbType.Bit).Value = injury.Fracture;
                            sqlCmd.Parameters.Add("@InjurySubType", SqlDbType.Char, 2).Value = injury.InjurySubType;
                            sqlCmd.Parameters.Add("@InjuryDescription", SqlDbType.NVarChar, 500).Value = injury.InjuryDescription;
                            sqlCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUserID;

                            sqlCmd.Transaction = sqlTrans;

                            sqlCmd.ExecuteNonQuery();
                        }
                    }
                }

                sqlTrans.Commit();
            }
            catch
            {
                // sqlTrans is still null if Open or BeginTransaction failed, and in that case the
                // null-conditional call skips the rollback.
                sqlTrans?.Rollback();
                throw;
            }
            finally
            {
                sqlConn.Close();
                sqlConn.Dispose();
                sqlConn = null;
                sqlTrans?.Dispose();
                sqlTrans = null;
                sqlCmd.Dispose();
                sqlCmd = null;
            }
            return 0;
        }

    }
}
