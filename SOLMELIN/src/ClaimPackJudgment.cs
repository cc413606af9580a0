/*
 * Reads and writes one judgment of a claim pack, and its list of detail rows, through SQL Server
 * stored procedures. Read loads the judgment by ID, claim pack and judgment index, then replaces
 * the detail list through ReadDetails, keyed on the ID it just loaded. Update writes the judgment
 * and takes the ID from the @OutID output parameter. It then calls UpdateDetails, which deletes or
 * writes each flagged detail inside one transaction. Each method opens and disposes its own
 * connection, so the judgment and its details are written on separate connections and in separate
 * units of work.
 */
using System;
using System.Collections.Generic;
using System.Text;
using System.Data.SqlClient;
using System.Data;

namespace SOLMELIN
{
    /// <summary>
    /// Dates use default(DateTime) to mean "not set". Read leaves a date at default when its column
    /// is NULL, and Update turns a default date back into NULL, so a round trip keeps missing dates
    /// missing.
    /// </summary>
    public class ClaimPackJudgment
    {
        public int ID { get; set; }
        public int ClaimPackID { get; set; }
        /// <summary>
        /// Read and Update both turn 0 into 1 before use, so an object whose index was never set
        /// addresses judgment index 1 of the claim pack.
        /// </summary>
        public int JudgmentIndex { get; set; }
        public string Comments { get; set; }
        public string TypeOfJudgment { get; set; }
        public DateTime JudgmentGivenDate { get; set; }
        public DateTime JudgmentSealedDate { get; set; }
        public DateTime JudgmentSentToClientDate { get; set; }
        public string JudgeID { get; set; }
        /// <summary>
        /// Sent as NChar(1), so only a single character fits.
        /// </summary>
        public string PaymentStatus { get; set; }
        public DateTime PaymentDueDate { get; set; }
        public DateTime PaymentDate { get; set; }
        public DateTime PaymentClientInformedDate { get; set; }
        public DateTime AppealDeadlineDate { get; set; }
        public string PaymentComments { get; set; }
        public string PayeeID { get; set; }
        public string PayeeRef { get; set; }
        public string PayeeContactID { get; set; }
        /// <summary>
        /// A public field, not a property. Read replaces it with a fresh list, and UpdateDetails
        /// skips it when null. Each entry's Deleted and Updated flags decide what UpdateDetails
        /// does with it.
        /// </summary>
        public List<ClaimPackJudgmentDetail> ClaimPackJudgmentDetails;
        public string LastUpdatedUser { get; set; }
        public DateTime LastUpdatedTime { get; set; }
        public DateTime AddedTime { get; set; }
        public bool Updated { get; set; }
        public bool Deleted { get; set; }
        public int Update(string pConn, User pUser, int pClaimPackID)
        {
            // Changes the object itself, so after the call JudgmentIndex reads 1 instead of 0.
            if (JudgmentIndex == 0) JudgmentIndex = 1;
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.CommandText = "uspUpdateClaimPackJudgment";
            myCommand.CommandType = CommandType.StoredProcedure;
            myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;

            // Example: with ClaimPackID 0 and pClaimPackID 12, the procedure receives 12. With
            // ClaimPackID 5, it receives 5 and pClaimPackID is ignored.
            if (ClaimPackID > 0)
                myCommand.Parameters.Add("@ClaimPackID", SqlDbType.Int).Value = ClaimPackID;
            else
                myCommand.Parameters.Add("@ClaimPackID", SqlDbType.Int).Value = pClaimPackID;

            myCommand.Parameters.Add("@JudgmentIndex", SqlDbType.Int).Value = JudgmentIndex;
            myCommand.Parameters.Add("@Comments", SqlDbType.NVarChar, 500).Value = Comments;
            myCommand.Parameters.Add("@TypeOfJudgment", SqlDbType.NVarChar, 100).Value = TypeOfJudgment;

            // default(DateTime) is 1 January 0001, which is below the lower limit of the SQL
            // datetime type (1753), so an unset date is sent as NULL.
            if (JudgmentGivenDate == default(DateTime))
                myCommand.Parameters.Add("@JudgmentGivenDate", SqlDbType.DateTime).Value = DBNull.Value;
            else
                myCommand.Parameters.Add("@JudgmentGivenDate", SqlDbType.DateTime).Value = JudgmentGivenDate;

            if (JudgmentSealedDate == default(DateTime))
                myCommand.Parameters.Add("@JudgmentSealedDate", SqlDbType.DateTime).Value = DBNull.Value;
            else
                myCommand.Parameters.Add("@JudgmentSealedDate", SqlDbType.DateTime).Value = JudgmentSealedDate;

            if (JudgmentSentToClientDate == default(DateTime))
                myCommand.Parameters.Add("@JudgmentSentToClientDate", SqlDbType.DateTime).Value = DBNull.Value;
            else
                myCommand.Parameters.Add("@JudgmentSentToClientDate", SqlDbType.DateTime).Value = JudgmentSentToClientDate;

            // Empty strings are treated like null here and stored as NULL. Comments and
            // TypeOfJudgment above are passed unchanged.
            if (string.IsNullOrEmpty(JudgeID))
                myCommand.Parameters.Add("@JudgeID", SqlDbType.NVarChar, 10).Value = DBNull.Value;
            else
                myCommand.Parameters.Add("@JudgeID", SqlDbType.NVarChar, 10).Value = JudgeID;

            if (string.IsNullOrEmpty(PaymentStatus))
                myCommand.Parameters.Add("@PaymentStatus", SqlDbType.NChar, 1).Value = DBNull.Value;
            else
                myCommand.Parameters.Add("@PaymentStatus", SqlDbType.NChar, 1).Value = PaymentStatus;

            if (PaymentDueDate == default(DateTime))
                myCommand.Parameters.Add("@PaymentDueDate", SqlDbType.DateTime).Value = DBNull.Value;
            else
                myCommand.Parameters.Add("@PaymentDueDate", SqlDbType.DateTime).Value = PaymentDueDate;

            if (PaymentDate == default(DateTime))
                myCommand.Parameters.Add("@PaymentDate", SqlDbType.DateTime).Value = DBNull.Value;
            else
                myCommand.Parameters.Add("@PaymentDate", SqlDbType.DateTime).Value = PaymentDate;

            if (PaymentClientInformedDate == default(DateTime))
                myCommand.Parameters.Add("@PaymentClientInformedDate", SqlDbType.DateTime).Value = DBNull.Value;
            else
                myCommand.Parameters.Add("@PaymentClientInformedDate", SqlDbType.DateTime).Value = PaymentClientInformedDate;

            if (string.IsNullOrEmpty(PaymentComments))
                myCommand.Parameters.Add("@PaymentComments", SqlDbType.NVarChar, 500).Value = DBNull.Value;
            else
                myCommand.Parameters.Add("@PaymentComments", SqlDbType.NVarChar, 500).Value = PaymentComments;

            if (AppealDeadlineDate == default(DateTime))
                myCommand.Parameters.Add("@AppealDeadlineDate", SqlDbType.DateTime).Value = DBNull.Value;
            else
                myCommand.Parameters.Add("@AppealDeadlineDate", SqlDbType.DateTime).Value = AppealDeadlineDate;

            if (string.IsNullOrEmpty(PayeeID))
                myCommand.Parameters.Add("@PayeeID", SqlDbType.NVarChar, 10).Value = DBNull.Value;
            else
                myCommand.Parameters.Add("@PayeeID", SqlDbType.NVarChar, 10).Value = PayeeID;

            if (string.IsNullOrEmpty(PayeeRef))
                myCommand.Parameters.Add("@PayeeRef", SqlDbType.NVarChar, 50).Value = DBNull.Value;
            else
                myCommand.Parameters.Add("@PayeeRef", SqlDbType.NVarChar, 50).Value = PayeeRef;

            if (string.IsNullOrEmpty(PayeeContactID))
                myCommand.Parameters.Add("@PayeeContactID", SqlDbType.NVarChar, 10).Value = DBNull.Value;
            else
                myCommand.Parameters.Add("@PayeeContactID", SqlDbType.NVarChar, 10).Value = PayeeContactID;

            // pUser is dereferenced here, so a null user throws before the connection is opened.
            myCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUser.ID;
            // The stored procedure fills this output parameter. Its value becomes the judgment's
            // ID after execution.
            SqlParameter myParam = myCommand.Parameters.Add("@OutID", SqlDbType.Int);
            myParam.Direction = ParameterDirection.Output;

            try
            {
                myConnection.Open();
                myCommand.ExecuteNonQuery();
                // Overwriting ID here lets UpdateDetails below attach the details to the stored
                // row's ID.
                ID = Convert.ToInt32(myCommand.Parameters["@OutID"].Value);
            }
            catch
            {
                // A bare throw rethrows with the original stack trace, and the finally block still
                // closes the connection.
                throw;
            }
            finally
            {
                myConnection.Close();
                myConnection.Dispose();
                myConnection = null;
                myCommand.Dispose();
                myCommand = null;
            }

            // Runs only after the judgment's connection is closed, on a new connection with its
            // own transaction. If saving the details throws, this code does not undo the judgment
            // write.
            UpdateDetails(pConn, pUser.ID, ID);
            return 0;
        }
        /// <summary>
        /// Sends only ID and the user ID, and returns true whenever no exception is thrown. The
        /// in-memory detail list is not touched.
        /// </summary>
        public bool Delete(string pConn, User pUser)
        {
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.CommandText = "uspDeleteClaimPackJudgment";
            myCommand.CommandType = CommandType.StoredProcedure;
            myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            myCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUser.ID;

            try
            {
                myConnection.Open();
                myCommand.ExecuteNonQuery();
            }
            catch
            {
                throw;
            }
            finally
            {
                myConnection.Close();
                myConnection.Dispose();
                myConnection = null;
                myCommand.Dispose();
                myCommand = null;
            }
            return true;
        }
        /// <summary>
        /// Returns true when the procedure yields at least one row. With several rows, each pass
        /// overwrites the properties, so the last row wins. A NULL column leaves the property's
        /// current value in place, so reusing an object can keep values from an earlier read.
        /// </summary>
        public bool Read(string pConn, int pClaimPackID)
        {
            bool mReturn = false;
            // Same 0 to 1 rule as Update, so a lookup with no index set asks for index 1.
            if (JudgmentIndex == 0) JudgmentIndex = 1;
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.CommandText = "uspReadClaimPackJudgment";
            myCommand.CommandType = CommandType.StoredProcedure;
            myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            myCommand.Parameters.Add("@ClaimPackID", SqlDbType.Int).Value = pClaimPackID;
            myCommand.Parameters.Add("@JudgmentIndex", SqlDbType.Int).Value = JudgmentIndex;

            try
            {
                myConnection.Open();
                SqlDataReader myReader = myCommand.ExecuteReader();

                // Columns are read by position, so the order of the procedure's result set must
                // match indexes 0 to 20 exactly.
                while (myReader.Read())
                {
                    mReturn = true;
                    if (!myReader.IsDBNull(0)) ID = myReader.GetInt32(0);
                    if (!myReader.IsDBNull(1)) ClaimPackID = myReader.GetInt32(1);
                    if (!myReader.IsDBNull(2)) JudgmentIndex = myReader.GetInt32(2);
                    if (!myReader.IsDBNull(3)) Comments = myReader.GetString(3);
                    if (!myReader.IsDBNull(4)) TypeOfJudgment = myReader.GetString(4);
                    if (!myReader.IsDBNull(5)) JudgmentGivenDate = myReader.GetDateTime(5);
                    if (!myReader.IsDBNull(6)) JudgmentSealedDate = myReader.GetDateTime(6);
                    if (!myReader.IsDBNull(7)) JudgmentSentToClientDate = myReader.GetDateTime(7);
                    if (!myReader.IsDBNull(8)) JudgeID = myReader.GetString(8);
                    if (!myReader.IsDBNull(9)) PaymentStatus = myReader.GetString(9);
                    if (!myReader.IsDBNull(10)) PaymentDueDate = myReader.GetDateTime(10);
                    if (!myReader.IsDBNull(11)) PaymentDate = myReader.GetDateTime(11);
                    if (!myReader.IsDBNull(12)) PaymentClientInformedDate = myReader.GetDateTime(12);
                    if (!myReader.IsDBNull(13)) PaymentComments = myReader.GetString(13);
                    if (!myReader.IsDBNull(14)) AppealDeadlineDate = myReader.GetDateTime(14);
                    if (!myReader.IsDBNull(15)) PayeeID = myReader.GetString(15);
                    if (!myReader.IsDBNull(16)) PayeeRef = myReader.GetString(16);
                    if (!myReader.IsDBNull(17)) PayeeContactID = myReader.GetString(17);
                    // The result set has the last-updated time at 18 and the user at 19, the
                    // reverse of the property order.
                    if (!myReader.IsDBNull(18)) LastUpdatedTime = myReader.GetDateTime(18);
                    if (!myReader.IsDBNull(19)) LastUpdatedUser = myReader.GetString(19);
                    if (!myReader.IsDBNull(20)) AddedTime = myReader.GetDateTime(20);

                }
                myReader.Close();
            }
            catch
            {
                throw;
            }
            finally
            {
                myConnection.Close();
                myConnection.Dispose();
                myConnection = null;
                myCommand.Dispose();
                myCommand = null;
            }
            // Runs even when no row matched. In that case ID is still the value the caller set,
            // and the details are loaded for that ID.
            ClaimPackJudgmentDetails = ReadDetails(pConn, ID);
            return mReturn;
        }
        /// <summary>
        /// One connection, one transaction and one reused command handle the whole list. Deleted
        /// takes precedence over Updated, and entries with neither flag are skipped.
        /// pClaimPackJudgmentID replaces each detail's own parent ID in the write. A null list just
        /// commits an empty transaction. Always returns 0 on success.
        /// </summary>
        public int UpdateDetails(string pConn, string pUserID, int pClaimPackJudgmentID)
        {
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlTransaction mTransaction = null;
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.CommandType = CommandType.StoredProcedure;

            try
            {
                myConnection.Open();
                mTransaction = myConnection.BeginTransaction();

                if (ClaimPackJudgmentDetails != null)
                {
                    foreach (ClaimPackJudgmentDetail jdetail in ClaimPackJudgmentDetails)
                    {
                        // The command is reused across entries with different parameter sets, so
                        // leftovers from the previous entry must be cleared first.
                        myCommand.Parameters.Clear();

                        if (jdetail.Deleted)
                        {
                            myCommand.CommandText = "uspDeleteClaimPackJudgmentDetail";
                            myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = jdetail.ID;
                            // SqlCommand requires its Transaction to be set explicitly while the
                            // connection has a pending local transaction. Without this line,
                            // ExecuteNonQuery throws.
                            myCommand.Transaction = mTransaction;
                            myCommand.ExecuteNonQuery();
                        }
                        else if (jdetail.Updated)
                        {
                            myCommand.CommandText = "uspUpdateClaimPackJudgmentDetail";
                            myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = jdetail.ID;
                            myCommand.Parameters.Add("@ClaimPackJudgmentID", SqlDbType.Int).Value = pClaimPackJudgmentID;
                            myCommand.Parameters.Add("@ClaimPackDetailsID", SqlDbType.Int).Value = jdetail.ClaimPackDetailsID;

                            // Only a null Outcome becomes NULL. An empty string is stored as
                            // empty, unlike the IsNullOrEmpty checks in Update.
                            if (jdetail.Outcome == null)
                                myCommand.Parameters.Add("@Outcome", SqlDbType.NVarChar, 100).Value = DBNull.Value;
                            else
                                myCommand.Parameters.Add("@Outcome", SqlDbType.NVarChar, 100).Value = jdetail.Outcome;

                            // Comments and the three money values are passed as they stand, with
                            // no null check.
                            myCommand.Parameters.Add("@Comments", SqlDbType.NVarChar, 500).Value = jdetail.Comments;
                            myCommand.Parameters.Add("@GrossValue", SqlDbType.Money).Value = jdetail.GrossValue;
                            myCommand.Parameters.Add("@VATValue", SqlDbType.Money).Value = jdetail.VATValue;
                            myCommand.Parameters.Add("@NetValue", SqlDbType.Money).Value = jdetail.NetValue;

                            if (jdetail.ECResult == null)
                                myCommand.Parameters.Add("@ECResult", SqlDbType.NVarChar, 50).Value = DBNull.Value;
                            else
                                myCommand.Parameters.Add("@ECResult", SqlDbType.NVarChar, 50).Value = jdetail.ECResult;

                            if (jdetail.RMResult == null)
                                myCommand.Parameters.Add("@RMResult", SqlDbType.NVarChar, 50).Value = DBNull.Value;
                            else
                                myCommand.Parameters.Add("@RMResult", SqlDbType.NVarChar, 50).Value = jdetail.RMResult;

                            myCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUserID;
                            SqlParameter myParam = myCommand.Parameters.Add("@OutID", SqlDbType.Int);
                            myParam.Direction = ParameterDirection.Output;
                            myCommand.Transaction = mTransaction;
                            myCommand.ExecuteNonQuery();
                            // Copies the stored ID back, so an entry written with ID 0 carries its
                            // new ID afterwards. Deleted entries keep their old ID and stay in the
                            // list.
                            jdetail.ID = Convert.ToInt32(myCommand.Parameters["@OutID"].Value);
                        }
                    }
                }
                // Reached only when every flagged detail succeeded, so the detail changes are
                // applied together or not at all.
                mTransaction.Commit();
            }
            catch
            {
                // Undoes every detail change made so far in this call, then rethrows the original
                // error.
                mTransaction.Rollback();
                throw;
            }
            finally
            {
                myConnection.Close();
                myConnection.Dispose();
                myConnection = null;
                mTransaction.Dispose();
                mTransaction = null;
                myCommand.Dispose();
                myCommand = null;
            }

            return 0;
        }
        /// <summary>
        /// Returns a new list, which is empty when no rows match. It does not set
        /// ClaimPackJudgmentDetails itself; Read assigns the result.
        /// </summary>
        public List<ClaimPackJudgmentDetail> ReadDetails(string pConn, int pClaimPackJudgmentID)
        {
            List<ClaimPackJudgmentDetail> mClaimPackJudgmentDetails = new List<ClaimPackJudgmentDetail>();
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.CommandText = "uspReadClaimPackJudgmentDetails";
            myCommand.CommandType = CommandType.StoredProcedure;
            myCommand.Parameters.Add("@ClaimPackJudgmentID", SqlDbType.Int).Value = pClaimPackJudgmentID;

            try
            {
                myConnection.Open();
                SqlDataReader myReader = myCommand.ExecuteReader();

                while (myReader.Read())
                {
                    ClaimPackJudgmentDetail mClaimPackJudgmentDetail = new ClaimPackJudgmentDetail();
                    if (!myReader.IsDBNull(0)) mClaimPackJudgmentDetail.ID = myReader.GetInt32(0);
                    if (!myReader.IsDBNull(1)) mClaimPackJudgmentDetail.ClaimPackJudgmentID = myReader.GetInt32(1);
                    if (!myReader.IsDBNull(2)) mClaimPackJudgmentDetail.ClaimPackDetailsID = myReader.GetInt32(2);
                    if (!myReader.IsDBNull(3)) mClaimPackJudgmentDetail.Outcome = myReader.GetString(3);
                    if (!myReader.IsDBNull(4)) mClaimPackJudgmentDetail.Comments = myReader.GetString(4);
                    // GetSqlMoney(...).Value converts the SQL money column to a decimal.
                    if (!myReader.IsDBNull(5)) mClaimPackJudgmentDetail.GrossValue = myReader.GetSqlMoney(5).Value;
                    if (!myReader.IsDBNull(6)) mClaimPackJudgmentDetail.VATValue = myReader.GetSqlMoney(6).Value; 
                    if (!myReader.IsDBNull(7)) mClaimPackJudgmentDetail.NetValue = myReader.GetSqlMoney(7).Value;
                    if (!myReader.IsDBNull(8)) mClaimPackJudgmentDetail.ECResult = myReader.GetString(8);
                    if (!myReader.IsDBNull(9)) mClaimPackJudgmentDetail.RMResult = myReader.GetString(9);
                    if (!myReader.IsDBNull(10)) mClaimPackJudgmentDetail.LastUpdatedTime = myReader.GetDateTime(10);
                    if (!myReader.IsDBNull(11)) mClaimPackJudgmentDetail.LastUpdatedUser = myReader.GetString(11);
                    // Columns 12 to 18 (claim type, subtype, claimed amounts, added time and
                    // source) are only read. UpdateDetails never sends them back.
                    if (!myReader.IsDBNull(12)) mClaimPackJudgmentDetail.ClaimType = myReader.GetInt32(12);
                    if (!myReader.IsDBNull(13)) mClaimPackJudgmentDetail.ClaimSubType = myReader.GetInt32(13);
                    if (!myReader.IsDBNull(14)) mClaimPackJudgmentDetail.ClaimedGrossValue = myReader.GetSqlMoney(14).Value;
                    if (!myReader.IsDBNull(15)) mClaimPackJudgmentDetail.ClaimedVATValue = myReader.GetSqlMoney(15).Value;
                    if (!myReader.IsDBNull(16)) mClaimPackJudgmentDetail.ClaimedNetValue = myReader.GetSqlMoney(16).Value;
                    if (!myReader.IsDBNull(17)) mClaimPackJudgmentDetail.AddedTime = myReader.GetDateTime(17);
                    if (!myReader.IsDBNull(18)) mClaimPackJudgmentDetail.Source = myReader.GetString(18);
                    mClaimPackJudgmentDetails.Add(mClaimPackJudgmentDetail);
                }
                myReader.Close();
            }
            catch
            {
                throw;
            }
            finally
            {
                myConnection.Close();
                myConnection.Dispose();
                myConnection = null;
                myCommand.Dispose();
                myCommand = null;
            }

            // Column order 0 to 18 must match the procedure's result set, just as in Read.
            return mClaimPackJudgmentDetails;
        }
    }
}
