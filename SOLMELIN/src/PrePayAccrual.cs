/*
 * Moves rows of one table between SQL Server stored procedures and this object's properties. Each
 * public method opens its own connection from the passed connection string and closes it in a
 * finally block. AddUpdate sends the properties and takes the stored row's key back into ID. Read
 * and Delete act on the row named by ID, so ID must be set before they are called. ReadByID
 * returns a new object for each row matching an expense, income and job key trio, and DeleteByID
 * removes rows by the same trio; both reads fill objects through Populate, which maps result
 * columns by position.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Text;

namespace SOLMELIN
{
    /// <summary>
    /// Holds one row. A DateTime left at its default value stands for a database NULL when saving,
    /// and it stays at that default when a NULL column is read into a new object, because Populate
    /// skips NULL columns.
    /// </summary>
    public class PrePayAccrual
    {
        /// <summary>
        /// Key used by Read and Delete; AddUpdate overwrites it with the key the procedure returns.
        /// </summary>
        public int ID { get; set; }
        /// <summary>
        /// Sent as a Char parameter sized to one character.
        /// </summary>
        public string Type { get; set; }
        public int ExpenseID { get; set; }
        public int IncomeId { get; set; }
        public int JobID { get; set; }
        public DateTime TransactionDate { get; set; }
        public Decimal TransactionValue { get; set; }
        public DateTime ServiceStartDate { get; set; }
        public DateTime ServiceEndDate { get; set; }
        public DateTime FinYearStart { get; set; }
        /// <summary>
        /// NoOfDays and Value are saved and read as given; nothing here derives them from the
        /// service dates.
        /// </summary>
        public int NoOfDays { get; set; }
        public Decimal Value { get; set; }
        public string LastUpdatedUser { get; set; }
        public DateTime LastUpdatedTime { get; set; }

        //
        //Recordset methods (can provide recordsets)
        //
        public bool AddUpdate(string pConn, string pUserID)
        {
            // Sends every property except the last-updated pair to uspUpdatePrePayAccrual, with
            // the caller's user as @UserID, and returns true once the call finishes. Any database
            // error is rethrown after the finally block has released the connection and the
            // command.
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.CommandType = System.Data.CommandType.StoredProcedure;
            myCommand.CommandText = "uspUpdatePrePayAccrual";

            // Add Parameters to SPROC
            myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            myCommand.Parameters.Add("@Type", SqlDbType.Char, 1).Value = Type;
            myCommand.Parameters.Add("@ExpenseID", SqlDbType.Int).Value = ExpenseID;
            myCommand.Parameters.Add("@IncomeId", SqlDbType.Int).Value = IncomeId;
            myCommand.Parameters.Add("@JobID", SqlDbType.Int).Value = JobID;
            // A date left at default(DateTime) goes as DBNull, so DateTime.MinValue itself is
            // never written; the same check repeats for the other three dates.
            if (TransactionDate == default(DateTime))
                myCommand.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = System.DBNull.Value;
            else
                myCommand.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = TransactionDate;
            myCommand.Parameters.Add("@TransactionValue", SqlDbType.Money).Value = TransactionValue;
            if (ServiceStartDate == default(DateTime))
                myCommand.Parameters.Add("@ServiceStartDate", SqlDbType.DateTime).Value = System.DBNull.Value;
            else
                myCommand.Parameters.Add("@ServiceStartDate", SqlDbType.DateTime).Value = ServiceStartDate;
            if (ServiceEndDate == default(DateTime))
                myCommand.Parameters.Add("@ServiceEndDate", SqlDbType.DateTime).Value = System.DBNull.Value;
            else
                myCommand.Parameters.Add("@ServiceEndDate", SqlDbType.DateTime).Value = ServiceEndDate;
            if (FinYearStart == default(DateTime))
                myCommand.Parameters.Add("@FinYearStart", SqlDbType.DateTime).Value = System.DBNull.Value;
            else
                myCommand.Parameters.Add("@FinYearStart", SqlDbType.DateTime).Value = FinYearStart;
            myCommand.Parameters.Add("@NoOfDays", SqlDbType.Int).Value = NoOfDays;
            myCommand.Parameters.Add("@Value", SqlDbType.Money).Value = Value;
            myCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUserID;
            // Output parameter read after execution to learn the key of the saved row.
            SqlParameter prmRecordset = myCommand.Parameters.Add("@OutID", SqlDbType.Int);
            prmRecordset.Direction = ParameterDirection.Output;
            // Execute the command
            try
            {
                myConnection.Open();
                // Once this returns, @OutID holds the key, which is converted and stored in ID so
                // the same object can then Read or Delete that row.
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
                // Runs on both success and error, so the connection is not left open either way.
                myConnection.Close();
                myConnection.Dispose();
                myConnection = null;

                myCommand.Dispose();
                myCommand = null;

            }

            return true;
        }

        /// <summary>
        /// Loads the row keyed by ID into this object; pUserID is not sent to the procedure. If
        /// several rows come back, each is applied in turn and the last one's non-NULL columns win;
        /// if none come back, the properties keep their current values.
        /// </summary>
        public void Read(string pConn, string pUserID)
        {
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            myCommand.CommandText = "uspGetPrePayAccrual";
            myCommand.CommandType = System.Data.CommandType.StoredProcedure;
            try
            {
                myConnection.Open();
                SqlDataReader myReader = myCommand.ExecuteReader();
                while (myReader.Read())
                {
                    // Populate only writes non-NULL columns, so a NULL column leaves the earlier
                    // value in place.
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
        /// Builds a new PrePayAccrual for each returned row, so NULL columns stay at type defaults.
        /// An empty result gives an empty list, never null. This instance is neither used nor
        /// changed.
        /// </summary>
        public List<PrePayAccrual> ReadByID(string pConn, int pExpenseID, int pIncomeID, int pJobID)
        {
            List<PrePayAccrual> recordList = new List<PrePayAccrual>();

            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.Parameters.Add("@ExpenseID", SqlDbType.Int).Value = pExpenseID;
            myCommand.Parameters.Add("@IncomeID", SqlDbType.Int).Value = pIncomeID;
            myCommand.Parameters.Add("@JobID", SqlDbType.Int).Value = pJobID;
            myCommand.CommandText = "uspGetPrePayAccrualsByID";
            myCommand.CommandType = System.Data.CommandType.StoredProcedure;
            try
            {
                myConnection.Open();
                SqlDataReader myReader = myCommand.ExecuteReader();
                while (myReader.Read())
                {
                    PrePayAccrual objItem = new PrePayAccrual();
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
        /// Maps columns by ordinal, so the procedure's column order must match: 0 ID through 11
        /// Value, then 12 LastUpdatedTime and 13 LastUpdatedUser, which is the reverse of the order
        /// the last two properties are declared in.
        /// </summary>
        private void Populate(SqlDataReader myReader)
        {
            if (!myReader.IsDBNull(0)) this.ID = myReader.GetInt32(0);
            if (!myReader.IsDBNull(1)) this.Type = myReader.GetString(1);
            if (!myReader.IsDBNull(2)) this.ExpenseID = myReader.GetInt32(2);
            if (!myReader.IsDBNull(3)) this.IncomeId = myReader.GetInt32(3);
            if (!myReader.IsDBNull(4)) this.JobID = myReader.GetInt32(4);
            if (!myReader.IsDBNull(5)) this.TransactionDate = myReader.GetDateTime(5);
            if (!myReader.IsDBNull(6)) this.TransactionValue = myReader.GetDecimal(6);
            if (!myReader.IsDBNull(7)) this.ServiceStartDate = myReader.GetDateTime(7);
            if (!myReader.IsDBNull(8)) this.ServiceEndDate = myReader.GetDateTime(8);
            if (!myReader.IsDBNull(9)) this.FinYearStart = myReader.GetDateTime(9);
            if (!myReader.IsDBNull(10)) this.NoOfDays = myReader.GetInt32(10);
            if (!myReader.IsDBNull(11)) this.Value = myReader.GetDecimal(11);
            if (!myReader.IsDBNull(12)) this.LastUpdatedTime = myReader.GetDateTime(12);
            if (!myReader.IsDBNull(13)) this.LastUpdatedUser = myReader.GetString(13);
        }

        /// <summary>
        /// Deletes the row keyed by ID and leaves the object's properties as they were; returns
        /// true unless the call throws.
        /// </summary>
        public bool Delete(string pConn)
        {
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            myCommand.CommandText = "uspDeletePrePayAccrual";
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

        /// <summary>
        /// Deletes by the expense, income and job trio passed in, not by this object's fields;
        /// returns true unless the call throws.
        /// </summary>
        public bool DeleteByID(string pConn, int pExpenseID, int pIncomeID, int pJobID)
        {
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.Parameters.Add("@ExpenseID", SqlDbType.Int).Value = pExpenseID;
            myCommand.Parameters.Add("@IncomeID", SqlDbType.Int).Value = pIncomeID;
            myCommand.Parameters.Add("@JobID", SqlDbType.Int).Value = pJobID;
            myCommand.CommandText = "uspDeletePrePayAccrualsByID";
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
