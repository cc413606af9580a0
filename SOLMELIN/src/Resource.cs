/*
 * Saves a calendar resource through one stored procedure and returns the key that the database
 * assigns or keeps.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
    public class Resource
    {
        public int UniqueID { get; set; }
        public String ResourceID { get; set; }
        public String ResourceName { get; set; }
        public String Color { get; set; }
        public String Image { get; set; }
        public String ResourceID2 { get; set; }
        public String ResourceType { get; set; }

        #region Resource

        /// <summary>
        /// Add or update a calendar resource record
        /// </summary>
        public int Update(string pConn)
        {
            var Conn = new SqlConnection(pConn);
            SqlCommand Cmd = Conn.CreateCommand();
            Cmd.CommandText = "uspUpdateResource";
            Cmd.CommandType = CommandType.StoredProcedure;
            // A UniqueID of 0 is sent as NULL to mark a new record, and any other value identifies
            // the row to update. Color and Image are not sent.
            if (UniqueID == 0) Cmd.Parameters.Add("@UniqueID", SqlDbType.Int).Value = System.DBNull.Value; else
                Cmd.Parameters.Add("@UniqueID", SqlDbType.Int).Value = UniqueID;
            Cmd.Parameters.Add("@ResourceID", SqlDbType.NVarChar, -1).Value = @ResourceID;
            Cmd.Parameters.Add("@ResourceName", SqlDbType.NVarChar, 50).Value = @ResourceName;
            Cmd.Parameters.Add("@ResourceID2", SqlDbType.NVarChar, 1024).Value = @ResourceID2;
            Cmd.Parameters.Add("@ResourceType", SqlDbType.NVarChar, 10).Value = @ResourceType;


            // Retrieve new unique id
            SqlParameter Param = Cmd.Parameters.Add("@OutUniqueID", SqlDbType.Int);
            // The procedure's output key replaces UniqueID. A value of 0 is treated as failure and
            // raised as an exception, and the connection is still closed in the finally block.
            Param.Direction = ParameterDirection.Output;

            try
            {
                Conn.Open();
                Cmd.ExecuteNonQuery();
                UniqueID = Convert.ToInt32(Cmd.Parameters["@OutUniqueID"].Value);
                if (UniqueID == 0) throw new Exception("Unable to add Calendar Resource record ");
            }
            catch
            {
                throw;
            }
            finally
            {
                Conn.Close();
                Conn.Dispose();
                Conn = null;

                Cmd.Dispose();
                Cmd = null;
            }

            // The returned value equals the UniqueID now held by the object.
            return UniqueID;
        }
        #endregion

    }


}
