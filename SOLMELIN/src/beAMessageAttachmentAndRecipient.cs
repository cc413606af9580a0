/*
 * Stores and loads message attachments and message recipients, each through its own set of stored
 * procedures, opening a new connection for every call. The two classes mirror each other.
 * AddUpdate sends the properties together with a caller-supplied message ID and takes the row ID
 * back from an output parameter. Read and Delete act on the row named by ID, and ReadByMessageID
 * builds a fresh list of objects for one message. Failures are rethrown to the caller only after
 * the connection and command are released.
 */
using System;
using System.Data.SqlClient;
using System.Collections.Generic;
namespace SOLMELIN
{
    /// <summary>
    /// Holds one attachment row. AddUpdate declares the full file name parameter at 1024
    /// characters, against 250 for the short name and 50 for the type.
    /// </summary>
    public class beAMessageAttachment
    {
        #region Field Members
        #endregion

        #region Properties

        public int ID
        { get; set; }
        public int MessageID
        { get; set; }
        public string AttachmentType
        { get; set; }
        public string AttachmentFileName
        { get; set; }
        public string AttachmentFullFileName
        { get; set; }
        #endregion

        #region Public Methods
        /// <summary>
        /// This method will either Insert or Update the record in the table.
        /// </summary>
        /// <param name="pConn">SQL Connection</param>
        /// <returns>boolean</returns>
        public bool AddUpdate(String pConn, int pMessageID)
        {
            SqlConnection aConn = new SqlConnection(pConn);
            SqlCommand aComm = aConn.CreateCommand();
            aComm.CommandType = System.Data.CommandType.StoredProcedure;
            // One procedure serves both insert and update. @ID carries the current ID, and
            // whatever ID the procedure reports in @OutID replaces it.
            aComm.CommandText = "uspUpdatebeAMessageAttachment";
            aComm.Parameters.Add("@ID", System.Data.SqlDbType.Int).Value = this.ID;
            // The message link comes from pMessageID, not from the MessageID property, which
            // AddUpdate leaves unchanged.
            aComm.Parameters.Add("@MessageID", System.Data.SqlDbType.Int).Value = pMessageID;
            aComm.Parameters.Add("@AttachmentType", System.Data.SqlDbType.NVarChar, 50).Value = this.AttachmentType;
            aComm.Parameters.Add("@AttachmentFileName", System.Data.SqlDbType.NVarChar, 250).Value = this.AttachmentFileName;
            aComm.Parameters.Add("@AttachmentFullFileName", System.Data.SqlDbType.NVarChar, 1024).Value = this.AttachmentFullFileName;

            SqlParameter outputIdParam = aComm.Parameters.Add("@OutID", System.Data.SqlDbType.Int);
            outputIdParam.Direction = System.Data.ParameterDirection.Output;

            try
            {
                aConn.Open();

                aComm.ExecuteNonQuery();
                // ID is overwritten only after the procedure succeeds. Later AddUpdate, Read and
                // Delete calls use this value.
                this.ID = Convert.ToInt32(aComm.Parameters["@OutID"].Value);
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                aConn.Close();
                aConn.Dispose();
                aConn = null;
                aComm.Dispose();
                aComm = null;
            }
            // The result is true whenever the method returns; failures surface as exceptions,
            // never as false.
            return true;
        }

        /// <summary>
        /// Refreshes this object from the row whose ID matches this.ID.
        /// </summary>
        public void Read(String pConn)
        {
            SqlConnection aConn = new SqlConnection(pConn);
            SqlCommand aComm = aConn.CreateCommand();
            aComm.Parameters.Add("@ID", System.Data.SqlDbType.Int).Value = this.ID;
            aComm.CommandText = "uspGetbeAMessageAttachment";
            aComm.CommandType = System.Data.CommandType.StoredProcedure;

            try
            {
                aConn.Open();
                SqlDataReader aReader = aComm.ExecuteReader();

                // Fields are cleared before reading, so when no row matches, the object ends up
                // with MessageID 0 and null strings while ID keeps the requested value.
                this.MessageID = 0;
                this.AttachmentType = null;
                this.AttachmentFileName = null;
                this.AttachmentFullFileName = null;

                // With several rows, each one overwrites the previous, so the last row wins.
                while (aReader.Read())
                {
                    // Ordinals 0 to 4 must follow the procedure's column order: ID, message ID,
                    // type, file name, full file name.
                    if (!aReader.IsDBNull(0)) this.ID = aReader.GetInt32(0);
                    if (!aReader.IsDBNull(1)) this.MessageID = aReader.GetInt32(1);
                    if (!aReader.IsDBNull(2)) this.AttachmentType = aReader.GetString(2);
                    if (!aReader.IsDBNull(3)) this.AttachmentFileName = aReader.GetString(3);
                    if (!aReader.IsDBNull(4)) this.AttachmentFullFileName = aReader.GetString(4);
                }
                aReader.Close();

            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                aConn.Close();
                aConn.Dispose();
                aConn = null;
                aComm.Dispose();
                aComm = null;
            }
        }
        /// <summary>
        /// Ignores this object's state. It returns one new object per row, in the order the
        /// procedure gives, and an empty list when the message has none.
        /// </summary>
        public List<beAMessageAttachment> ReadByMessageID(String pConn, int pMessageID)
        {
            List<beAMessageAttachment> aReturn = new List<beAMessageAttachment>();
            SqlConnection aConn = new SqlConnection(pConn);
            SqlCommand aComm = aConn.CreateCommand();
            aComm.Parameters.Add("@MessageID", System.Data.SqlDbType.Int).Value = pMessageID;
            aComm.CommandText = "uspGetbeaMessageAttachmentForMessage";
            aComm.CommandType = System.Data.CommandType.StoredProcedure;

            try
            {
                aConn.Open();
                SqlDataReader aReader = aComm.ExecuteReader();

                while (aReader.Read())
                {
                    // A property whose column is null keeps the new object's default: 0 for IDs
                    // and null for strings.
                    beAMessageAttachment aAtt = new beAMessageAttachment();
                    if (!aReader.IsDBNull(0)) aAtt.ID = aReader.GetInt32(0);
                    if (!aReader.IsDBNull(1)) aAtt.MessageID = aReader.GetInt32(1);
                    if (!aReader.IsDBNull(2)) aAtt.AttachmentType = aReader.GetString(2);
                    if (!aReader.IsDBNull(3)) aAtt.AttachmentFileName = aReader.GetString(3);
                    if (!aReader.IsDBNull(4)) aAtt.AttachmentFullFileName = aReader.GetString(4);
                    aReturn.Add(aAtt);
                }
                aReader.Close();

            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                aConn.Close();
                aConn.Dispose();
                aConn = null;
                aComm.Dispose();
                aComm = null;
            }
            return aReturn;
        }
        /// <summary>
        /// Removes the row named by ID and returns true whether or not a row matched, because the
        /// count from ExecuteNonQuery is not checked. The object keeps its ID and properties.
        /// </summary>
        public bool Delete(String pConn)
        {
            SqlConnection aConn = new SqlConnection(pConn);
            SqlCommand aComm = aConn.CreateCommand();
            aComm.Parameters.Add("@ID", System.Data.SqlDbType.Int).Value = this.ID;
            aComm.CommandText = "uspDeletebeAMessageAttachment";
            aComm.CommandType = System.Data.CommandType.StoredProcedure;

            try
            {
                aConn.Open();

                aComm.ExecuteNonQuery();
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                aConn.Close();
                aConn.Dispose();
                aConn = null;
                aComm.Dispose();
                aComm = null;
            }
            return true;
        }
        #endregion

        #region Private and Protected Methods

        #endregion

        #region Construction and Initialization

        public beAMessageAttachment()
        {

        }
        #endregion
    }

    /// <summary>
    /// Holds one recipient of a message and follows the same storage pattern as
    /// beAMessageAttachment. RecipientID is sent as a string of up to 100 characters, not as a
    /// number.
    /// </summary>
    public class beAMessageRecipient
    {
        #region Field Members
        #endregion

        #region Properties

        public int ID
        { get; set; }
        public int MessageID
        { get; set; }
        public string RecipientName
        { get; set; }
        public string RecipientID
        { get; set; }
        public string RecipientType
        { get; set; }
        #endregion

        #region Public Methods
        /// <summary>
        /// This method will either Insert or Update the record in the table.
        /// </summary>
        /// <param name="pConn">SQL Connection</param>
        /// <returns>boolean</returns>
        public bool AddUpdate(String pConn, int pMessageID)
        {
            SqlConnection aConn = new SqlConnection(pConn);
            SqlCommand aComm = aConn.CreateCommand();
            aComm.CommandType = System.Data.CommandType.StoredProcedure;
            // This single procedure handles both new and existing recipients. this.ID goes in as
            // @ID, and the value returned in @OutID becomes the object's ID.
            aComm.CommandText = "uspUpdatebeAMessageRecipient";
            aComm.Parameters.Add("@ID", System.Data.SqlDbType.Int).Value = this.ID;
            // The caller's pMessageID is sent, and the MessageID property is not updated to match
            // it.
            aComm.Parameters.Add("@MessageID", System.Data.SqlDbType.Int).Value = pMessageID;
            aComm.Parameters.Add("@RecipientName", System.Data.SqlDbType.NVarChar, 255).Value = this.RecipientName;
            aComm.Parameters.Add("@RecipientID", System.Data.SqlDbType.NVarChar, 100).Value = this.RecipientID;
            aComm.Parameters.Add("@RecipientType", System.Data.SqlDbType.NVarChar, 50).Value = this.RecipientType;

            SqlParameter outputIdParam = aComm.Parameters.Add("@OutID", System.Data.SqlDbType.Int);
            outputIdParam.Direction = System.Data.ParameterDirection.Output;

            try
            {
                aConn.Open();

                aComm.ExecuteNonQuery();
                // The new ID is stored only after execution succeeds. A failed call leaves the
                // previous ID in place.
                this.ID = Convert.ToInt32(aComm.Parameters["@OutID"].Value);
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                aConn.Close();
                aConn.Dispose();
                aConn = null;
                aComm.Dispose();
                aComm = null;
            }
            // Returns true on every path that completes; errors arrive as exceptions.
            return true;
        }

        /// <summary>
        /// Loads the recipient whose ID equals this.ID.
        /// </summary>
        public void Read(String pConn)
        {
            SqlConnection aConn = new SqlConnection(pConn);
            SqlCommand aComm = aConn.CreateCommand();
            aComm.Parameters.Add("@ID", System.Data.SqlDbType.Int).Value = this.ID;
            aComm.CommandText = "uspGetbeAMessageRecipient";
            aComm.CommandType = System.Data.CommandType.StoredProcedure;

            try
            {
                aConn.Open();
                SqlDataReader aReader = aComm.ExecuteReader();

                // Clearing first means a missing row leaves MessageID at 0 and the three strings
                // null, while ID stays as requested.
                this.MessageID = 0;
                this.RecipientName = null;
                this.RecipientID = null;
                this.RecipientType = null;

                while (aReader.Read())
                {
                    // Columns are read by position, so the procedure must return ID, message ID,
                    // name, recipient ID and type in that order. If several rows come back, the
                    // last one's values remain.
                    if (!aReader.IsDBNull(0)) this.ID = aReader.GetInt32(0);
                    if (!aReader.IsDBNull(1)) this.MessageID = aReader.GetInt32(1);
                    if (!aReader.IsDBNull(2)) this.RecipientName = aReader.GetString(2);
                    if (!aReader.IsDBNull(3)) this.RecipientID = aReader.GetString(3);
                    if (!aReader.IsDBNull(4)) this.RecipientType = aReader.GetString(4);
                }
                aReader.Close();

            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                aConn.Close();
                aConn.Dispose();
                aConn = null;
                aComm.Dispose();
                aComm = null;
            }
        }
        /// <summary>
        /// Builds a new list from the procedure's rows without using or changing this instance. A
        /// message with no recipients gives an empty list, never null.
        /// </summary>
        public List<beAMessageRecipient> ReadByMessageID(String pConn, int pMessageID)
        {
            List<beAMessageRecipient> aReturn = new List<beAMessageRecipient>();
            SqlConnection aConn = new SqlConnection(pConn);
            SqlCommand aComm = aConn.CreateCommand();
            aComm.Parameters.Add("@MessageID", System.Data.SqlDbType.Int).Value = pMessageID;
            aComm.CommandText = "uspGetbeaMessageRecipientForMessage";
            aComm.CommandType = System.Data.CommandType.StoredProcedure;

            try
            {
                aConn.Open();
                SqlDataReader aReader = aComm.ExecuteReader();

                while (aReader.Read())
                {
                    // Each row gets its own object. A null column leaves that property at 0 or
                    // null.
                    beAMessageRecipient aRecp = new beAMessageRecipient();
                    if (!aReader.IsDBNull(0)) aRecp.ID = aReader.GetInt32(0);
                    if (!aReader.IsDBNull(1)) aRecp.MessageID = aReader.GetInt32(1);
                    if (!aReader.IsDBNull(2)) aRecp.RecipientName = aReader.GetString(2);
                    if (!aReader.IsDBNull(3)) aRecp.RecipientID = aReader.GetString(3);
                    if (!aReader.IsDBNull(4)) aRecp.RecipientType = aReader.GetString(4);
                    aReturn.Add(aRecp);
                }
                aReader.Close();

            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                aConn.Close();
                aConn.Dispose();
                aConn = null;
                aComm.Dispose();
                aComm = null;
            }

            return aReturn;
        }
        /// <summary>
        /// Deletes the row named by ID. It returns true even when no row had that ID, and leaves
        /// this object's values untouched.
        /// </summary>
        public bool Delete(String pConn)
        {
            SqlConnection aConn = new SqlConnection(pConn);
            SqlCommand aComm = aConn.CreateCommand();
            aComm.Parameters.Add("@ID", System.Data.SqlDbType.Int).Value = this.ID;
            aComm.CommandText = "uspDeletebeAMessageRecipient";
            aComm.CommandType = System.Data.CommandType.StoredProcedure;

            try
            {
                aConn.Open();

                aComm.ExecuteNonQuery();
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                aConn.Close();
                aConn.Dispose();
                aConn = null;
                aComm.Dispose();
                aComm = null;
            }
            return true;
        }
        #endregion

        #region Private and Protected Methods

        #endregion

        #region Construction and Initialization

        public beAMessageRecipient()
        {

        }
        #endregion
    }

}
