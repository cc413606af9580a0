/*
 * Adds, updates or deletes rows that link a letter code and a PDF form field name to an entity and
 * field name, each through a stored procedure on its own connection built from the passed string.
 * AddUpdate sends every property, including ID, and writes the procedure's output id back into ID.
 * DeleteAllForLetterCode reads only LetterCode and removes entries for that code. Connections and
 * commands are closed and disposed in finally blocks, and exceptions are rethrown to the caller.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
    public class PDFLetterField
    {
        public int ID { get; set; }
        public string LetterCode { get; set; }
        public string PDFFormField { get; set; }
        public string Entity { get; set; }
        public string FieldName { get; set; }

        public bool AddUpdate(string pConn, string pUserID)
        {
            // This DL function will either ADD or UPDATE a PDFLetterField Information item.
            SqlConnection Conn = new SqlConnection(pConn);
            SqlCommand sqlCommand = Conn.CreateCommand();
            sqlCommand.CommandType = CommandType.StoredProcedure;

            sqlCommand.CommandText = "uspUpdatePDFLetterField";
            sqlCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            sqlCommand.Parameters.Add("@LetterCode", SqlDbType.NVarChar, 50).Value = LetterCode;
            sqlCommand.Parameters.Add("@PDFFormField", SqlDbType.NVarChar, 500).Value = PDFFormField;
            sqlCommand.Parameters.Add("@Entity", SqlDbType.NVarChar, 100).Value = Entity;
            sqlCommand.Parameters.Add("@FieldName", SqlDbType.NVarChar, 100).Value = FieldName;

            // @OutID is an output parameter, so its value can only be read once ExecuteNonQuery
            // has completed.
            SqlParameter pList = sqlCommand.Parameters.Add("@OutID", SqlDbType.Int);
            pList.Direction = ParameterDirection.Output;

            try
            {
                Conn.Open();
                sqlCommand.ExecuteNonQuery();
                // The returned id replaces ID, so a later AddUpdate on the same object sends that
                // id.
                ID = Convert.ToInt32(sqlCommand.Parameters["@OutID"].Value);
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

            // True is reached only when nothing threw, so failures show up as exceptions rather
            // than a false result.
            return true;
        }

        public bool DeleteAllForLetterCode(string pConn)
        {
            SqlConnection Conn = new SqlConnection(pConn);
            SqlCommand sqlCommand = Conn.CreateCommand();

            // Only LetterCode is used here; the other properties, ID included, play no part in the
            // delete.
            sqlCommand.Parameters.Add("@LetterCode", SqlDbType.NVarChar, 50).Value = LetterCode;

            sqlCommand.CommandText = "uspDeleteAllPDFLetterFields";
            sqlCommand.CommandType = CommandType.StoredProcedure;

            try
            {
                Conn.Open();
                sqlCommand.ExecuteNonQuery();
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
            // As in AddUpdate, a failed open or execute propagates as an exception, so true means
            // the procedure ran.
            return true;
        }
    }

}
