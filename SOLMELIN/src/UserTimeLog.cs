/*
 * Saves, loads and deletes one user time log entry through stored procedures, opening and closing
 * a connection within each call. AddUpdate stores the row and takes its key back into ID. Read and
 * Delete act on the row named by ID, so ID must be set first. The start and end times are
 * nullable, and both null and DateTime.MinValue are saved as NULL.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Text;

namespace SOLMELIN
{
    public class UserTimeLog
    {
        public int ID { get; set; }
        public string UserID { get; set; }
        public string Type { get; set; }
        public DateTime? StartTime { get; set; }
        public DateTime? EndTime { get; set; }
        public DateTime? LastUpdatedTime { get; set; }
        public string LastUpdatedUser { get; set; }

        //
        //Record set methods
        //
        public bool AddUpdate(string pConn, string pUserID)
        {
            // Sends Type, the two times and the caller's user to uspUpdateUserTimeLog, then sets
            // ID from @OutID; returns true unless the call throws.
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.CommandType = System.Data.CommandType.StoredProcedure;
            myCommand.CommandText = "uspUpdateUserTimeLog";

            // Add Parameters to SPROC
            myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            // Type is declared as a single Char.
            myCommand.Parameters.Add("@Type", SqlDbType.Char, 1).Value = Type;
            // GetValueOrDefault turns null into DateTime.MinValue, so a null StartTime and an
            // explicit MinValue both go as NULL; the same holds for EndTime below.
            if (StartTime.GetValueOrDefault() == default(DateTime))
                myCommand.Parameters.Add("@StartTime", SqlDbType.DateTime).Value = System.DBNull.Value;
            else
                myCommand.Parameters.Add("@StartTime", SqlDbType.DateTime).Value = StartTime;
            if (EndTime.GetValueOrDefault() == default(DateTime))
                myCommand.Parameters.Add("@EndTime", SqlDbType.DateTime).Value = System.DBNull.Value;
            else
                myCommand.Parameters.Add("@EndTime", SqlDbType.DateTime).Value = EndTime;
            myCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUserID;
            SqlParameter prmRecordset = myCommand.Parameters.Add("@OutID", SqlDbType.Int);
            prmRecordset.Direction = ParameterDirection.Output;
            // Execute the command
            try
            {
                myConnection.Open();
                myCommand.ExecuteNonQuery();

                // Get ID for return
                ID = Convert.ToInt32(myCommand.Parameters["@OutID"].Value);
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
        /// Reads the row keyed by ID into the properties column by column, without a shared helper;
        /// pUserID is not sent. A NULL column leaves its property as it was, and if several rows
        /// come back the last one wins.
        /// </summary>
        public void Read(string pConn, string pUserID)
        {
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            myCommand.CommandText = "uspGetUserTimeLog";
            myCommand.CommandType = System.Data.CommandType.StoredProcedure;
            try
            {
                myConnection.Open();
                SqlDataReader myReader = myCommand.ExecuteReader();
                while (myReader.Read())
                {
                    // Expects the columns in the order ID, UserID, Type, StartTime, EndTime,
                    // LastUpdatedTime, LastUpdatedUser.
                    if (!myReader.IsDBNull(0)) this.ID = myReader.GetInt32(0);
                    if (!myReader.IsDBNull(1)) this.UserID = myReader.GetString(1);
                    if (!myReader.IsDBNull(2)) this.Type = myReader.GetString(2);
                    if (!myReader.IsDBNull(3)) this.StartTime = myReader.GetDateTime(3);
                    if (!myReader.IsDBNull(4)) this.EndTime = myReader.GetDateTime(4);
                    if (!myReader.IsDBNull(5)) this.LastUpdatedTime = myReader.GetDateTime(5);
                    if (!myReader.IsDBNull(6)) this.LastUpdatedUser = myReader.GetString(6);
                }
                myReader.Close();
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
        }

        /// <summary>
        /// Deletes the row keyed by ID and returns true unless the call throws.
        /// </summary>
        public bool Delete(string pConn)
        {
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            myCommand.CommandText = "uspDeleteUserTimeLog";
            myCommand.CommandType = System.Data.CommandType.StoredProcedure;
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
