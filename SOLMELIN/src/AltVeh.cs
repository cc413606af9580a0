/*
 * A mutable struct that holds one case's alternative-vehicle (hire car) details and moves them to
 * and from SQL Server through stored procedures. Read first clears every property except CaseID,
 * then calls uspRetrieveAltVeh and copies each non-null column, by ordinal, into the matching
 * property. Add sends the current property values to uspAddCaseAltVeh, turning empty provider IDs
 * and default dates into database nulls. Remove calls that same procedure with CaseID and the two
 * required/provided flags, and DBNull for everything else. CaseID must be set before any call, and
 * each method opens and closes its own connection from the string it is given.
 */
using NorteVo;
using System;
using System.Data.SqlClient;
using System.Data;

namespace SOLMELIN
{
    /// <summary>
    /// Being a struct, calling Read on a copy, such as a value returned from a list indexer, fills
    /// only that copy and leaves the stored value unchanged.
    /// </summary>
    public struct AltVeh
    {
        private int mCaseID;
        /// <summary>
        /// The three char flags each hold one character from a one-character column; '\0' after
        /// Read means the column was null or no row came back.
        /// </summary>
        private char mAltVehRequired;
        private char mAltVehProvided;
        private char mHireOngoing;
        private string mProviderID;
        private string mProviderContactID;
        private string mProviderRef;
        /// <summary>
        /// A default DateTime (0001-01-01) stands for "no date"; Read leaves it for null columns
        /// and Add turns it back into a database null.
        /// </summary>
        private DateTime mStartDate;
        private DateTime mEndDate;
        private string mVRN;
        private string mMake;
        private string mModel;
        private string mColour;
        /// <summary>
        /// Zero after Read means the column was null or absent.
        /// </summary>
        private int mEngineSize;
        private char mDefInsProvideAltVeh;
        private string mVehicleType;
        private string mContactName;
        private string mContactPhone;
        /// <summary>
        /// False after Read covers both a stored false and a null column.
        /// </summary>
        private bool mVehicleRepairWanted;
        private string mNoRepairWantedReason;
        private string mNoHireCarReason;
        private string mNoHireCarOtherComments;

        public bool VehicleRepairWanted { get { return mVehicleRepairWanted; } set { mVehicleRepairWanted = value; } }
        public string NoRepairWantedReason { get { return mNoRepairWantedReason; } set { mNoRepairWantedReason = value; } }

        public string VehicleType { get { return mVehicleType; } set { mVehicleType = value; } }

        public string NoHireCarReason { get { return mNoHireCarReason; } set { mNoHireCarReason = value; } }

        public string NoHireCarOtherComments { get { return mNoHireCarOtherComments; } set { mNoHireCarOtherComments = value; } }

        public int CaseID { get { return mCaseID; } set { mCaseID = value; }  }
        public char AltVehRequired { get { return mAltVehRequired; } set { mAltVehRequired = value; } }
        public char AltVehProvided { get { return mAltVehProvided; } set { mAltVehProvided = value; } }
        public char HireOngoing { get { return mHireOngoing; } set { mHireOngoing = value; } }
        public string ProviderID { get { return mProviderID; } set { mProviderID = value; }  }
        public string ProviderContactID { get { return mProviderContactID; } set { mProviderContactID = value; } }
        public string ProviderRef { get { return mProviderRef; } set { mProviderRef = value; } }
        public DateTime StartDate { get { return mStartDate; } set { mStartDate = value; } }
        public DateTime EndDate { get { return mEndDate; } set { mEndDate = value; } }
        public string VRN { get { return mVRN; } set { mVRN = value; } }
        public string Make { get { return mMake; } set { mMake = value; } }
        public string Model { get { return mModel; } set { mModel = value; } }
        public string Colour { get { return mColour; } set { mColour = value; } }
        public int EngineSize { get { return mEngineSize; } set { mEngineSize = value; } }
        public char DefInsProvideAltVeh { get { return mDefInsProvideAltVeh; } set { mDefInsProvideAltVeh = value; } }
        public string ContactName { get { return mContactName; } set { mContactName = value; } }
        public string ContactPhone { get { return mContactPhone; } set { mContactPhone = value; } }

        /// <summary>
        /// The returned value is always 0; data comes back through the properties, and failure is
        /// signalled only by an exception.
        /// </summary>
        public int Read(string pConn)
        {
            //Locals
            int mResult = 0;

            // Resetting first stops values from an earlier Read surviving when this row has nulls
            // or no row exists; CaseID is kept because it is the lookup key.
            AltVehRequired = '\0';
            AltVehProvided = '\0';
            HireOngoing = '\0';
            ProviderID = null;
            ProviderContactID = null;
            ProviderRef = null;
            StartDate = new DateTime();
            EndDate = new DateTime();
            VRN = null;
            Make = null;
            Model = null;
            Colour = null;
            EngineSize = 0;
            DefInsProvideAltVeh = '\0';
            VehicleType = null;
            ContactName = null;
            ContactPhone = null;
            VehicleRepairWanted = false;
            NoRepairWantedReason = null;
            NoHireCarReason = null;
            NoHireCarOtherComments = null;

            //Sql stuff
           
            SqlConnection mMyConnection = new SqlConnection(pConn);

            //Command
            SqlCommand mMyCommand = mMyConnection.CreateCommand();
            // CaseID is sent here as VarChar(10), whereas Add and Remove send it as Int.
            mMyCommand.Parameters.Add("@CaseID", SqlDbType.VarChar, 10).Value = CaseID;
            mMyCommand.CommandText = "uspRetrieveAltVeh";
            mMyCommand.CommandType = CommandType.StoredProcedure;

            try
            {
                mMyConnection.Open();

                SqlDataReader mMyReader = mMyCommand.ExecuteReader();
                // If the procedure returns several rows, each row overwrites only its non-null
                // columns. For example, if row 1 has Make "A" and row 2 has Make null, Make stays
                // "A". Column 0 is never read, and ordinals are fixed, so the procedure's column
                // order must match these indexes.
                while (mMyReader.Read())
                {  
                    // Convert.ToChar(string) needs exactly one character; an empty or longer
                    // string throws a FormatException out of Read.
                    if (!mMyReader.IsDBNull(1)) {AltVehRequired = Convert.ToChar(mMyReader.GetString(1));}
                    if (!mMyReader.IsDBNull(2)) { AltVehProvided = Convert.ToChar(mMyReader.GetString(2)); }
                    if (!mMyReader.IsDBNull(3)) { HireOngoing = Convert.ToChar(mMyReader.GetString(3)); }
                    if (!mMyReader.IsDBNull(4)) { ProviderID = mMyReader.GetString(4); }
                    if (!mMyReader.IsDBNull(5)) { ProviderRef = mMyReader.GetString(5); }
                    if (!mMyReader.IsDBNull(6)) { StartDate = mMyReader.GetDateTime(6); }
                    if (!mMyReader.IsDBNull(7)) { EndDate = mMyReader.GetDateTime(7); }
                    if (!mMyReader.IsDBNull(8)) { VRN = mMyReader.GetString(8); }
                    if (!mMyReader.IsDBNull(9)) { Make = mMyReader.GetString(9); }
                    if (!mMyReader.IsDBNull(10)) { Model = mMyReader.GetString(10); }
                    if (!mMyReader.IsDBNull(11)) { Colour = mMyReader.GetString(11); }
                    // The else branch gives the same 0 as the reset above, so a null engine size
                    // reads as 0 either way.
                    if (!mMyReader.IsDBNull(12)) { EngineSize = mMyReader.GetInt32(12); }
                    else{ EngineSize = 0;}
                    if (!mMyReader.IsDBNull(13)) { DefInsProvideAltVeh = Convert.ToChar(mMyReader.GetString(13)); }
                    if (!mMyReader.IsDBNull(14)) { VehicleType = mMyReader.GetString(14); }
                    if (!mMyReader.IsDBNull(15)) { ContactName = mMyReader.GetString(15); }
                    if (!mMyReader.IsDBNull(16)) { ContactPhone = mMyReader.GetString(16); }
                    // ProviderContactID comes from column 17, after the contact fields, not next
                    // to ProviderID at column 4.
                    if (!mMyReader.IsDBNull(17)) { ProviderContactID = mMyReader.GetString(17); }
                    // GetBoolean expects a bit column; any other type throws here.
                    if (!mMyReader.IsDBNull(18)) { VehicleRepairWanted = mMyReader.GetBoolean(18); }
                    if (!mMyReader.IsDBNull(19)) {NoRepairWantedReason = mMyReader.GetString(19);}
                    if (!mMyReader.IsDBNull(20)) { NoHireCarReason = mMyReader.GetString(20); }
                    if (!mMyReader.IsDBNull(21)) { NoHireCarOtherComments = mMyReader.GetString(21); }

                }
                mMyReader.Close();
            }

            catch
            {
                // Rethrowing with a bare throw keeps the original stack trace, and the finally
                // block still runs first.
                throw;
            }

            finally
            {
                // Runs on both success and failure, so the connection is closed and the command
                // disposed even when Open or ExecuteReader throws.
                mMyConnection.Close();
                mMyConnection.Dispose();
                mMyConnection = null;
                mMyCommand.Dispose();
                mMyCommand = null;
            }

            return mResult;
        }

        /// <summary>
        /// Writes the struct's current values through uspAddCaseAltVeh and returns nothing; errors
        /// surface only as exceptions.
        /// </summary>
        public void Add(string pConn)
        {

            //Sql stuff
            SqlConnection mMyConnection = new SqlConnection(pConn);

            //Command
            SqlCommand mMyCommand = mMyConnection.CreateCommand();
            mMyCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;
            // The char flags are sent as they stand, with no null substitution, unlike the
            // provider IDs and dates below.
            mMyCommand.Parameters.Add("@AltVehRequired", SqlDbType.Char, 1).Value = AltVehRequired;
            mMyCommand.Parameters.Add("@AltVehProvided", SqlDbType.Char, 1).Value = AltVehProvided;
            mMyCommand.Parameters.Add("@HireOngoing", SqlDbType.Char, 1).Value = HireOngoing;
            // Null and empty ProviderID are treated alike, so an empty string is never stored,
            // only a database null.
            if (String.IsNullOrEmpty(ProviderID)){
                mMyCommand.Parameters.Add("@ProviderID", SqlDbType.VarChar, 10).Value = DBNull.Value;
            }
            else{
                mMyCommand.Parameters.Add("@ProviderID", SqlDbType.VarChar, 10).Value = ProviderID;
            }

            if (String.IsNullOrEmpty(ProviderContactID)){
                mMyCommand.Parameters.Add("ProviderContactID", SqlDbType.VarChar, 10).Value = DBNull.Value;
            }
            else{
                mMyCommand.Parameters.Add("ProviderContactID", SqlDbType.VarChar, 10).Value = ProviderContactID;
            }
            // Unlike ProviderID, this and the later string values are not mapped to DBNull.Value,
            // so a null property is passed as a plain null parameter value.
            mMyCommand.Parameters.Add("@ProviderRef", SqlDbType.VarChar, 50).Value = ProviderRef;
            // Comparing with new DateTime() catches the value Read leaves for a null date, so a
            // Read followed by Add keeps a missing date missing. That default, year 1, also falls
            // below the SQL datetime range, which starts in 1753.
            if (StartDate == new DateTime()){
                mMyCommand.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = DBNull.Value;
            }
            else{
                mMyCommand.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = StartDate;
            }
            if (EndDate == new DateTime()){
                mMyCommand.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = DBNull.Value;
            }
            else{
                mMyCommand.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = EndDate;
            }
            
            mMyCommand.Parameters.Add("@VRN", SqlDbType.VarChar, 10).Value = VRN;
            mMyCommand.Parameters.Add("@Make", SqlDbType.VarChar, 50).Value = Make;
            mMyCommand.Parameters.Add("@Model", SqlDbType.VarChar, 50).Value = Model;
            mMyCommand.Parameters.Add("@Colour", SqlDbType.VarChar, 50).Value = Colour;
            // Zero is sent as 0, not null, so a null engine size that was read and then added
            // again is stored as 0.
            mMyCommand.Parameters.Add("@EngineSize", SqlDbType.Int).Value = EngineSize;
            mMyCommand.Parameters.Add("@DefInsProvideAltVeh", SqlDbType.Char, 1).Value = DefInsProvideAltVeh;
            mMyCommand.Parameters.Add("@VehicleType", SqlDbType.VarChar, 50).Value = VehicleType;
            mMyCommand.Parameters.Add("@ContactName", SqlDbType.VarChar, 50).Value = ContactName;
            mMyCommand.Parameters.Add("@ContactPhone", SqlDbType.VarChar, 50).Value = ContactPhone;

            mMyCommand.Parameters.Add("@VehicleRepairWanted", SqlDbType.Bit).Value = VehicleRepairWanted;
            // These two string properties go to Char parameters of Size 1, so SqlClient sends at
            // most their first character.
            mMyCommand.Parameters.Add("@NoRepairWantedReason", SqlDbType.Char, 1).Value = NoRepairWantedReason;
            mMyCommand.Parameters.Add("@NoHireCarReason", SqlDbType.Char, 1).Value = NoHireCarReason;
            mMyCommand.Parameters.Add("@NoHireCarOtherComments", SqlDbType.VarChar, 500).Value = NoHireCarOtherComments;

            mMyCommand.CommandText = "uspAddCaseAltVeh";
            mMyCommand.CommandType = CommandType.StoredProcedure;

            try
            {
                mMyConnection.Open();

                // The affected-row count is ignored; only an exception tells the caller that
                // something failed.
                mMyCommand.ExecuteNonQuery();
            }
            catch
            {
                throw;
            }
            finally
            {
                mMyConnection.Close();
                mMyConnection.Dispose();
                mMyConnection = null;
                mMyCommand.Dispose();
                mMyCommand = null;
            }
        }

        /// <summary>
        /// Clears a case's vehicle details by calling the same procedure as Add. Only CaseID,
        /// AltVehRequired and AltVehProvided come from the struct, so those flags should hold the
        /// wanted values before the call. The struct's own properties are not changed.
        /// </summary>
        public void Remove(string pConn)
        {

            //Sql stuff
            SqlConnection mMyConnection = new SqlConnection(pConn);

            //Command
            SqlCommand mMyCommand = mMyConnection.CreateCommand();
            mMyCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;
            mMyCommand.Parameters.Add("@AltVehRequired", SqlDbType.Char, 1).Value = AltVehRequired;
            mMyCommand.Parameters.Add("@AltVehProvided", SqlDbType.Char, 1).Value = AltVehProvided;
            // From here on, every parameter is DBNull whatever the properties hold, including the
            // bit and int fields.
            mMyCommand.Parameters.Add("@HireOngoing", SqlDbType.Char, 1).Value = DBNull.Value;
            mMyCommand.Parameters.Add("@ProviderID", SqlDbType.VarChar, 10).Value = DBNull.Value;
            mMyCommand.Parameters.Add("ProviderContactID", SqlDbType.VarChar, 10).Value =DBNull.Value;
            mMyCommand.Parameters.Add("@ProviderRef", SqlDbType.VarChar, 50).Value = DBNull.Value;
            mMyCommand.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = DBNull.Value;
            mMyCommand.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = DBNull.Value;
            mMyCommand.Parameters.Add("@VRN", SqlDbType.VarChar, 10).Value = DBNull.Value;
            mMyCommand.Parameters.Add("@Make", SqlDbType.VarChar, 50).Value = DBNull.Value;
            mMyCommand.Parameters.Add("@Model", SqlDbType.VarChar, 50).Value = DBNull.Value;
            mMyCommand.Parameters.Add("@Colour", SqlDbType.VarChar, 50).Value = DBNull.Value;
            mMyCommand.Parameters.Add("@EngineSize", SqlDbType.Int).Value = DBNull.Value;
            mMyCommand.Parameters.Add("@DefInsProvideAltVeh", SqlDbType.Char, 1).Value = DBNull.Value;
            mMyCommand.Parameters.Add("@VehicleType", SqlDbType.VarChar, 50).Value = DBNull.Value;
            mMyCommand.Parameters.Add("@ContactName", SqlDbType.VarChar, 50).Value = DBNull.Value;
            mMyCommand.Parameters.Add("@ContactPhone", SqlDbType.VarChar, 50).Value = DBNull.Value;
            mMyCommand.Parameters.Add("@VehicleRepairWanted", SqlDbType.Bit).Value = DBNull.Value;
            mMyCommand.Parameters.Add("@NoRepairWantedReason", SqlDbType.Char, 1).Value = DBNull.Value;
            mMyCommand.Parameters.Add("@NoHireCarReason", SqlDbType.Char, 1).Value = DBNull.Value;
            mMyCommand.Parameters.Add("@NoHireCarOtherComments", SqlDbType.VarChar, 500).Value = DBNull.Value;
            // The procedure name is the same as in Add; only the parameter values differ.
            mMyCommand.CommandText = "uspAddCaseAltVeh";
            mMyCommand.CommandType = CommandType.StoredProcedure;

            try
            {
                mMyConnection.Open();

                mMyCommand.ExecuteNonQuery();
            }
            catch
            {
                throw;
            }
            finally
            {
                // Same cleanup as Read and Add: it runs whether or not ExecuteNonQuery throws.
                mMyConnection.Close();
                mMyConnection.Dispose();
                mMyConnection = null;
                mMyCommand.Dispose();
                mMyCommand = null;
            }
        }
    }
}
