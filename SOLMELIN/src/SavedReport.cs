/*
 * Stores and loads saved report definitions, whose bodies are held in up to three binary fields,
 * through stored procedures. AddUpdate sends the editable fields and takes the row key back into
 * ID; Read and Delete act on the row named by ID. ReadByReportID and GetDataTableByReportID call
 * the same list procedure with the same filters: the first returns objects built by Populate, the
 * second a DataTable. Populate reads the binary columns through GetBytes, which copies them in
 * chunks.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Text;

namespace SOLMELIN
{
    /// <summary>
    /// ReportType and the four flags are only filled by reading; AddUpdate does not send them.
    /// </summary>
    public class SavedReport
    {
        public int ID { get; set; }
        public string ReportID { get; set; }
        public string ReportType { get; set; }
        public string ReportName { get; set; }
        public string UserGroup { get; set; }
        public string UserDescription { get; set; }
        /// <summary>
        /// Report body; the two linked fields hold further binary data, and each stays null when
        /// its column is NULL.
        /// </summary>
        public byte[] ReportData { get; set; }
        public byte[] LinkedReportData { get; set; }
        public byte[] LinkedReport2Data { get; set; }
        /// <summary>
        /// Nullable, so a NULL column can be told apart from a set time.
        /// </summary>
        public DateTime? LastUpdatedTime { get; set; }
        public string LastUpdatedUser { get; set; }
        public bool IsSystemReport { get; set; }
        public bool IsTemplate { get; set; }
        public bool IsRTF { get; set; }
        public bool IsDashboard { get; set; }

        //
        //Recordset methods (can provide recordsets)
        //
        public bool AddUpdate(string pConn, string pUserID)
        {
            // Sends the report fields, the binary fields and the caller's user to
            // uspUpdateSavedReport, then copies the @OutID output into ID. Returns true unless the
            // call throws; errors are rethrown after cleanup.
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.CommandType = System.Data.CommandType.StoredProcedure;
            myCommand.CommandText = "uspUpdateSavedReport";

            // Add Parameters to SPROC
            myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            myCommand.Parameters.Add("@ReportID", SqlDbType.NVarChar, 10).Value = ReportID;
            myCommand.Parameters.Add("@ReportName", SqlDbType.NVarChar, 100).Value = ReportName;
            myCommand.Parameters.Add("@UserGroup", SqlDbType.NVarChar, 100).Value = UserGroup;
            myCommand.Parameters.Add("@UserDescription", SqlDbType.NVarChar, 1024).Value = UserDescription;
            myCommand.Parameters.Add("@ReportData", SqlDbType.VarBinary).Value = ReportData;
            myCommand.Parameters.Add("@LinkedReportData", SqlDbType.VarBinary).Value = LinkedReportData;
            myCommand.Parameters.Add("@LinkedReport2Data", SqlDbType.VarBinary).Value = LinkedReport2Data;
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
        /// Loads the row keyed by ID; pUserID is not sent. If several rows come back, the last
        /// one's non-NULL columns win; with none, the properties stay as they were.
        /// </summary>
        public void Read(string pConn, string pUserID)
        {
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            myCommand.CommandText = "uspGetSavedReport";
            myCommand.CommandType = System.Data.CommandType.StoredProcedure;
            try
            {
                myConnection.Open();
                SqlDataReader myReader = myCommand.ExecuteReader();
                while (myReader.Read())
                {
                    Populate(myReader);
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
        /// Returns a new SavedReport for each row from uspGetSavedReports, or an empty list, never
        /// null, when nothing comes back. The four flags are sent as bits for the procedure to
        /// apply.
        /// </summary>
        public List<SavedReport> ReadByReportID(string pConn, string pReportID, bool pIncludeSystemReports, bool pTemplatesOnly, bool pRTFOnly, bool pDashboardsOnly)
        {
            List<SavedReport> recordList = new List<SavedReport>();

            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            // A null or empty pReportID goes as NULL, so the procedure receives NULL rather than
            // an empty string.
            if (string.IsNullOrEmpty(pReportID))
                myCommand.Parameters.Add("@ReportID", SqlDbType.NVarChar, 10).Value = System.DBNull.Value;
            else
                myCommand.Parameters.Add("@ReportID", SqlDbType.NVarChar, 10).Value = pReportID;
            myCommand.Parameters.Add("@IncludeSystemReports", SqlDbType.Bit).Value = pIncludeSystemReports;
            myCommand.Parameters.Add("@TemplatesOnly", SqlDbType.Bit).Value = pTemplatesOnly;
            myCommand.Parameters.Add("@RTFOnly", SqlDbType.Bit).Value = pRTFOnly;
            myCommand.Parameters.Add("@DashboardsOnly", SqlDbType.Bit).Value = pDashboardsOnly;
            myCommand.CommandText = "uspGetSavedReports";
            myCommand.CommandType = System.Data.CommandType.StoredProcedure;
            try
            {
                myConnection.Open();
                SqlDataReader myReader = myCommand.ExecuteReader();
                while (myReader.Read())
                {
                    SavedReport objItem = new SavedReport();
                    objItem.Populate(myReader);
                    recordList.Add(objItem);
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
            return recordList;
        }

        /// <summary>
        /// Maps columns by ordinal 0 to 14, so the procedure's column order must match the property
        /// order: ID, ReportID, ReportType, ReportName, UserGroup, UserDescription, the three
        /// binary fields, LastUpdatedTime, LastUpdatedUser and the four flags.
        /// </summary>
        private void Populate(SqlDataReader myReader)
        {
            if (!myReader.IsDBNull(0)) this.ID = myReader.GetInt32(0);
            if (!myReader.IsDBNull(1)) this.ReportID = myReader.GetString(1);
            if (!myReader.IsDBNull(2)) this.ReportType = myReader.GetString(2);
            if (!myReader.IsDBNull(3)) this.ReportName = myReader.GetString(3);
            if (!myReader.IsDBNull(4)) this.UserGroup = myReader.GetString(4);
            if (!myReader.IsDBNull(5)) this.UserDescription = myReader.GetString(5);
            if (!myReader.IsDBNull(6)) this.ReportData = GetBytes(myReader, 6);
            if (!myReader.IsDBNull(7)) this.LinkedReportData = GetBytes(myReader, 7);
            if (!myReader.IsDBNull(8)) this.LinkedReport2Data = GetBytes(myReader, 8);
            if (!myReader.IsDBNull(9)) this.LastUpdatedTime = myReader.GetDateTime(9);
            if (!myReader.IsDBNull(10)) this.LastUpdatedUser = myReader.GetString(10);
            if (!myReader.IsDBNull(11)) this.IsSystemReport = myReader.GetBoolean(11);
            if (!myReader.IsDBNull(12)) this.IsTemplate = myReader.GetBoolean(12);
            if (!myReader.IsDBNull(13)) this.IsRTF = myReader.GetBoolean(13);
            if (!myReader.IsDBNull(14)) this.IsDashboard = myReader.GetBoolean(14);
        }

        /// <summary>
        /// Reads a binary column into a new array. The first GetBytes call, made with a null
        /// buffer, returns the total length. A loop then copies chunks of up to 1024 bytes, each to
        /// the same offset in result as in the column, until the summed counts reach that length;
        /// for a 2,500-byte value the offsets asked for are 0, 1024 and 2048. Returns null for a
        /// NULL column.
        /// </summary>
        private byte[] GetBytes(SqlDataReader reader, int ordinal)
        {
            byte[] result = null;
            if (!reader.IsDBNull(ordinal))
            {
                long size = reader.GetBytes(ordinal, 0, null, 0, 0); //get the length of data
                result = new byte[size];
                int bufferSize = 1024;
                long bytesRead = 0;
                int curPos = 0;
                while (bytesRead < size)
                {
                    bytesRead += (reader.GetBytes(ordinal, curPos, result, curPos, bufferSize));
                    curPos += bufferSize;
                }
            }
            return result;
        }

        /// <summary>
        /// Takes the same arguments and sends the same parameters as ReadByReportID but fills a
        /// DataTable, so the columns come straight from the procedure instead of through Populate.
        /// </summary>
        public DataTable GetDataTableByReportID(string pConn, string pReportID, bool pIncludeSystemReports, bool pTemplatesOnly, bool pRTFOnly, bool pDashboardsOnly)
        {
            DataTable recordSet = new DataTable();

            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            if (string.IsNullOrEmpty(pReportID))
                myCommand.Parameters.Add("@ReportID", SqlDbType.NVarChar, 10).Value = System.DBNull.Value;
            else
                myCommand.Parameters.Add("@ReportID", SqlDbType.NVarChar, 10).Value = pReportID;
            myCommand.Parameters.Add("@IncludeSystemReports", SqlDbType.Bit).Value = pIncludeSystemReports;
            myCommand.Parameters.Add("@TemplatesOnly", SqlDbType.Bit).Value = pTemplatesOnly;
            myCommand.Parameters.Add("@RTFOnly", SqlDbType.Bit).Value = pRTFOnly;
            myCommand.Parameters.Add("@DashboardsOnly", SqlDbType.Bit).Value = pDashboardsOnly;
            myCommand.CommandText = "uspGetSavedReports";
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
        /// Deletes the row keyed by ID and returns true unless the call throws; the object's fields
        /// are left unchanged.
        /// </summary>
        public bool Delete(string pConn)
        {
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            myCommand.CommandText = "uspDeleteSavedReport";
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
