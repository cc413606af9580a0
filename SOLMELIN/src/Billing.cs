/*
 * Saves and loads time-and-cost billing entries through SQL Server stored procedures, opening a
 * new connection for each call. A Billing object holds one entry's column values. AddUpdate first
 * fills in derived values (start time, elapsed seconds, unit count, cost) on the object itself,
 * then inserts when ID is 0 and updates otherwise. Read and Delete act on the row named by ID, so
 * ID must be set before either is called. The two Retrieve methods ignore the object's state and
 * return rows for a case as a DataTable.
 */
using System;
using System.Data.SqlClient;
using System.Data;

namespace SOLMELIN
{
    /// <summary>
    /// Each property matches one parameter of the insert and update procedures and one ordinal
    /// column of the retrieve procedure. AddUpdate treats default values (0, the default DateTime,
    /// null or blank strings) as unset.
    /// </summary>
    public class Billing
    {
        #region fields members

        #endregion

        #region Properties

        /// <summary>
        /// Zero marks an entry that has not been stored yet. AddUpdate then inserts and sets this
        /// from the procedure's identity output.
        /// </summary>
        public int ID
        { get; set; }
        public int CaseID
        { get; set; }
        public string FeeEarnerID
        { get; set; }
        public DateTime TimeStamp
        { get; set; }

        /// <summary>
        /// If left at zero, AddUpdate computes it from ActiveTimeSeconds and the minutes per unit
        /// and keeps the result here.
        /// </summary>
        public int NoOfUnits
        { get; set; }
        public DateTime StartTime
        { get; set; }

        public DateTime EndTime
        { get; set; }

        public string Narrative
        { get; set; }
        public string TypeofEntry
        { get; set; }
        /// <summary>
        /// Zero counts as unset, so AddUpdate replaces it with a charge computed from the rate and
        /// NoOfUnits.
        /// </summary>
        public decimal Cost
        { get; set; }
        public string FileName
        { get; set; }
        public int BranchID
        { get; set; }
        public decimal Quantity
        { get; set; }
        public decimal UnitCost
        { get; set; }
        public string CaseStatusAtTime
        { get; set; }
        public string SubFolder
        { get; set; }
        public int ActiveTimeSeconds
        { get; set; }
        /// <summary>
        /// Zero counts as unset, and AddUpdate derives it as EndTime minus StartTime.
        /// </summary>
        public int ElapsedTimeSeconds
        { get; set; }
        public bool FixedFeeEntry
        { get; set; }
        public string TypeOfWork
        { get; set; }
        public string Category1
        { get; set; }
        public string Category2
        { get; set; }
        /// <summary>
        /// When its column is null, Read sets this to false rather than leaving the previous value,
        /// unlike most other properties.
        /// </summary>
        public bool beAMail { get; set; }
        public bool NonChargeable
        { get; set; }
        #endregion


        #region public methods

        /// <summary>
        /// Fills in unset StartTime, ElapsedTimeSeconds, NoOfUnits and Cost and writes the results
        /// back into the properties, then runs the insert or update procedure and returns ID.
        /// Derived values stay on the object, so a second call reuses them instead of recomputing;
        /// set them back to zero to force a recalculation. Exceptions propagate only after the
        /// connection is closed.
        /// </summary>
        public int AddUpdate(String pConn, string pUserID, decimal pChargingRate, int pMinutesPerUnit)
        {
            // An entry with only an end time is treated as instantaneous: StartTime takes EndTime,
            // so the elapsed time below comes out as zero.
            if (StartTime == DateTime.MinValue)
            {
                StartTime = EndTime;
            }

            SqlConnection aConn = new SqlConnection(pConn);
            SqlCommand aComm = aConn.CreateCommand();

            // ID picks the procedure. Zero inserts, and only the update call receives @ID.
            if (this.ID == 0)
                aComm.CommandText = "uspInsertBilling";
            else
            {
                aComm.CommandText = "uspUpdateBilling";
                aComm.Parameters.Add("@ID", System.Data.SqlDbType.Int).Value = this.ID;
            }

            aComm.CommandType = System.Data.CommandType.StoredProcedure;
            aComm.Parameters.Add("@CaseID", System.Data.SqlDbType.Int).Value = CaseID;
            aComm.Parameters.Add("@FeeEarnerID", System.Data.SqlDbType.NVarChar, 50).Value = FeeEarnerID;
            // Unset dates are sent as NULL because SQL datetime cannot hold DateTime.MinValue.
            if (StartTime == default(DateTime))
                aComm.Parameters.Add("@StartTime", System.Data.SqlDbType.DateTime).Value = System.DBNull.Value;
            else
                aComm.Parameters.Add("@StartTime", System.Data.SqlDbType.DateTime).Value = StartTime;
            if (EndTime == default(DateTime))
                aComm.Parameters.Add("@EndTime", System.Data.SqlDbType.DateTime).Value = System.DBNull.Value;
            else
                aComm.Parameters.Add("@EndTime", System.Data.SqlDbType.DateTime).Value = EndTime;

            aComm.Parameters.Add("@ActiveTimeSeconds", System.Data.SqlDbType.Int).Value = ActiveTimeSeconds;

            // Example: StartTime 09:00:00 and EndTime 09:12:30 give 750 seconds. The int cast
            // drops fractional seconds.
            if (ElapsedTimeSeconds == 0)
                ElapsedTimeSeconds = (int)(EndTime - StartTime).TotalSeconds;
            aComm.Parameters.Add("@ElapsedTimeSeconds", System.Data.SqlDbType.Int).Value = ElapsedTimeSeconds;
            // Units are rounded up from active time, not elapsed time. For example, 700 active
            // seconds at 6 minutes per unit is 700 / 360 = 1.94, which becomes 2 units, and 0
            // active seconds gives 0 units. A pMinutesPerUnit of 0 throws DivideByZeroException
            // here when NoOfUnits is unset.
            if (NoOfUnits == 0)
                NoOfUnits = Convert.ToInt32(Math.Ceiling(ActiveTimeSeconds / ((decimal)pMinutesPerUnit * 60)));
            aComm.Parameters.Add("@NoOfUnits", System.Data.SqlDbType.Int).Value = NoOfUnits;

            // TypeofEntry, Narrative and FileName are passed as they are, without the
            // blank-to-NULL mapping that the optional strings further down receive.
            aComm.Parameters.Add("@TypeOfEntry", System.Data.SqlDbType.Char, 1).Value = TypeofEntry;

            aComm.Parameters.Add("@Narrative", System.Data.SqlDbType.NVarChar, 500).Value = Narrative;
            aComm.Parameters.Add("@FileName", System.Data.SqlDbType.NVarChar, 250).Value = FileName;

            //here we calculate the cost of the unit
            if (Cost == default(decimal))
                Cost = Math.Round(pChargingRate * ((decimal)pMinutesPerUnit / 60), 2) * (decimal)NoOfUnits;

            // The per-unit charge is rounded to two decimals before it is multiplied by the units.
            // For example, a rate of 125 at 7 minutes per unit gives 125 × 7/60 = 14.5833, rounded
            // to 14.58, so 3 units cost 43.74 rather than 43.75.
            aComm.Parameters.Add("@Cost", System.Data.SqlDbType.Money).Value = Cost;

            aComm.Parameters.Add("@BranchID", System.Data.SqlDbType.Int).Value = BranchID;
            aComm.Parameters.Add("@Quantity", System.Data.SqlDbType.Decimal).Value = Quantity;
            aComm.Parameters.Add("@UnitCost", System.Data.SqlDbType.Money).Value = UnitCost;

            if (TimeStamp == default(DateTime))
                aComm.Parameters.Add("@TimeStamp", System.Data.SqlDbType.DateTime).Value = System.DBNull.Value;
            else
                aComm.Parameters.Add("@TimeStamp", System.Data.SqlDbType.DateTime).Value = TimeStamp;

            // Null, empty and whitespace-only strings are all sent as NULL, here and for
            // SubFolder, TypeOfWork, Category1 and Category2.
            if (string.IsNullOrWhiteSpace(CaseStatusAtTime))
                aComm.Parameters.Add("@CaseStatusAtTime", System.Data.SqlDbType.NVarChar, 50).Value = System.DBNull.Value;
            else
                aComm.Parameters.Add("@CaseStatusAtTime", System.Data.SqlDbType.NVarChar, 50).Value = CaseStatusAtTime;

            if (string.IsNullOrWhiteSpace(SubFolder))
                aComm.Parameters.Add("@SubFolder", System.Data.SqlDbType.NVarChar, 50).Value = System.DBNull.Value;
            else
                aComm.Parameters.Add("@SubFolder", System.Data.SqlDbType.NVarChar, 50).Value = SubFolder;
            aComm.Parameters.Add("@FixedFeeEntry", System.Data.SqlDbType.Bit).Value = FixedFeeEntry;

            if (string.IsNullOrWhiteSpace(TypeOfWork))
                aComm.Parameters.Add("@TypeOfWork", System.Data.SqlDbType.NVarChar, 50).Value = System.DBNull.Value;
            else
                aComm.Parameters.Add("@TypeOfWork", System.Data.SqlDbType.NVarChar, 50).Value = TypeOfWork;

            if (string.IsNullOrWhiteSpace(Category1))
                aComm.Parameters.Add("@Category1", System.Data.SqlDbType.NVarChar, 250).Value = System.DBNull.Value;
            else
                aComm.Parameters.Add("@Category1", System.Data.SqlDbType.NVarChar, 250).Value = Category1;

            if (string.IsNullOrWhiteSpace(Category2))
                aComm.Parameters.Add("@Category2", System.Data.SqlDbType.NVarChar, 250).Value = System.DBNull.Value;
            else
                aComm.Parameters.Add("@Category2", System.Data.SqlDbType.NVarChar, 250).Value = Category2;

            aComm.Parameters.Add("@beaMail", System.Data.SqlDbType.Bit).Value = this.beAMail;
            aComm.Parameters.Add("@NonChargeable", System.Data.SqlDbType.Bit).Value = this.NonChargeable;

            // Only the insert call declares @Identity. Looking it up after an update would throw
            // because the parameter does not exist.
            if (this.ID == 0)
            {
                SqlParameter outputIdParam = aComm.Parameters.Add("@Identity", System.Data.SqlDbType.Int);
                outputIdParam.Direction = System.Data.ParameterDirection.Output;
            }

            try
            {
                aConn.Open();

                aComm.ExecuteNonQuery();
                // ID changes only after a successful insert. A failed call leaves the object
                // marked as new, so a retry inserts again.
                if (this.ID == 0)
                    this.ID = Convert.ToInt32(aComm.Parameters["@Identity"].Value);
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                // This block runs on success and on a rethrown exception alike, so the connection
                // is released either way.
                aConn.Close();
                aConn.Dispose();
                aConn = null;
                aComm.Dispose();
                aComm = null;
            }
            return this.ID;
        }

        /// <summary>
        /// Loads the row whose ID matches this.ID into the properties, reading columns by ordinal
        /// position, so the procedure's column order must match the indices below. Ordinal 0 is not
        /// read, so ID keeps its value. A null column leaves its property unchanged, except beAMail
        /// and NonChargeable, which fall back to false. If no row comes back, the object is
        /// unchanged; if several do, the last one wins.
        /// </summary>
        public void Read(string pConn, string pUserID)
        {
            SqlConnection aConn = new SqlConnection(pConn);
            SqlCommand aComm = aConn.CreateCommand();
            aComm.CommandText = "uspRetrieveBillingRecord";
            aComm.CommandType = System.Data.CommandType.StoredProcedure;
            aComm.Parameters.Clear();
            aComm.Parameters.Add("@ID", System.Data.SqlDbType.Int).Value = ID;

            try
            {
                aConn.Open();
                SqlDataReader aReader = aComm.ExecuteReader();
                while (aReader.Read())
                {
                    if (!aReader.IsDBNull(1)) CaseID = aReader.GetInt32(1);
                    if (!aReader.IsDBNull(2)) FeeEarnerID = aReader.GetString(2);
                    if (!aReader.IsDBNull(3)) TimeStamp = aReader.GetDateTime(3);

                    // The int column is narrowed with Convert.ToInt16, so values outside -32768 to
                    // 32767 throw OverflowException.
                    if (!aReader.IsDBNull(4)) NoOfUnits = Convert.ToInt16(aReader.GetInt32(4));
                    if (!aReader.IsDBNull(5)) StartTime = aReader.GetDateTime(5);
                    if (!aReader.IsDBNull(6)) EndTime = aReader.GetDateTime(6);
                    if (!aReader.IsDBNull(7)) Narrative = aReader.GetString(7);
                    if (!aReader.IsDBNull(8)) TypeofEntry = aReader.GetString(8);
                    // Money columns are read as SqlMoney and unwrapped to decimal, matching the
                    // Money type that AddUpdate sends.
                    if (!aReader.IsDBNull(9)) Cost = aReader.GetSqlMoney(9).Value;
                    if (!aReader.IsDBNull(10)) FileName = aReader.GetString(10);
                    if (!aReader.IsDBNull(11)) BranchID = aReader.GetInt32(11);
                    if (!aReader.IsDBNull(12)) Quantity = aReader.GetDecimal(12);
                    if (!aReader.IsDBNull(13)) UnitCost = aReader.GetSqlMoney(13).Value;
                    if (!aReader.IsDBNull(14)) CaseStatusAtTime = aReader.GetString(14);
                    if (!aReader.IsDBNull(15)) SubFolder = aReader.GetString(15);
                    if (!aReader.IsDBNull(16)) ActiveTimeSeconds = aReader.GetInt32(16);
                    if (!aReader.IsDBNull(17)) ElapsedTimeSeconds = aReader.GetInt32(17);
                    if (!aReader.IsDBNull(18)) FixedFeeEntry = aReader.GetBoolean(18);
                    if (!aReader.IsDBNull(19)) TypeOfWork = aReader.GetString(19);
                    if (!aReader.IsDBNull(20)) Category1 = aReader.GetString(20);
                    if (!aReader.IsDBNull(21)) Category2 = aReader.GetString(21);
                    if (!aReader.IsDBNull(22)) beAMail = aReader.GetBoolean(22);
                    else beAMail = false;
                    // Ordinal 23 is not read; NonChargeable comes from ordinal 24.
                    if (!aReader.IsDBNull(24)) NonChargeable = aReader.GetBoolean(24);
                    else NonChargeable = false;
                }
                aReader.Close();
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                aConn.Close();
                aConn.Dispose();
                aConn = null;
                aComm.Dispose();
                aComm = null;
            }
        }

        /// <summary>
        /// Removes the row named by ID. The object's properties, ID included, stay as they were, so
        /// a later AddUpdate runs the update procedure with that ID.
        /// </summary>
        public void Delete(string pConn, string pUserID)
        {
            SqlConnection aConn = new SqlConnection(pConn);
            SqlCommand aComm = aConn.CreateCommand();
            aComm.CommandText = "uspDeleteBilling";
            aComm.CommandType = System.Data.CommandType.StoredProcedure;
            aComm.Parameters.Add("@ID", System.Data.SqlDbType.Int).Value = ID;

            try
            {
                aConn.Open();
                aComm.ExecuteNonQuery();
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                aConn.Close();
                aConn.Dispose();
                aConn = null;
                aComm.Dispose();
                aComm = null;
            }
        }
        /// <summary>
        /// Returns a case's entries as a DataTable whose columns are whatever the procedure
        /// returns, without reading or changing this object's properties. A default pFromTime is
        /// sent as NULL, which leaves the date handling to the procedure.
        /// </summary>
        public DataTable RetrieveBillingByCaseID(String pConn, int pCaseID, DateTime pFromTime)
        {
            DataTable aReturn = new DataTable();
            SqlConnection aConn = new SqlConnection(pConn);
            SqlCommand aComm = aConn.CreateCommand();
            aComm.CommandText = "uspRetrieveBillingByCaseID";
            aComm.Parameters.Add("@CaseID", System.Data.SqlDbType.Int).Value = pCaseID;
            if (pFromTime == default(DateTime))
            {
                aComm.Parameters.Add("@FromTime", System.Data.SqlDbType.DateTime).Value = System.DBNull.Value;
            }
            else
                aComm.Parameters.Add("@FromTime", System.Data.SqlDbType.DateTime).Value = pFromTime;
            aComm.CommandType = System.Data.CommandType.StoredProcedure;
            SqlDataAdapter aAdapter = new SqlDataAdapter(aComm);
            try
            {
                aConn.Open();
                // The connection is opened before Fill, so Fill leaves it open and the finally
                // block is what closes it.
                aAdapter.Fill(aReturn);
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                aConn.Close();
                aConn.Dispose();
                aConn = null;
                aAdapter.Dispose();
                aAdapter = null;
                aComm.Dispose();
                aComm = null;
            }
            return aReturn;
        }

        /// <summary>
        /// Has the same call shape and NULL handling for pFromTime as RetrieveBillingByCaseID, but
        /// calls the transfer procedure, which alone decides the row selection.
        /// </summary>
        public DataTable RetrieveBillingtoTransfer(String pConn, int pCaseID, DateTime pFromTime)
        {
            DataTable aReturn = new DataTable();
            SqlConnection aConn = new SqlConnection(pConn);
            SqlCommand aComm = aConn.CreateCommand();
            aComm.CommandText = "uspRetrieveBillingtoTransfer";
            aComm.Parameters.Add("@CaseID", System.Data.SqlDbType.Int).Value = pCaseID;
            if (pFromTime == default(DateTime))
            {
                aComm.Parameters.Add("@FromTime", System.Data.SqlDbType.DateTime).Value = System.DBNull.Value;
            }
            else
                aComm.Parameters.Add("@FromTime", System.Data.SqlDbType.DateTime).Value = pFromTime;
            aComm.CommandType = System.Data.CommandType.StoredProcedure;
            SqlDataAdapter aAdapter = new SqlDataAdapter(aComm);
            try
            {
                aConn.Open();
                aAdapter.Fill(aReturn);
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                aConn.Close();
                aConn.Dispose();
                aConn = null;
                aAdapter.Dispose();
                aAdapter = null;
                aComm.Dispose();
                aComm = null;
            }
            return aReturn;
        }

        #endregion

        #region private and protected methods

        #endregion

        #region construction and intialization
        public Billing()
        {

        }
        #endregion

    }
}
