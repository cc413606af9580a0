/*
 * Maps one check list row to and from the database through three stored procedures. Each call
 * opens its own connection from the supplied connection string and closes it in a finally block.
 * AddUpdate sends the editable fields and takes back the row key. Read fills the properties from
 * the row found by ID, and Delete removes the row by ID. Read and Delete send only ID, so it must
 * be set, or filled by AddUpdate, before either is called.
 */
using System;
using System.Data;
using System.Data.SqlClient;


namespace SOLMELIN
{
    public class CheckList
    {
        public int ID { get; set; }
        public String EntityType { get; set; }
        public String TypeOfEntity { get; set; }
        public String Title { get; set; }
        public Int16 Sequence { get; set; }
        public Boolean Deleted { get; set; }
        public DateTime? LastUpdatedTime { get; set; }
        public String LastUpdatedUser { get; set; }
        public Boolean WarnIfNotComplete { get; set; }
        public int? CheckListEntityID { get; set; }

        /// <summary>
        /// Create or update CheckList line
        /// </summary>
        public Boolean AddUpdate(String pConn, String pUserID)
        {
            var Conn = new SqlConnection(pConn);
            SqlCommand Cmd = Conn.CreateCommand();

            Cmd.CommandType = CommandType.StoredProcedure;

            Cmd.CommandText = "uspUpdateCheckList";
            // The current ID goes in and the procedure's key comes back through @OutID, so the
            // same call serves both a new row and an edit. EntityType, TypeOfEntity and the
            // last-updated fields are not sent.
            Cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            Cmd.Parameters.Add("@Title", SqlDbType.NVarChar, 100).Value = Title;
            Cmd.Parameters.Add("@Sequence", SqlDbType.SmallInt).Value = Sequence;
            Cmd.Parameters.Add("@Deleted", SqlDbType.Bit).Value = Deleted;
            Cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUserID;
            Cmd.Parameters.Add("@WarnIfNotComplete", SqlDbType.Bit).Value = WarnIfNotComplete;
            Cmd.Parameters.Add("@CheckListEntityID", SqlDbType.Int).Value = @CheckListEntityID;

            SqlParameter Param = Cmd.Parameters.Add("@OutID", SqlDbType.Int);
            Param.Direction = ParameterDirection.Output;


            try
            {
                Conn.Open();
                Cmd.ExecuteNonQuery();
                // ID is replaced by the output value. If the procedure leaves @OutID as NULL,
                // Convert.ToInt32 throws on DBNull, and the exception reaches the caller after the
                // finally block has closed the connection.
                ID = Convert.ToInt32(Cmd.Parameters["@OutID"].Value);
            }
            catch (Exception)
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

            // Returns true whenever no exception was thrown, so failures reach the caller only as
            // exceptions.
            return true;

        }

        public void Read(String pConn, String pUserID)
        {
            var Conn = new SqlConnection(pConn);
            SqlCommand Cmd = Conn.CreateCommand();
            Cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID;

            Cmd.CommandText = "uspGetCheckList";
            Cmd.CommandType = System.Data.CommandType.StoredProcedure;

            try
            {
                Conn.Open();
                SqlDataReader Reader = Cmd.ExecuteReader();
                // Each returned row is copied in turn, so with several rows the last row's values
                // win. A NULL column keeps the property's previous value, and when no row comes
                // back the object is left unchanged.
                while (Reader.Read())
                {
                    if (!Reader.IsDBNull(0)) ID = Reader.GetInt32(0);
                    if (!Reader.IsDBNull(1)) EntityType = Reader.GetString(1);
                    if (!Reader.IsDBNull(2)) TypeOfEntity = Reader.GetString(2);
                    if (!Reader.IsDBNull(3)) Title = Reader.GetString(3);
                    if (!Reader.IsDBNull(4)) Sequence = Reader.GetInt16(4);
                    if (!Reader.IsDBNull(5)) Deleted = Reader.GetBoolean(5);
                    if (!Reader.IsDBNull(6)) LastUpdatedTime = Reader.GetDateTime(6);
                    if (!Reader.IsDBNull(7)) LastUpdatedUser = Reader.GetString(7);
                    if (!Reader.IsDBNull(8)) WarnIfNotComplete = Reader.GetBoolean(8);
                    if (!Reader.IsDBNull(9)) CheckListEntityID = Reader.GetInt32(9);
                }
                Reader.Close();
            }
            catch (Exception)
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

        }

        public Boolean Delete(String pConn)
        {
            var Conn = new SqlConnection(pConn);
            SqlCommand Cmd = Conn.CreateCommand();
            Cmd.Parameters.Add("@ID", SqlDbType.Int).Value = this.ID;

            Cmd.CommandText = "uspDeleteCheckList";
            Cmd.CommandType = System.Data.CommandType.StoredProcedure;

            try
            {
                Conn.Open();
                Cmd.ExecuteNonQuery();
            }
            catch (Exception)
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
            // As in AddUpdate, the result is true whenever the call returns, and errors arrive as
            // exceptions.
            return true;
        }


    }
}
