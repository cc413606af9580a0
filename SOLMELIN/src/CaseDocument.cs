/*
 * Maps one case document record to and from a SQL Server database through stored procedures. Read
 * fills the object from uspGetDocumentDetails, using CaseID and DocumentID as the lookup values.
 * The two AddUpdate methods send every stored field, built by the shared AddParameters helper, to
 * one of two save procedures. Delete and the lock methods work on ID alone, so ID must be set
 * (typically by a successful Read) before they are called. Each method opens its own connection
 * from the string passed in, rethrows any database error and closes the connection in a finally
 * block, so an instance holds no connection between calls.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
   /// <summary>
   /// Each instance holds one document's fields. CaseID and DocumentID pick the row in Read, while
   /// ID is the key that Delete, TryLock and UnLock act on.
   /// </summary>
   public class CaseDocument
    {
        public int ID { get; set; }
        public int CaseID { get; set; }
        public string DocumentID { get; set; }
        public string Type { get; set; }
        public string SubType { get; set; }
        public string Title { get; set; }
        public string Description { get; set; }
        public string Filename { get; set; }
        public string Status { get; set; }
        public DateTime Timestamp { get; set; }
        public string LastUpdatedUser { get; set; }
        public DateTime LastUpdatedTime { get; set; }
        public bool Selected { get; set; }
        public string LockUser { get; set; }
        public Boolean ReceiptRequired { get; set; }
        public Boolean Urgent { get; set; }
        public string SenderID { get; set; }
        public string Sender { get; set; }
        public string RecipientID { get; set; }
        public string Recipient { get; set; }
        public string OurRef { get; set; }
        public string YourRef { get; set; }
        public string FeeEarnerID { get; set; }
        /// <summary>
        /// Looks up the document by CaseID and DocumentID, copies the row into this instance and
        /// returns true when at least one row came back. Most fields are blanked first, so on a
        /// miss the caller sees ID 0, empty strings, false flags and Timestamp at
        /// DateTime.MinValue. CaseID, DocumentID and LastUpdatedTime keep the values they had on
        /// entry.
        /// </summary>
        public bool Read(string pConn)
        {
            bool blnFound = false;
            ID = 0;
            Type = "";
            SubType = "";
            Title = "";
            Description = "";
            Status = "";
            LastUpdatedUser = "";
            Selected = false;
            LockUser = "";
            ReceiptRequired = false;
            Urgent = false;
            SenderID = "";
            Sender = "";
            RecipientID = "";
            Recipient = "";
            OurRef = "";
            YourRef = "";
            // DateTime.MinValue equals default(DateTime), so if this unfound object is later
            // saved, AddParameters sends @Timestamp as NULL.
            Timestamp = DateTime.MinValue;
            Filename = "";
            FeeEarnerID = "";
            SqlConnection sqlConn = new SqlConnection(pConn);
            SqlCommand sqlCmd = sqlConn.CreateCommand();
            sqlCmd.CommandText = "uspGetDocumentDetails";
            sqlCmd.CommandType = CommandType.StoredProcedure;
            // A CaseID of 0 is sent as SQL NULL rather than as the number 0; AddParameters follows
            // the same rule.
            if(CaseID == 0)
                sqlCmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = DBNull.Value;
            else
                sqlCmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;
            sqlCmd.Parameters.Add("@DocumentID", SqlDbType.NVarChar, 255).Value = DocumentID;
            try
            {
                sqlConn.Open();
                SqlDataReader sqlDr = sqlCmd.ExecuteReader();

                // Each row overwrites every field, so if several rows come back the last one wins.
                // The mapping from reader columns to properties is done by
                // Utilities.ProcessCaseDocumentReader, and its result is then copied field by
                // field into this instance.
                while (sqlDr.Read())
                {
                    blnFound = true;
                    CaseDocument caseDoc = Utilities.ProcessCaseDocumentReader(sqlDr);
                    ID = caseDoc.ID;
                    // CaseID and DocumentID are overwritten as well, so after a match they hold
                    // the returned row's values even if CaseID was 0 on entry.
                    CaseID = caseDoc.CaseID;
                    Type = caseDoc.Type;
                    SubType = caseDoc.SubType;
                    DocumentID = caseDoc.DocumentID;
                    Title = caseDoc.Title;
                    Description = caseDoc.Description;
                    Filename = caseDoc.Filename;
                    Status = caseDoc.Status;
                    LastUpdatedUser = caseDoc.LastUpdatedUser;
                    LastUpdatedTime = caseDoc.LastUpdatedTime;
                    Timestamp = caseDoc.Timestamp;
                    Selected = caseDoc.Selected;
                    LockUser = caseDoc.LockUser;
                    ReceiptRequired = caseDoc.ReceiptRequired;
                    Urgent = caseDoc.Urgent;
                    SenderID = caseDoc.SenderID;
                    Sender = caseDoc.Sender;
                    RecipientID = caseDoc.RecipientID;
                    Recipient = caseDoc.Recipient;
                    OurRef = caseDoc.OurRef;
                    YourRef = caseDoc.YourRef;
                    FeeEarnerID = caseDoc.FeeEarnerID;
                }
                sqlDr.Close();
                sqlDr = null;
            }
            catch
            {
                // The bare throw keeps the original stack trace, and the finally block still
                // closes the connection and disposes the command as the exception leaves.
                throw;
            }
            finally
            {
                sqlConn.Close();
                sqlConn.Dispose();
                sqlConn = null;
                sqlCmd.Dispose();
                sqlCmd = null;
            }

            return blnFound;
        }
        /// <summary>
        /// Sends every stored field to uspAddCaseDocumentByDocumentID. It returns true whenever the
        /// call completes; a database failure surfaces as an exception, never as false.
        /// </summary>
        public bool AddUpdateByDocumentID(string pConn)
        {
            SqlConnection sqlConn = new SqlConnection(pConn);
            // AddParameters creates the command on this connection. Command text and type are set
            // afterwards, so both save methods share one parameter list.
            SqlCommand sqlCmd = AddParameters(sqlConn);

            sqlCmd.CommandText = "uspAddCaseDocumentByDocumentID";
            sqlCmd.CommandType = CommandType.StoredProcedure;
            try
            {
                sqlConn.Open();
                int intRowsAffected = 0;

                intRowsAffected = sqlCmd.ExecuteNonQuery();
            }
            catch
            {
                throw;
            }
            finally
            {
                sqlConn.Close();
                sqlConn.Dispose();
                sqlConn = null;
                sqlCmd.Dispose();
                sqlCmd = null;
            }
            return true;
        }
        /// <summary>
        /// Same as AddUpdateByDocumentID, with the identical parameter set, except that it calls
        /// uspAddCaseDocumentByFilename.
        /// </summary>
        public bool AddUpdateByFilename(string pConn)
        {
            SqlConnection sqlConn = new SqlConnection(pConn);
            SqlCommand sqlCmd = AddParameters(sqlConn);

            sqlCmd.CommandText = "uspAddCaseDocumentByFilename";
            sqlCmd.CommandType = CommandType.StoredProcedure;
            try
            {
                sqlConn.Open();
                int intRowsAffected = 0;

                intRowsAffected = sqlCmd.ExecuteNonQuery();
            }
            catch
            {
                throw;
            }
            finally
            {
                sqlConn.Close();
                sqlConn.Dispose();
                sqlConn = null;
                sqlCmd.Dispose();
                sqlCmd = null;
            }
            return true;
        }
        /// <summary>
        /// Builds a command on the given connection carrying every property except ID and
        /// LastUpdatedTime as typed parameters. The caller sets the procedure name and owns
        /// disposal of the returned command.
        /// </summary>
        private SqlCommand AddParameters(SqlConnection pSqlConn)
        { 
            SqlCommand sqlCmd = pSqlConn.CreateCommand();

            if (CaseID == 0)
                sqlCmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = DBNull.Value;
            else
                sqlCmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;
            sqlCmd.Parameters.Add("@DocumentID", SqlDbType.NVarChar, 255).Value = DocumentID;
            sqlCmd.Parameters.Add("@Type", SqlDbType.NVarChar, 10).Value = Type;
            sqlCmd.Parameters.Add("@SubType", SqlDbType.NVarChar, 50).Value = SubType;
            sqlCmd.Parameters.Add("@Title", SqlDbType.NVarChar, 255).Value = Title;
            sqlCmd.Parameters.Add("@Description", SqlDbType.NVarChar, 500).Value = Description;
            sqlCmd.Parameters.Add("@Filename", SqlDbType.NVarChar, 500).Value = Filename;
            sqlCmd.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = Status;
            sqlCmd.Parameters.Add("@LastUpdatedUser", SqlDbType.NVarChar, 50).Value = LastUpdatedUser;
            sqlCmd.Parameters.Add("@Selected", SqlDbType.Bit).Value = Selected;
            sqlCmd.Parameters.Add("@LockUser", SqlDbType.NVarChar, 50).Value = LockUser;
            sqlCmd.Parameters.Add("@ReceiptRequired", SqlDbType.Bit).Value = ReceiptRequired;
            sqlCmd.Parameters.Add("@Urgent", SqlDbType.Bit).Value = Urgent;
            sqlCmd.Parameters.Add("@SenderID", SqlDbType.NVarChar, 150).Value = SenderID;
            sqlCmd.Parameters.Add("@Sender", SqlDbType.NVarChar, 250).Value = Sender;
            sqlCmd.Parameters.Add("@RecipientID", SqlDbType.NVarChar, 150).Value = RecipientID;
            sqlCmd.Parameters.Add("@Recipient", SqlDbType.NVarChar, 250).Value = Recipient;
            sqlCmd.Parameters.Add("@OurRef", SqlDbType.NVarChar, 150).Value = OurRef;
            sqlCmd.Parameters.Add("@YourRef", SqlDbType.NVarChar, 150).Value = YourRef;
            sqlCmd.Parameters.Add("@FeeEarnerID", SqlDbType.NVarChar, 50).Value = FeeEarnerID;
            // An unset Timestamp, default(DateTime) (year 1), is sent as NULL. SQL Server's
            // datetime type starts in 1753, so passing DateTime.MinValue through would fail.
            if (Timestamp == default(DateTime))
            {
                sqlCmd.Parameters.Add("@Timestamp", SqlDbType.DateTime).Value = DBNull.Value;
            }
            else
            {
                sqlCmd.Parameters.Add("@Timestamp", SqlDbType.DateTime).Value = Timestamp;
            }
            return sqlCmd;
        }
        /// <summary>
        /// Removes the record matching ID, which is the only parameter sent. Returns true whenever
        /// no exception is thrown.
        /// </summary>
        public bool Delete(string pConn)
        {
            SqlConnection sqlConn = new SqlConnection(pConn);

            SqlCommand sqlCmd = sqlConn.CreateCommand();

            sqlCmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID;

            sqlCmd.CommandText = "uspDeleteCaseDocument";
            sqlCmd.CommandType = CommandType.StoredProcedure;
            try
            {
                sqlConn.Open();
                int intRowsAffected = 0;

                intRowsAffected = sqlCmd.ExecuteNonQuery();
            }
            catch
            {
                throw;
            }
            finally
            {
                sqlConn.Close();
                sqlConn.Dispose();
                sqlConn = null;
                sqlCmd.Dispose();
                sqlCmd = null;
            }
            return true;
        }

        /// <summary>
        /// Asks Utilities.LockEntityRecord to lock this record by ID under the entity name
        /// "CaseDocument" for pUserID. The first tuple value is returned unchanged and the second
        /// is stored in LockUser.
        /// </summary>
        public int TryLock(string pConn, string pUserID)
        {
            int intRetVal = 0;
            (int, string ) tplRetVals = Utilities.LockEntityRecord(pConn, pUserID, ID, "CaseDocument");
            intRetVal = tplRetVals.Item1;
            LockUser = tplRetVals.Item2;
            return intRetVal;
        }
        /// <summary>
        /// Releases the lock through Utilities.UnLockLockEntityRecord and returns its result.
        /// LockUser is set to null whatever that result is.
        /// </summary>
        public int UnLock(string pConn)
        {
            int intRetVal = 0;
            intRetVal = Utilities.UnLockLockEntityRecord(pConn, ID, "CaseDocument");
            LockUser = null;
            return intRetVal;
        }


    }
}
