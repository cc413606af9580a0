/*
 * Writes one audit entry for an SMS subscription through uspAddSMSAudit, using a connection it
 * opens and closes within the call.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
    public class SMSAudit
    {
        public int ID { get; set; }
        public int SMSSubscriptionID { get; set; }
        public string Action { get; set; }
        public DateTime EventDate { get; set; }
        public string LastUpdatedUser { get; set; }

        //
        //Record set methods
        //

        public bool Add(string pConn, string pUserID)
        {
            // Sends only SMSSubscriptionID, Action and the caller's user, so ID and EventDate on
            // this object are neither sent nor filled in. Returns true unless the call throws.
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.CommandType = System.Data.CommandType.StoredProcedure;
            myCommand.CommandText = "uspAddSMSAudit";

            // Add Parameters to SPROC
            myCommand.Parameters.Add("@SMSSubscriptionID", SqlDbType.Int).Value = SMSSubscriptionID;
            // Action is declared as up to 250 characters and the user id as up to 10.
            myCommand.Parameters.Add("@Action", SqlDbType.NVarChar, 250).Value = Action;
            myCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID;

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


    }
}
