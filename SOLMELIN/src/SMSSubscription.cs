/*
 * Saves an SMS reminder subscription through a stored procedure and fetches two sets of reminder
 * rows as DataTables. Each method opens its own connection from the passed string, closes it in a
 * finally block and rethrows any error. The two query methods pass their type string straight to
 * the procedure and return whatever columns it yields.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
    public class SMSSubscription
    {
        public int ID { get; set; }
        public string Status { get; set; }
        public DateTime EventDate { get; set; }
        public string VRN { get; set; }
        public string Make { get; set; }
        public string Model { get; set; }
        public string Type { get; set; }
        public string Mobile { get; set; }
        public string Name { get; set; }
        public int LinkedJobID { get; set; }
        public string LinkedClientID { get; set; }
        public DateTime LastSentDate { get; set; }
        public DateTime LastUpdatedTime { get; set; }
        public string LastUpdatedUser { get; set; }
        public string FirstReminder { get; set; }
        public DateTime FirstReminderDate { get; set; }
        public DateTime SecondReminderDate { get; set; }

        //
        //Recordset methods (can provide recordsets)
        //
        public bool AddUpdate(string pConn, string pUserID)
        {
            // Sends the subscription's fields and the caller's user to uspUpdateSMSSubscription
            // and returns true unless the call throws. FirstReminder, FirstReminderDate,
            // SecondReminderDate and LastUpdatedTime are not sent, and ID is not changed
            // afterwards.
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.CommandType = System.Data.CommandType.StoredProcedure;
            myCommand.CommandText = "uspUpdateSMSSubscription";

            // Add Parameters to SPROC
            myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            myCommand.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = Status;
            // An EventDate left at default(DateTime) is sent as NULL rather than as
            // DateTime.MinValue.
            if (EventDate == default(DateTime))
                myCommand.Parameters.Add("@EventDate", SqlDbType.DateTime).Value = System.DBNull.Value;
            else
                myCommand.Parameters.Add("@EventDate", SqlDbType.DateTime).Value = EventDate;
            myCommand.Parameters.Add("@VRN", SqlDbType.NVarChar, 10).Value = VRN;
            myCommand.Parameters.Add("@Make", SqlDbType.NVarChar, 50).Value = Make;
            myCommand.Parameters.Add("@Model", SqlDbType.NVarChar, 50).Value = Model;
            myCommand.Parameters.Add("@Type", SqlDbType.NVarChar, 15).Value = Type;
            myCommand.Parameters.Add("@Mobile", SqlDbType.NVarChar, 20).Value = Mobile;
            myCommand.Parameters.Add("@Name", SqlDbType.NVarChar, 50).Value = Name;
            // A LinkedJobID of 0 goes as NULL, so 0 is never stored as a job id.
            if (LinkedJobID == 0)
                myCommand.Parameters.Add("@LinkedJobID", SqlDbType.Int).Value = System.DBNull.Value;
            else
                myCommand.Parameters.Add("@LinkedJobID", SqlDbType.Int).Value = LinkedJobID;
            // Both null and empty strings become NULL; for example "" is sent as NULL, not as an
            // empty value.
            if (LinkedClientID == null || string.IsNullOrEmpty(LinkedClientID))
                myCommand.Parameters.Add("@LinkedClientID", SqlDbType.NVarChar, 10).Value = System.DBNull.Value;
            else
                myCommand.Parameters.Add("@LinkedClientID", SqlDbType.NVarChar, 10).Value = LinkedClientID;
            // LastSentDate follows the same rule as EventDate: a default value is sent as NULL.
            if (LastSentDate == default(DateTime))
                myCommand.Parameters.Add("@LastSentDate", SqlDbType.DateTime).Value = System.DBNull.Value;
            else
                myCommand.Parameters.Add("@LastSentDate", SqlDbType.DateTime).Value = LastSentDate;
            myCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID;
            SqlParameter prmRecordset = myCommand.Parameters.Add("@ReturnCode", SqlDbType.Int);
            prmRecordset.Direction = ParameterDirection.Output;
            // Execute the command
            try
            {
                myConnection.Open();
                myCommand.ExecuteNonQuery();

            }
            catch (System.Exception)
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
        /// Fills a new DataTable from uspGetDueSMSMessages for pType; an empty result gives a table
        /// with no rows. The connection is opened before Fill, the adapter leaves it in that state,
        /// and it is closed in finally.
        /// </summary>
        public DataTable GetDueSMSMessages(string pConn, string pType)
        {
            DataTable recordSet = new DataTable();

            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.CommandText = "uspGetDueSMSMessages";
            myCommand.Parameters.Add("@Type", SqlDbType.NVarChar, 15).Value = pType;
            myCommand.CommandType = System.Data.CommandType.StoredProcedure;
            SqlDataAdapter myAdapter = new SqlDataAdapter(myCommand);
            try
            {
                myConnection.Open();
                myAdapter.Fill(recordSet);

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

                myAdapter.Dispose();
                myAdapter = null;

                myCommand.Dispose();
                myCommand = null;

            }
            return recordSet;
        }

        /// <summary>
        /// Follows the same pattern as GetDueSMSMessages but calls
        /// uspGetExpiredAndUncovertedMOTReminders; pType is declared as up to 15 characters.
        /// </summary>
        public DataTable GetExpiredAndUncovertedMOTReminders(string pConn, string pType)
        {
            DataTable recordSet = new DataTable();

            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.CommandText = "uspGetExpiredAndUncovertedMOTReminders";
            myCommand.Parameters.Add("@Type", SqlDbType.NVarChar, 15).Value = pType;
            myCommand.CommandType = System.Data.CommandType.StoredProcedure;
            SqlDataAdapter myAdapter = new SqlDataAdapter(myCommand);
            try
            {
                myConnection.Open();
                myAdapter.Fill(recordSet);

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

                myAdapter.Dispose();
                myAdapter = null;

                myCommand.Dispose();
                myCommand = null;

            }
            return recordSet;
        }

    }
}
