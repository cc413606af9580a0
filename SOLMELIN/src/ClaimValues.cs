/*
 * Loads and saves a case's claim value header and its transaction lines through stored procedures,
 * opening a fresh connection for each query from the supplied connection string. Read and Delete
 * find the header by CaseID, while AddUpdate sends both ID and CaseID and takes the header key
 * back into ID. When Read is asked for transactions, it uses the ID it has just read as the header
 * key for a second query. The header must therefore be read first, and the transaction list
 * belongs to that header.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
    public class ClaimValues
    {
        public int ID { get; set; }
        public int CaseID { get; set; }
        public DateTime TransactionDate { get; set; }
        public string Type { get; set; }
        public DateTime? LastUpdatedTime { get; set; }
        public string LastUpdatedUser { get; set; }
        public Decimal ClaimValueUsedForCalcs { get; set; }
        public DateTime? AddedTime { get; set; }

        /// <summary>
        /// Filled only by Read when pReturnTransactions is true, and each such call replaces the
        /// list. Otherwise the list keeps whatever it held.
        /// </summary>
        public List<ClaimValuesTransaction> ClaimValuesTransactions { get; set; }

        /// <summary>
        /// Create or update ClaimValues header
        /// </summary>
        public Boolean AddUpdate(String pConn, String pUserID)
        {
            var Conn = new SqlConnection(pConn);
            SqlCommand Cmd = Conn.CreateCommand();

            Cmd.CommandType = CommandType.StoredProcedure;

            Cmd.CommandText = "uspUpdateClaimValuesHeader";

            Cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            Cmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;
            // DateTime's default, DateTime.MinValue in year 1, lies below the SQL Server datetime
            // range, which starts in 1753. An unset date is therefore sent as NULL instead of
            // raising an out-of-range error.
            if (TransactionDate == default(DateTime)) Cmd.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = System.DBNull.Value;
            else Cmd.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = TransactionDate;
            Cmd.Parameters.Add("@Type", SqlDbType.NVarChar, 250).Value = Type;
            Cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUserID;
            Cmd.Parameters.Add("@ClaimValueUsedForCalcs", SqlDbType.Money).Value = ClaimValueUsedForCalcs;

            SqlParameter Param = Cmd.Parameters.Add("@OutID", SqlDbType.Int);
            Param.Direction = ParameterDirection.Output;

            try
            {
                Conn.Open();
                Cmd.ExecuteNonQuery();
                // The header key from @OutID overwrites ID, so a new header sent with ID 0 comes
                // back holding its assigned key. A NULL output makes Convert.ToInt32 throw.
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

            return true;

        }

        public void Read(String pConn, String pUserID, Boolean pReturnTransactions)
        {
            var Conn = new SqlConnection(pConn);
            SqlCommand Cmd = Conn.CreateCommand();
            // The header is looked up by CaseID, not ID, and ID is then set from column 0 of the
            // result.
            Cmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;

            Cmd.CommandText = "uspGetClaimValuesHeader";
            Cmd.CommandType = System.Data.CommandType.StoredProcedure;

            try
            {
                Conn.Open();
                SqlDataReader Reader = Cmd.ExecuteReader();
                // With several header rows for the case, the last row's values win. NULL columns
                // keep earlier values, and if no row comes back ID keeps its previous value, which
                // is then the key used for the transactions.
                while (Reader.Read())
                {
                    if (!Reader.IsDBNull(0)) ID = Reader.GetInt32(0);
                    if (!Reader.IsDBNull(1)) CaseID = Reader.GetInt32(1);
                    if (!Reader.IsDBNull(2)) TransactionDate = Reader.GetDateTime(2);
                    if (!Reader.IsDBNull(3)) Type = Reader.GetString(3);
                    if (!Reader.IsDBNull(4)) LastUpdatedTime = Reader.GetDateTime(4);
                    if (!Reader.IsDBNull(5)) LastUpdatedUser = Reader.GetString(5);
                    // GetSqlMoney(...).Value turns the money column into a decimal.
                    if (!Reader.IsDBNull(6)) ClaimValueUsedForCalcs = Reader.GetSqlMoney(6).Value;
                    if (!Reader.IsDBNull(7)) AddedTime = Reader.GetDateTime(7);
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

            if (pReturnTransactions)
            {
                // The list is built before the query, so when no transaction rows exist the result
                // is an empty list rather than null.
                ClaimValuesTransactions = new List<ClaimValuesTransaction>();

                var Conn2 = new SqlConnection(pConn);
                SqlCommand Cmd2 = Conn2.CreateCommand();
                // ID here is the value just read from the header, which ties the lines to that
                // header.
                Cmd2.Parameters.Add("@HeaderID", SqlDbType.Int).Value = ID;

                Cmd2.CommandText = "uspGetClaimValuesTransactions";
                Cmd2.CommandType = System.Data.CommandType.StoredProcedure;

                try
                {
                    Conn2.Open();
                    SqlDataReader Reader2 = Cmd2.ExecuteReader();
                    while (Reader2.Read())
                    {
                        ClaimValuesTransaction Trans;
                        Trans = new ClaimValuesTransaction();

                        if (!Reader2.IsDBNull(0)) Trans.ID = Reader2.GetInt32(0);
                        // Column 1 is not read. Columns 2 to 8 fill the line, money columns are
                        // converted through GetSqlMoney, and NULL columns leave the new object's
                        // defaults.
                        if (!Reader2.IsDBNull(2)) Trans.FeeID = Reader2.GetString(2);
                        if (!Reader2.IsDBNull(3)) Trans.Description = Reader2.GetString(3);
                        if (!Reader2.IsDBNull(4)) Trans.Section = Reader2.GetInt32(4);
                        if (!Reader2.IsDBNull(5)) Trans.Rate = Reader2.GetDecimal(5);
                        if (!Reader2.IsDBNull(6)) Trans.Fee = Reader2.GetSqlMoney(6).Value;
                        if (!Reader2.IsDBNull(7)) Trans.Quantity = Reader2.GetDecimal(7);
                        if (!Reader2.IsDBNull(8)) Trans.Total = Reader2.GetSqlMoney(8).Value;

                        ClaimValuesTransactions.Add(Trans);


                    }
                    Reader2.Close();


                }
                catch (Exception)
                {
                    throw;
                }
                finally
                {
                    Conn2.Close();
                    Conn2.Dispose();
                    Conn2 = null;
                    Cmd2.Dispose();
                    Cmd2 = null;


                }
            }
        }


        public Boolean Delete(String pConn)
        {
            var Conn = new SqlConnection(pConn);
            SqlCommand Cmd = Conn.CreateCommand();
            // Delete sends only CaseID, and ID is not used.
            Cmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = this.CaseID;

            Cmd.CommandText = "uspDeleteClaimValuesHeader";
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
            return true;
        }

    }
}
