/*
 * Adds, loads and deletes one notification row through stored procedures, and each call opens and
 * closes its own connection from the passed connection string. The properties hold the
 * notification's columns: Add sends them and stores the new key in ID, Read fills them from the
 * row whose key is in ID, and Delete removes the row with that key. Add and Delete return true
 * whenever their procedure runs without throwing, and every database error is rethrown to the
 * caller.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
    public class Notifications
    {
        public int ID { get; set; }
        public string Type { get; set; }
        public string UserID { get; set; }
        public string Subject { get; set; }
        public string Message { get; set; }
        public DateTime? ExpiryTime { get; set; }
        public DateTime? DeletedTime { get; set; }
        public string DeletedUserID { get; set; }
        public string AddedUserID { get; set; }
        public DateTime AddedTime { get; set; }
        public bool Deleted { get; set; }
        public DateTime LastUpdatedTime { get; set; }
        public string LastUpdatedUser { get; set; }
        public Boolean? NotificationRead { get; set; }
        public Boolean ForceConfirmation { get; set; }
        public string PortalFilename { get; set; }

        public bool Add(string pConn, string pUserID, string pLinkedOrgID)
        {
            SqlConnection Conn = new SqlConnection(pConn);
            SqlCommand sqlCommand = Conn.CreateCommand();

            sqlCommand.CommandType = CommandType.StoredProcedure;
            sqlCommand.CommandText = "uspAddNotification";
            sqlCommand.Parameters.Add("@Type", SqlDbType.Char, 1).Value = Type;
            sqlCommand.Parameters.Add("@ForceConfirmation", SqlDbType.Bit).Value = ForceConfirmation;

            // A null or empty UserID sends NULL; a whitespace-only value such as " " is not
            // trimmed and is sent as it is.
            if (UserID == null || string.IsNullOrEmpty(UserID))
                sqlCommand.Parameters.Add("@ThirdPartyID", SqlDbType.NVarChar, 10).Value = DBNull.Value;
            else
                sqlCommand.Parameters.Add("@ThirdPartyID", SqlDbType.NVarChar, 10).Value = UserID;

            sqlCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID;
            sqlCommand.Parameters.Add("@Subject", SqlDbType.NVarChar, 50).Value = Subject;
            sqlCommand.Parameters.Add("@Message", SqlDbType.NVarChar, 1000).Value = Message;

            if (PortalFilename == null || string.IsNullOrEmpty(PortalFilename))
                sqlCommand.Parameters.Add("@PortalFilename ", SqlDbType.NVarChar, 500).Value = DBNull.Value;
            else
                sqlCommand.Parameters.Add("@PortalFilename ", SqlDbType.NVarChar, 500).Value = PortalFilename;
                    
            // A null or empty pLinkedOrgID sends NULL, and any other value is passed as the linked
            // organisation.
            if (pLinkedOrgID == null || string.IsNullOrEmpty(pLinkedOrgID))
                sqlCommand.Parameters.Add("@LinkedOrgID ", SqlDbType.NVarChar, 10).Value = DBNull.Value;
            else
                sqlCommand.Parameters.Add("@LinkedOrgID", SqlDbType.NVarChar, 10).Value = pLinkedOrgID;

            // Output parameter that is read after execution to set ID.
            SqlParameter pList = sqlCommand.Parameters.Add("@ID", SqlDbType.Int);
            pList.Direction = ParameterDirection.Output;

            try
            {
                Conn.Open();
                int numInserted = 0;
                numInserted = sqlCommand.ExecuteNonQuery();
                ID = Convert.ToInt32(sqlCommand.Parameters["@ID"].Value);
            }
            catch (Exception E)
            {
                throw;
            }
            finally
            {
                Conn.Close();
                Conn.Dispose();
                Conn = null;
                sqlCommand.Dispose();
                sqlCommand = null;
            }
            // Returns true on every path that completes, so a failure always surfaces as an
            // exception and never as false.
            return true;
        }

        public void Read(string pConn, string pUserID, bool pIncludeDeleted, char pType)
        {
            SqlConnection Conn = new SqlConnection(pConn);
            SqlCommand sqlCommand = Conn.CreateCommand();

            sqlCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            sqlCommand.Parameters.Add("@IncludedDeleted", SqlDbType.Bit).Value = pIncludeDeleted;

            // A whitespace type character such as ' ' sends NULL for @Type; any other character is
            // sent as the type value.
            if (Char.IsWhiteSpace(pType))
                sqlCommand.Parameters.Add("@Type", SqlDbType.Char, 1).Value = DBNull.Value;
            else
                sqlCommand.Parameters.Add("@Type", SqlDbType.Char, 1).Value = pType;

            sqlCommand.CommandText = "uspGetNotificationByID";
            sqlCommand.CommandType = CommandType.StoredProcedure;

            try
            {
                Conn.Open();
                var reader = sqlCommand.ExecuteReader();
                // If more than one row comes back, later rows overwrite earlier ones. A NULL
                // column leaves the property's current value in place, so an object that is reused
                // can keep values from an earlier load or from Add.
                while (reader.Read())
                {
                    // Columns are read by position and must arrive in the same order as the
                    // properties declared above, from ID through PortalFilename.
                    if (!reader.IsDBNull(0))
                        ID = reader.GetInt32(0);
                    if (!reader.IsDBNull(1))
                        Type = reader.GetString(1);
                    if (!reader.IsDBNull(2))
                        UserID = reader.GetString(2);
                    if (!reader.IsDBNull(3))
                        Subject = reader.GetString(3);
                    if (!reader.IsDBNull(4))
                        Message = reader.GetString(4);
                    if (!reader.IsDBNull(5))
                        ExpiryTime = reader.GetDateTime(5);
                    if (!reader.IsDBNull(6))
                        DeletedTime = reader.GetDateTime(6);
                    if (!reader.IsDBNull(7))
                        DeletedUserID = reader.GetString(7);
                    if (!reader.IsDBNull(8))
                        AddedUserID = reader.GetString(8);
                    if (!reader.IsDBNull(9))
                        AddedTime = reader.GetDateTime(9);
                    if (!reader.IsDBNull(10))
                        Deleted = reader.GetBoolean(10);
                    if (!reader.IsDBNull(11))
                        LastUpdatedTime = reader.GetDateTime(11);
                    if (!reader.IsDBNull(12))
                        LastUpdatedUser = reader.GetString(12);
                    if (!reader.IsDBNull(13))
                        NotificationRead = reader.GetBoolean(13);
                    if (!reader.IsDBNull(14))
                        ForceConfirmation = reader.GetBoolean(14);
                    if (!reader.IsDBNull(15))
                        PortalFilename = reader.GetString(15);
                }
                reader.Close();
            }
            catch (Exception E)
            {
                throw;
            }
            finally
            {
                Conn.Close();
                Conn.Dispose();
                Conn = null;
                sqlCommand.Dispose();
                sqlCommand = null;
            }
        }

        /// <summary>
        /// Deletes the notification whose key is in ID and returns true whenever the procedure call
        /// completes without an exception.
        /// </summary>
        public bool Delete(string pConn)
        {
            SqlConnection Conn = new SqlConnection(pConn);
            SqlCommand sqlCommand = Conn.CreateCommand();

            sqlCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            SqlParameter pList = sqlCommand.Parameters.Add("@ReturnCode", SqlDbType.Int);
            pList.Direction = ParameterDirection.Output;

            sqlCommand.CommandText = "uspDeleteNotification";
            sqlCommand.CommandType = CommandType.StoredProcedure;

            // Any database exception propagates after the finally block has closed and disposed
            // the connection and the command.
            try
            {
                Conn.Open();
                int numInserted = 0;
                numInserted = sqlCommand.ExecuteNonQuery();
            }
            catch (Exception E)
            {
                throw;
            }
            finally
            {
                Conn.Close();
                Conn.Dispose();
                Conn = null;
                sqlCommand.Dispose();
                sqlCommand = null;
            }
            return true;
        }
    }

}
