/*
 * Holds one billing batch's status, period, transaction count and money totals, and moves it to
 * and from the database through stored procedures, each on its own connection. GetLAABatches
 * returns a list of batches as a DataTable without touching the instance. AddUpdate saves the
 * instance and learns its key, Read fills the instance from the key in ID, and Delete removes the
 * row with that key. ID links these calls: it must be set before Read and Delete, and AddUpdate
 * sets it for a new batch.
 */
using System;
using System.Text;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
    /// <summary>
    /// Totals come in two sets, the Value fields and the ActualValue fields, each split into net,
    /// VAT and gross. Both sets are written as Money parameters and read back as decimals.
    /// </summary>
    public class LAABatch
    {
        int m_ID;
        string m_Status;
        DateTime m_SubmissionPeriod;
        string m_AreaOfLaw;
        DateTime m_BilledDate;
        int m_TransactionCount;
        decimal m_ValueNet;
        decimal m_ValueVAT;
        decimal m_ValueGross;
        decimal m_ActualValueNet;
        decimal m_ActualValueVAT;
        decimal m_ActualValueGross;

        public int ID { get => m_ID; set => m_ID = value; }
        public string Status { get => m_Status; set => m_Status = value; }
        public DateTime SubmissionPeriod { get => m_SubmissionPeriod; set => m_SubmissionPeriod = value; }
        public string AreaOfLaw { get => m_AreaOfLaw; set => m_AreaOfLaw = value; }
        public DateTime BilledDate { get => m_BilledDate; set => m_BilledDate = value; }
        public int TransactionCount { get => m_TransactionCount; set => m_TransactionCount = value; }
        public decimal ValueNet { get => m_ValueNet; set => m_ValueNet = value; }
        public decimal ValueVAT { get => m_ValueVAT; set => m_ValueVAT = value; }
        public decimal ValueGross { get => m_ValueGross; set => m_ValueGross = value; }
        public decimal ActualValueNet { get => m_ActualValueNet; set => m_ActualValueNet = value; }
        public decimal ActualValueVAT { get => m_ActualValueVAT; set => m_ActualValueVAT = value; }
        public decimal ActualValueGross { get => m_ActualValueGross; set => m_ActualValueGross = value; }

        public DataTable GetLAABatches(string pConn, bool pIncludeCurrentDummyRow)
        {
            DataTable mBatches = new DataTable();

            SqlConnection mConn = new SqlConnection(pConn);
            SqlCommand mCommand = mConn.CreateCommand();
            mCommand.CommandText = "uspReadLAABatches";
            mCommand.Parameters.Add("@IncludeCurrentDummyRow", SqlDbType.Bit).Value = pIncludeCurrentDummyRow;
            mCommand.CommandType = CommandType.StoredProcedure;
            SqlDataAdapter mAdapter = new SqlDataAdapter(mCommand);

            try
            {
                // The connection is opened here, so Fill leaves it open and the finally block
                // closes it.
                mConn.Open();
                mAdapter.Fill(mBatches);
            }
            catch
            {
                throw;

            }
            finally
            {
                mConn.Close();
                mConn.Dispose();
                mConn = null;
                mAdapter.Dispose();
                mAdapter = null;
                mCommand.Dispose();
                mCommand = null;
            }

            return mBatches;
        }

        /// <summary>
        /// Saves the instance through uspUpdateLAABatch and returns its key. The same procedure is
        /// called for new and existing batches.
        /// </summary>
        public int AddUpdate(string pConn, string pUserID, DataTable pBillingStageIDsToUpdate)
        {
            SqlConnection mConn = new SqlConnection(pConn);
            SqlCommand mCommand = mConn.CreateCommand();

            mCommand.CommandType = CommandType.StoredProcedure;
            mCommand.CommandText = "uspUpdateLAABatch";

            mCommand.Parameters.Add("@ID", SqlDbType.Int).Value = m_ID;
            mCommand.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = m_Status;
            // default(DateTime) is the unset marker for both dates and is sent as a database null.
            // Read leaves these fields unchanged when the column is null.
            if (m_SubmissionPeriod != default(DateTime))
                mCommand.Parameters.Add("@SubmissionPeriod", SqlDbType.DateTime).Value = m_SubmissionPeriod;
            else
                mCommand.Parameters.Add("@SubmissionPeriod", SqlDbType.DateTime).Value = DBNull.Value;
            mCommand.Parameters.Add("@AreaOfLaw", SqlDbType.NVarChar, 50).Value = m_AreaOfLaw;
            if (m_BilledDate != default(DateTime))
                mCommand.Parameters.Add("@BilledDate", SqlDbType.DateTime).Value = m_BilledDate;
            else
                mCommand.Parameters.Add("@BilledDate", SqlDbType.DateTime).Value = DBNull.Value;
            mCommand.Parameters.Add("@TransactionCount", SqlDbType.Int).Value = m_TransactionCount;
            mCommand.Parameters.Add("@ValueNet", SqlDbType.Money).Value = m_ValueNet;
            mCommand.Parameters.Add("@ValueVAT", SqlDbType.Money).Value = m_ValueVAT;
            mCommand.Parameters.Add("@ValueGross", SqlDbType.Money).Value = m_ValueGross;
            mCommand.Parameters.Add("@ActualValueNet", SqlDbType.Money).Value = m_ActualValueNet;
            mCommand.Parameters.Add("@ActualValueVAT", SqlDbType.Money).Value = m_ActualValueVAT;
            mCommand.Parameters.Add("@ActualValueGross", SqlDbType.Money).Value = m_ActualValueGross;
            mCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID;
            SqlParameter mParam = mCommand.Parameters.Add("@Identity", SqlDbType.Int);
            mParam.Direction = ParameterDirection.Output;
            // Sends the DataTable as a table-valued parameter of the database type dbo.Array, so
            // its columns must match that type's definition.
            SqlParameter aParam = mCommand.Parameters.Add("@BillingStageIDsToUpdate", SqlDbType.Structured);
            aParam.Value = pBillingStageIDsToUpdate;
            aParam.TypeName = "dbo.Array";

            try
            {
                mConn.Open();
                mCommand.ExecuteNonQuery();
                // Only a batch with ID 0 takes its key from @Identity. For example, ID 0 with an
                // @Identity of 42 returns 42, while ID 7 stays 7 whatever the output holds.
                if (ID == 0)
                {
                    ID = Convert.ToInt32(mCommand.Parameters["@Identity"].Value);
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                mConn.Close();
                mConn.Dispose();
                mConn = null;
                mCommand.Dispose();
                mCommand = null;
            }
            return ID;
        }

        /// <summary>
        /// Fills the fields from uspReadLAABatch for the key in ID, reading columns 0 to 11 by
        /// position in the order the fields are declared. Fields are not cleared first, so a null
        /// column or an empty result keeps earlier values, and with several rows the last row wins.
        /// </summary>
        public void Read(string pConn)
        {
            SqlConnection mConn = new SqlConnection(pConn);
            SqlCommand mCommand = mConn.CreateCommand();
            mCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            mCommand.CommandText = "uspReadLAABatch";
            mCommand.CommandType = CommandType.StoredProcedure;
            try
            {
                mConn.Open();
                SqlDataReader mReader = mCommand.ExecuteReader();
                while (mReader.Read())
                {
                    if (!mReader.IsDBNull(0))
                    {
                        m_ID = mReader.GetInt32(0);
                    }
                    if (!mReader.IsDBNull(1))
                    {
                        m_Status = mReader.GetString(1);
                    }
                    if (!mReader.IsDBNull(2))
                    {
                        m_SubmissionPeriod = mReader.GetDateTime(2);
                    }
                    if (!mReader.IsDBNull(3))
                    {
                        m_AreaOfLaw = mReader.GetString(3);
                    }
                    if (!mReader.IsDBNull(4))
                    {
                        m_BilledDate = mReader.GetDateTime(4);
                    }
                    if (!mReader.IsDBNull(5))
                    {
                        m_TransactionCount = mReader.GetInt32(5);
                    }
                    if (!mReader.IsDBNull(6))
                    {
                        m_ValueNet = mReader.GetDecimal(6);
                    }
                    if (!mReader.IsDBNull(7))
                    {
                        m_ValueVAT = mReader.GetDecimal(7);
                    }
                    if (!mReader.IsDBNull(8))
                    {
                        m_ValueGross = mReader.GetDecimal(8);
                    }
                    if (!mReader.IsDBNull(9))
                    {
                        m_ActualValueNet = mReader.GetDecimal(9);
                    }
                    if (!mReader.IsDBNull(10))
                    {
                        m_ActualValueVAT = mReader.GetDecimal(10);
                    }
                    if (!mReader.IsDBNull(11))
                    {
                        m_ActualValueGross = mReader.GetDecimal(11);
                    }
                }
                mReader.Close();
            }
            catch
            {
                throw;
            }
            finally
            {
                mConn.Close();
                mConn.Dispose();
                mConn = null;
                mCommand.Dispose();
                mCommand = null;
            }
        }

        /// <summary>
        /// Removes the batch row keyed by ID through uspDeleteLAABatch and leaves the instance's
        /// fields unchanged.
        /// </summary>
        public void Delete(string pConn)
        {
            SqlConnection mConn = new SqlConnection(pConn);
            SqlCommand mCommand = mConn.CreateCommand();

            mCommand.CommandType = CommandType.StoredProcedure;
            mCommand.CommandText = "uspDeleteLAABatch";

            mCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;

            try
            {
                mConn.Open();
                mCommand.ExecuteNonQuery();
            }
            catch
            {
                throw;
            }
            finally
            {
                mConn.Close();
                mConn.Dispose();
                mConn = null;
                mCommand.Dispose();
                mCommand = null;
            }
        }

    }
}
