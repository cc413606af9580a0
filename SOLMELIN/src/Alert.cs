/*
 * Holds one alert in memory and writes it to SQL Server through the uspAddAlert stored procedure.
 * A caller fills the properties and then calls AddAlert with a connection string. The method opens
 * its own connection for that one call and closes and disposes it whether the call succeeds or
 * fails, so no connection is shared between calls or instances.
 */
using System;
using System.Data.SqlClient;
using System.Data;

namespace SOLMELIN
{
	public class Alert
	{
		#region < Declarations >	   

		 
		public int ID { set; get; } = 0;
        
        public bool Displayed { set; get; } = false;
         
        public string UserID { set; get; } = null;

        public DateTime TimeAdded { set; get; }
                
         public DateTime ExpiryTime { set; get; }
        
         public string Caption { set; get; } = null;

		public string Text { set; get; } = null;
 
         public int ImageIndex { set; get; } = 0;
 
         public int CaseID { set; get; } = 0;

        #endregion

        #region < Methods >
        
		/// <summary>
		/// Only CaseID, UserID, Caption, Text and ImageIndex are passed to the procedure. ID,
		/// Displayed, TimeAdded and ExpiryTime are never sent from here.
		/// </summary>
		public void AddAlert(string pConn)
		{

            SqlConnection myConnection = new SqlConnection (pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.CommandText = "uspAddAlert";
            myCommand.CommandType = CommandType.StoredProcedure;
                                                
            // CaseID 0 means no case and is sent as SQL NULL. Any other value, negatives included,
            // is passed through unchanged.
            if (CaseID == 0)
            {
                myCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = DBNull.Value;
            }
            else
            {
                myCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;
            }

            // Both a null and an empty UserID become SQL NULL, so the procedure never receives an
            // empty string for the user.
            if (String.IsNullOrEmpty(UserID))
            {
                myCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value =  DBNull.Value;
            }
            else
            {
                myCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = UserID;
            }
           
            myCommand.Parameters.Add("@Caption", SqlDbType.NVarChar, 50).Value = Caption;
            myCommand.Parameters.Add("@Text", SqlDbType.NVarChar, 250).Value = Text; 
            myCommand.Parameters.Add("@ImageIndex", SqlDbType.Int).Value = ImageIndex;
                        
            try
            {
                myConnection.Open();
                myCommand.ExecuteNonQuery();
            }
            catch
            {
                // Rethrows the original exception with its stack trace intact, and the finally
                // block still closes and disposes the connection.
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
        #endregion
    }
}
