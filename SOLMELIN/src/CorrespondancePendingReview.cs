/*
 * Saves, loads, lists and deletes records of correspondence held for review, using SQL Server
 * stored procedures. Each method opens its own connection from the connection string it is given
 * and closes it in a finally block, so instances share no connection. AddUpdate sends every
 * property and takes back the row ID. Read and Delete then act on that ID.
 * GetCorresspondenceByStatus returns matching rows as a DataTable and leaves the instance's
 * properties alone. Database exceptions are rethrown to the caller after cleanup.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
    public class CorrespondancePendingReview
    {

        public int ID { get; set; }
        public string Status { get; set; }
        public int CaseID { get; set; }
        public string RecipientReference { get; set; }
        public int RecipientDetailsIndex { get; set; }
        public string FileName { get; set; }
        public string LetterCode { get; set; }
        public bool Email { get; set; }
        public string EmailFrom { get; set; }
        public string EmailFromDisplayName { get; set; }
        public string EmailTo { get; set; }
        public string EmailBCC { get; set; }
        public string EmailSubject { get; set; }
        public string EmailAttachmentFilenames { get; set; }
        public string CreatedBy { get; set; }
        public DateTime CreatedTime { get; set; }
        public string Authoriser { get; set; }
        public DateTime AuthorisedTime { get; set; }
        public int BillingID { get; set; }
        public DateTime LastUpdatedTime { get; set; }
        public string LastUpdatedUser { get; set; }

        public bool AddUpdate (string pConn, string pUserID)
        {
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.CommandType = CommandType.StoredProcedure;
            myCommand.CommandText = "uspUpdateCorrespondancePendingReview";

            myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            myCommand.Parameters.Add("@Status", SqlDbType.Char, 1).Value = Status;
            myCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;
            myCommand.Parameters.Add("@RecipientReference", SqlDbType.NVarChar, 50).Value = RecipientReference;
            myCommand.Parameters.Add("@RecipientDetailsIndex", SqlDbType.Int).Value = RecipientDetailsIndex;
            myCommand.Parameters.Add("@Filename", SqlDbType.NVarChar,250).Value = FileName;
            myCommand.Parameters.Add("@LetterCode", SqlDbType.NVarChar, 150).Value = LetterCode;
            myCommand.Parameters.Add("@Email", SqlDbType.Bit).Value = Email;
            myCommand.Parameters.Add("@EmailFrom", SqlDbType.NVarChar, 250).Value = EmailFrom;
            myCommand.Parameters.Add("@EmailFromDisplayname", SqlDbType.NVarChar, 250).Value = EmailFromDisplayName;
            myCommand.Parameters.Add("@EmailTo", SqlDbType.NVarChar, 250).Value = EmailTo;
            myCommand.Parameters.Add("@EmailBCC", SqlDbType.NVarChar, 250).Value = EmailBCC;
            myCommand.Parameters.Add("@EmailSubject", SqlDbType.NVarChar, 100).Value = EmailSubject;
            // A size of -1 maps to NVARCHAR(MAX), so the attachment list has no length cap at this
            // parameter.
            myCommand.Parameters.Add("@EmailAttachmentFilenames", SqlDbType.NVarChar, -1).Value = EmailAttachmentFilenames;
            myCommand.Parameters.Add("@CreatedBy", SqlDbType.NVarChar, 10).Value = CreatedBy;
            // CreatedTime is sent as NULL unless it has been set. An unset DateTime is 1 Jan 0001,
            // which is below the earliest value SQL Server's DATETIME type accepts (1753), so
            // sending it would fail.
            myCommand.Parameters.Add("@CreatedTime", SqlDbType.DateTime).Value = DBNull.Value;
            if (CreatedTime != default(DateTime))
            {
                myCommand.Parameters[myCommand.Parameters.IndexOf("@CreatedTime")].Value = CreatedTime;
            }
            myCommand.Parameters.Add("@Authoriser", SqlDbType.NVarChar, 50).Value = Authoriser;
            // Same rule as CreatedTime: a record not yet authorised keeps the default time and is
            // stored as NULL.
            myCommand.Parameters.Add("@AuthorisedTime", SqlDbType.DateTime).Value = DBNull.Value;
            if (AuthorisedTime != default(DateTime))
            {
                myCommand.Parameters[myCommand.Parameters.IndexOf("@AuthorisedTime")].Value = AuthorisedTime;
            }
            myCommand.Parameters.Add("@BillingID", SqlDbType.Int).Value = BillingID;
            myCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID;
            
            var outputIdParam = myCommand.Parameters.Add ("@OutID", SqlDbType.Int);
            outputIdParam.Direction = ParameterDirection.Output;            

            try
            {
                myConnection.Open();
                myCommand.ExecuteNonQuery();
                // @OutID must come back as an integer. A NULL output arrives as DBNull.Value, and
                // the cast to int then throws InvalidCastException.
                this.ID = (int)myCommand.Parameters["@OutID"].Value;                
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                // These run whether or not the call succeeded, so the connection and command are
                // released on both paths.
                myConnection.Close();
                myConnection.Dispose();
                myConnection = null;
                myCommand.Dispose();
                myCommand = null;
            }

            return true;


        }

        /// <summary>
        /// Fills the properties from uspGetCorrespondancePendingReview for the current ID, reading
        /// columns by position, so the procedure's column order must match the indexes below. A
        /// NULL column leaves its property unchanged. With several rows, the last row wins; with
        /// none, nothing changes.
        /// </summary>
        public void Read (String pConn, string pUserID)
        {
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = this.ID;
            myCommand.CommandText = "uspGetCorrespondancePendingReview";
            myCommand.CommandType = CommandType.StoredProcedure;
            try
            {
                myConnection.Open();
                SqlDataReader rdr = myCommand.ExecuteReader();
                while (rdr.Read())
                {
                    if (!rdr.IsDBNull(0)) this.ID = rdr.GetInt32(0);
                    if (!rdr.IsDBNull(1)) this.Status = rdr.GetString(1);
                    if (!rdr.IsDBNull(2)) this.CaseID = rdr.GetInt32(2);
                    if (!rdr.IsDBNull(3)) this.RecipientReference = rdr.GetString(3);
                    // Column positions do not follow the property order: FileName is column 4 and
                    // RecipientDetailsIndex comes last at column 20.
                    if (!rdr.IsDBNull(4)) this.FileName = rdr.GetString(4);
                    if (!rdr.IsDBNull(5)) this.LetterCode = rdr.GetString(5);
                    if (!rdr.IsDBNull(6)) this.Email = rdr.GetBoolean(6);
                    if (!rdr.IsDBNull(7)) this.EmailFrom = rdr.GetString(7);
                    if (!rdr.IsDBNull(8)) this.EmailFromDisplayName = rdr.GetString(8);
                    if (!rdr.IsDBNull(9)) this.EmailTo = rdr.GetString(9);
                    if (!rdr.IsDBNull(10)) this.EmailBCC = rdr.GetString(10);
                    if (!rdr.IsDBNull(11)) this.EmailSubject = rdr.GetString(11);
                    if (!rdr.IsDBNull(12)) this.EmailAttachmentFilenames = rdr.GetString(12);
                    if (!rdr.IsDBNull(13)) this.CreatedBy = rdr.GetString(13);
                    if (!rdr.IsDBNull(14)) this.CreatedTime = rdr.GetDateTime(14);
                    if (!rdr.IsDBNull(15)) this.Authoriser = rdr.GetString(15);
                    if (!rdr.IsDBNull(16)) this.AuthorisedTime = rdr.GetDateTime(16);
                    if (!rdr.IsDBNull(17)) this.BillingID = rdr.GetInt32(17);
                    if (!rdr.IsDBNull(18)) this.LastUpdatedTime = rdr.GetDateTime(18);
                    if (!rdr.IsDBNull(19)) this.LastUpdatedUser = rdr.GetString(19);
                    // This column is read without a NULL check, so a NULL value here throws
                    // SqlNullValueException.
                    this.RecipientDetailsIndex = rdr.GetInt32(20);

                }
                rdr.Close();
            }
            catch (Exception)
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
        }

        /// <summary>
        /// Returns every row that uspGetCorresspondanceByStatus yields for a one-character status.
        /// A null authoriser is sent as SQL NULL instead of a name. No instance property is read or
        /// changed.
        /// </summary>
        public DataTable GetCorresspondenceByStatus (String pConn, String pStatus, String pAuthoriser)
        {
            DataTable dtbl = new DataTable();
            SqlConnection connection = new SqlConnection(pConn);
            SqlCommand command = connection.CreateCommand();
            command.CommandText = "uspGetCorresspondanceByStatus";
            command.Parameters.Add("@Status", SqlDbType.Char, 1).Value = pStatus;
            if (pAuthoriser == null)
                command.Parameters.Add("@Authoriser", SqlDbType.NVarChar, 50).Value = DBNull.Value;
            else
                command.Parameters.Add("@Authoriser", SqlDbType.NVarChar, 50).Value = pAuthoriser;
            command.CommandType = CommandType.StoredProcedure;

            SqlDataAdapter myAA = new SqlDataAdapter(command);
            try
            {
                connection.Open();
                // The connection is already open, so Fill leaves it open, and the finally block
                // closes it.
                myAA.Fill(dtbl);

            }
            catch
            {
                throw;
            }
            finally
            {
                connection.Close();
                connection.Dispose();
                connection = null;
                myAA.Dispose();
                myAA = null;
                command.Dispose();
                command = null;
            }
            // The filled DataTable holds its rows in memory, so it remains usable after the
            // connection and adapter are disposed.
            return dtbl;

        }
        /// <summary>
        /// Deletes the row for the current ID through uspDeleteCorrespondancePendingReview. It
        /// returns true once the call completes, whether or not a row matched, because the
        /// affected-row count is not read.
        /// </summary>
        public bool Delete (String pConn)
        {
            try
            {
                SqlConnection myConnection = new SqlConnection(pConn);
                // The connection is opened before the inner try. An Open failure therefore skips
                // the inner finally and goes straight to the outer catch, which rethrows it.
                myConnection.Open();
                SqlCommand myCommand = myConnection.CreateCommand();
                myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = this.ID;
                myCommand.CommandText = "uspDeleteCorrespondancePendingReview";
                myCommand.CommandType = CommandType.StoredProcedure;
                try
                {
                    myCommand.ExecuteNonQuery();
                }
                catch (Exception)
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
            }
            catch (Exception)
            {
                throw;
            }
            return true;
        }

    }
}
