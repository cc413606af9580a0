/*
 * Holds one accident record tied to a case and moves it to and from SQL Server through three
 * stored procedures. Add sends every field except ID to the insert procedure and stores the
 * identity it returns in ID. Update sends the same fields plus ID as @AccID. Read looks the record
 * up by CaseID and fills the fields from the result columns by position. Each method opens its own
 * connection from the supplied connection string and closes and disposes it in a finally block, so
 * no connection outlives a call.
 */
using System;
using System.Text;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
    /// <summary>
    /// Value type: assigning or passing an Accident copies all of its fields. A copy taken before
    /// Add or Read does not see the ID or column values those methods write, so call them on the
    /// variable that should receive the results.
    /// </summary>
    public struct Accident
    {
        public int ID { set; get; }
        /// <summary>
        /// Must be set before Read, which uses it as its only lookup parameter. Add and Update
        /// store it with the record.
        /// </summary>
        public int CaseID { set; get; }
        public string AccidentDetails { set; get; }
        /// <summary>
        /// Kept as free text, not a DateTime; Add and Update declare it as VarChar of 25
        /// characters.
        /// </summary>
        public string TimeOfAccident { set; get; }
        public string Location { set; get; }
        public string RoadName { set; get; }
        public string RoadType { set; get; }
        public string NearestTown { set; get; }
        /// <summary>
        /// Int16 to match the SmallInt parameters and the reader's GetInt16 call, so values must
        /// fit -32768 to 32767.
        /// </summary>
        public Int16 NoOfLanes { set; get; }
        public Int16 SpeedLimit { set; get; }
        public string Visability { set; get; }
        public string Lighting { set; get; }
        public string Weather { set; get; }
        /// <summary>
        /// One-character code sent as Char(1) and read back with Convert.ToChar, which needs the
        /// stored string to be exactly one character long; WalkingRunning, AccidentReported and
        /// WorkingLocation are handled the same way.
        /// </summary>
        public char SeatBeltsWorn { set; get; }
        public string Dimensions { set; get; }
        public string Construction { set; get; }
        public string SurfaceCondition { set; get; }
        public string HeadingTowards { set; get; }
        public char WalkingRunning { set; get; }
        /// <summary>
        /// Weather flags are independent, so several can be true at once. Each maps to its own Bit
        /// parameter and column, and Weather_Other is a separate text field of up to 100
        /// characters.
        /// </summary>
        public bool Weather_Sun { set; get; }
        public bool Weather_Rain { set; get; }
        public bool Weather_Snow { set; get; }
        public bool Weather_Ice { set; get; }
        public bool Weather_Fog { set; get; }
        public string Weather_Other { set; get; }
        /// <summary>
        /// Road flags follow the same pattern: one Bit per flag plus Road_Other text. Read resets
        /// any of these flags to false when its column is NULL.
        /// </summary>
        public bool Road_Dry { set; get; }
        public bool Road_Wet { set; get; }
        public bool Road_Snow { set; get; }
        public bool Road_Ice { set; get; }
        public bool Road_Mud { set; get; }
        public bool Road_Oil { set; get; }
        public string Road_Other { set; get; }
        public bool Circumstance_SideRoad { set; get; }
        public bool Circumstance_Rear { set; get; }
        public bool Circumstance_Parked { set; get; }
        public bool Circumstance_CarPark { set; get; }
        public bool Circumstance_Roundabout { set; get; }
        public bool Circumstance_ChangingLanes { set; get; }
        public bool Circumstance_Concertina { set; get; }
        public string Circumstance_Other { set; get; }
        public bool InvolvedBus { set; get; }

        /// <summary>
        /// Read turns a NULL here into false. The char and plain string fields after it keep their
        /// earlier values on NULL instead.
        /// </summary>
        public bool ReportedToPolice { set; get; }
        public char AccidentReported { set; get; }
        public string ReportedDateAndWhom { set; get; }
        public char WorkingLocation { set; get; }
        public string WorkingLocationOtherDetails { set; get; }
        public string PeriodOfExposure { set; get; }
        public bool EvidenceAvailable { set; get; }


        #region Accident Details
        public int Add(string pConn)
        {
            // The connection is built here but opened only inside try, so a failure in Open still
            // reaches the finally block and disposes it.
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand cmd = myConnection.CreateCommand();
            cmd.CommandText = "uspInsertAccident";
            cmd.CommandType = CommandType.StoredProcedure;

            // Parameter names must match the procedure's. For a stored procedure call they are
            // bound by name, so the order in which they are added does not matter.
            cmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = this.CaseID;
            // Size -1 makes this nvarchar(max): the details text has no length cap and keeps
            // Unicode. The other text fields are VarChar.
            cmd.Parameters.Add("@AccidentDetails", SqlDbType.NVarChar, -1).Value = this.AccidentDetails;
            // For input parameters SqlClient sends at most the declared Size. A 30-character value
            // here reaches the procedure as its first 25 characters.
            cmd.Parameters.Add("@TimeOfAccident", SqlDbType.VarChar, 25).Value = this.TimeOfAccident;
            cmd.Parameters.Add("@Location", SqlDbType.VarChar, 200).Value = this.Location;
            cmd.Parameters.Add("@RoadName", SqlDbType.VarChar, 50).Value = this.RoadName;
            cmd.Parameters.Add("@RoadType", SqlDbType.VarChar, 50).Value = this.RoadType;
            cmd.Parameters.Add("@NearestTown", SqlDbType.VarChar, 50).Value = this.NearestTown;
            cmd.Parameters.Add("@NoOfLanes", SqlDbType.SmallInt).Value = this.NoOfLanes;
            cmd.Parameters.Add("@SpeedLimit", SqlDbType.SmallInt).Value = this.SpeedLimit;
            cmd.Parameters.Add("@Visability", SqlDbType.VarChar, 50).Value = this.Visability;
            cmd.Parameters.Add("@Lighting", SqlDbType.VarChar, 50).Value = this.Lighting;
            cmd.Parameters.Add("@Weather", SqlDbType.VarChar, 50).Value = this.Weather;
            cmd.Parameters.Add("@Dimensions", SqlDbType.VarChar, 200).Value = this.Dimensions;
            cmd.Parameters.Add("@Construction", SqlDbType.VarChar, 200).Value = this.Construction;
            cmd.Parameters.Add("@SurfaceCondition", SqlDbType.VarChar, 50).Value = this.SurfaceCondition;
            cmd.Parameters.Add("@HeadingTowards", SqlDbType.VarChar, 50).Value = this.HeadingTowards;
            cmd.Parameters.Add("@WalkingRunning", SqlDbType.Char, 1).Value = this.WalkingRunning;
            cmd.Parameters.Add("@SeatBeltsWorn", SqlDbType.Char, 1).Value = this.SeatBeltsWorn;
            // bool maps to Bit: true is sent as 1 and false as 0.
            cmd.Parameters.Add("@Weather_Sun", SqlDbType.Bit).Value = this.Weather_Sun;
            cmd.Parameters.Add("@Weather_Rain", SqlDbType.Bit).Value = this.Weather_Rain;
            cmd.Parameters.Add("@Weather_Snow", SqlDbType.Bit).Value = this.Weather_Snow;
            cmd.Parameters.Add("@Weather_Ice", SqlDbType.Bit).Value = this.Weather_Ice;
            cmd.Parameters.Add("@Weather_Fog", SqlDbType.Bit).Value = this.Weather_Fog;
            cmd.Parameters.Add("@Weather_Other", SqlDbType.VarChar, 100).Value = this.Weather_Other;
            cmd.Parameters.Add("@Road_Dry", SqlDbType.Bit).Value = this.Road_Dry;
            cmd.Parameters.Add("@Road_Wet", SqlDbType.Bit).Value = this.Road_Wet;
            cmd.Parameters.Add("@Road_Snow", SqlDbType.Bit).Value = this.Road_Snow;
            cmd.Parameters.Add("@Road_Ice", SqlDbType.Bit).Value = this.Road_Ice;
            cmd.Parameters.Add("@Road_Mud", SqlDbType.Bit).Value = this.Road_Mud;
            cmd.Parameters.Add("@Road_Oil", SqlDbType.Bit).Value = this.Road_Oil;
            cmd.Parameters.Add("@Road_Other", SqlDbType.VarChar, 100).Value = this.Road_Other;
            cmd.Parameters.Add("@Circumstance_SideRoad", SqlDbType.Bit).Value = this.Circumstance_SideRoad;
            cmd.Parameters.Add("@Circumstance_Rear", SqlDbType.Bit).Value = this.Circumstance_Rear;
            cmd.Parameters.Add("@Circumstance_Parked", SqlDbType.Bit).Value = this.Circumstance_Parked;

            cmd.Parameters.Add("@Circumstance_Carpark", SqlDbType.Bit).Value = this.Circumstance_CarPark;
            cmd.Parameters.Add("@Circumstance_Roundabout", SqlDbType.Bit).Value = this.Circumstance_Roundabout;
            cmd.Parameters.Add("@Circumstance_ChangingLanes", SqlDbType.Bit).Value = this.Circumstance_ChangingLanes;
            cmd.Parameters.Add("@Circumstance_Concertina", SqlDbType.Bit).Value = this.Circumstance_Concertina;

            cmd.Parameters.Add("@Circumstance_Other", SqlDbType.VarChar, 100).Value = this.Circumstance_Other;
            cmd.Parameters.Add("@InvolvedBus", SqlDbType.Bit).Value = this.InvolvedBus;
            cmd.Parameters.Add("@ReportedToPolice", SqlDbType.Bit).Value = this.ReportedToPolice;
            cmd.Parameters.Add("@AccidentReported", SqlDbType.Char,1).Value = this.AccidentReported;
            cmd.Parameters.Add("@ReportedDateAndWhom", SqlDbType.VarChar, 250).Value = this.ReportedDateAndWhom;
            cmd.Parameters.Add("@WorkingLocation", SqlDbType.Char, 1).Value = this.WorkingLocation;
            cmd.Parameters.Add("@WorkingLocationOtherDetails", SqlDbType.VarChar, 250).Value = this.WorkingLocationOtherDetails;
            cmd.Parameters.Add("@PeriodOfExposure", SqlDbType.VarChar, 500).Value = this.PeriodOfExposure;
            cmd.Parameters.Add("@EvidenceAvailable", SqlDbType.Bit).Value = this.EvidenceAvailable;

            // Output-only parameter that the procedure fills with the new row's identity; its
            // value can be read once execution completes.
            SqlParameter param = cmd.Parameters.Add("@Identity", SqlDbType.Int);
            param.Direction = ParameterDirection.Output;

            try
            {
                myConnection.Open();
                // ExecuteNonQuery is enough because the result arrives through the output
                // parameter, not a result set.
                cmd.ExecuteNonQuery();
                // Convert.ToInt32 unboxes the output value. If the procedure left it NULL, DBNull
                // cannot be converted, and the catch below runs.
                ID = Convert.ToInt32(cmd.Parameters["@Identity"].Value);
            }
            catch
            {
                // Resets ID before rethrowing so a failed insert leaves this instance with ID 0. A
                // bare throw keeps the original stack trace.
                ID = 0;
                throw;
            }
            finally
            {
                // Runs on success and failure alike, disposing the connection before the command.
                myConnection.Close();
                myConnection.Dispose();
                myConnection = null;
                cmd.Dispose();
                cmd = null;
            }

            // Returns the same value just stored in ID.
            return ID;
        }

        public int Update(string pConn)
        {
            SqlConnection myConnection = new SqlConnection(pConn);
            int iRet = 0;
            SqlCommand cmd = myConnection.CreateCommand();
            cmd.CommandText = "uspUpdateAccident";
            cmd.CommandType = CommandType.StoredProcedure;
            // ID must already hold a saved key, from Add or Read; with ID still 0 the procedure
            // receives 0 as the key.
            cmd.Parameters.Add("@AccID", SqlDbType.Int).Value = this.ID;
            cmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = this.CaseID;
            cmd.Parameters.Add("@AccidentDetails", SqlDbType.NVarChar, -1).Value = this.AccidentDetails;
            cmd.Parameters.Add("@TimeOfAccident", SqlDbType.VarChar, 25).Value = this.TimeOfAccident;
            cmd.Parameters.Add("@Location", SqlDbType.VarChar, 200).Value = this.Location;
            cmd.Parameters.Add("@RoadName", SqlDbType.VarChar, 50).Value = this.RoadName;
            cmd.Parameters.Add("@RoadType", SqlDbType.VarChar, 50).Value = this.RoadType;
            cmd.Parameters.Add("@NearestTown", SqlDbType.VarChar, 50).Value = this.NearestTown;
            cmd.Parameters.Add("@NoOfLanes", SqlDbType.SmallInt).Value = this.NoOfLanes;
            cmd.Parameters.Add("@SpeedLimit", SqlDbType.SmallInt).Value = this.SpeedLimit;
            cmd.Parameters.Add("@Visability", SqlDbType.VarChar, 50).Value = this.Visability;
            cmd.Parameters.Add("@Lighting", SqlDbType.VarChar, 50).Value = this.Lighting;
            cmd.Parameters.Add("@Weather", SqlDbType.VarChar, 50).Value = this.Weather;
            cmd.Parameters.Add("@Dimensions", SqlDbType.VarChar, 200).Value = this.Dimensions;
            cmd.Parameters.Add("@Construction", SqlDbType.VarChar, 200).Value = this.Construction;
            cmd.Parameters.Add("@SurfaceCondition", SqlDbType.VarChar, 50).Value = this.SurfaceCondition;
            cmd.Parameters.Add("@HeadingTowards", SqlDbType.VarChar, 50).Value = this.HeadingTowards;
            cmd.Parameters.Add("@WalkingRunning", SqlDbType.Char, 1).Value = this.WalkingRunning;
            cmd.Parameters.Add("@SeatBeltsWorn", SqlDbType.Char, 1).Value = this.SeatBeltsWorn;
            cmd.Parameters.Add("@Weather_Sun", SqlDbType.Bit).Value = this.Weather_Sun;
            cmd.Parameters.Add("@Weather_Rain", SqlDbType.Bit).Value = this.Weather_Rain;
            cmd.Parameters.Add("@Weather_Snow", SqlDbType.Bit).Value = this.Weather_Snow;
            cmd.Parameters.Add("@Weather_Ice", SqlDbType.Bit).Value = this.Weather_Ice;
            cmd.Parameters.Add("@Weather_Fog", SqlDbType.Bit).Value = this.Weather_Fog;
            cmd.Parameters.Add("@Weather_Other", SqlDbType.VarChar, 100).Value = this.Weather_Other;
            cmd.Parameters.Add("@Road_Dry", SqlDbType.Bit).Value = this.Road_Dry;
            cmd.Parameters.Add("@Road_Wet", SqlDbType.Bit).Value = this.Road_Wet;
            cmd.Parameters.Add("@Road_Snow", SqlDbType.Bit).Value = this.Road_Snow;
            cmd.Parameters.Add("@Road_Ice", SqlDbType.Bit).Value = this.Road_Ice;
            cmd.Parameters.Add("@Road_Mud", SqlDbType.Bit).Value = this.Road_Mud;
            cmd.Parameters.Add("@Road_Oil", SqlDbType.Bit).Value = this.Road_Oil;
            cmd.Parameters.Add("@Road_Other", SqlDbType.VarChar, 100).Value = this.Road_Other;
            cmd.Parameters.Add("@Circumstance_SideRoad", SqlDbType.Bit).Value = this.Circumstance_SideRoad;
            cmd.Parameters.Add("@Circumstance_Rear", SqlDbType.Bit).Value = this.Circumstance_Rear;
            cmd.Parameters.Add("@Circumstance_Parked", SqlDbType.Bit).Value = this.Circumstance_Parked;

            cmd.Parameters.Add("@Circumstance_Carpark", SqlDbType.Bit).Value = this.Circumstance_CarPark;
            cmd.Parameters.Add("@Circumstance_Roundabout", SqlDbType.Bit).Value = this.Circumstance_Roundabout;
            cmd.Parameters.Add("@Circumstance_ChangingLanes", SqlDbType.Bit).Value = this.Circumstance_ChangingLanes;
            cmd.Parameters.Add("@Circumstance_Concertina", SqlDbType.Bit).Value = this.Circumstance_Concertina;

            cmd.Parameters.Add("@Circumstance_Other", SqlDbType.VarChar, 100).Value = this.Circumstance_Other;
            cmd.Parameters.Add("@InvolvedBus", SqlDbType.Bit).Value = this.InvolvedBus;
            cmd.Parameters.Add("@ReportedToPolice", SqlDbType.Bit).Value = this.ReportedToPolice;
            cmd.Parameters.Add("@AccidentReported", SqlDbType.Char, 1).Value = this.AccidentReported;
            cmd.Parameters.Add("@ReportedDateAndWhom", SqlDbType.VarChar, 250).Value = this.ReportedDateAndWhom;
            cmd.Parameters.Add("@WorkingLocation", SqlDbType.Char, 1).Value = this.WorkingLocation;
            cmd.Parameters.Add("@WorkingLocationOtherDetails", SqlDbType.VarChar, 250).Value = this.WorkingLocationOtherDetails;
            cmd.Parameters.Add("@PeriodOfExposure", SqlDbType.VarChar, 500).Value = this.PeriodOfExposure;
            cmd.Parameters.Add("@EvidenceAvailable", SqlDbType.Bit).Value = this.EvidenceAvailable;
            try
            {
                myConnection.Open();
                // Row count as reported by the statements inside the procedure.
                iRet = cmd.ExecuteNonQuery();
            }
            catch
            {
                iRet = -1;
                throw;
            }
            finally
            {
                myConnection.Close();
                myConnection.Dispose();
                myConnection = null;
                cmd.Dispose();
                cmd = null;
            }
            return iRet;
        }

        /// <summary>
        /// Loads the accident for the current CaseID through uspRetrieveAccident, copying result
        /// columns 0 to 47 into this instance by ordinal position. Every row is processed in turn,
        /// so if the procedure returns several rows the last one's values remain; with no rows
        /// nothing changes. Columns must arrive in exactly the order read below: a shifted column
        /// is read with the wrong getter, so it either throws or lands in the wrong field.
        /// </summary>
        public void Read(string pConn)
        {
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand cmd = myConnection.CreateCommand();
            cmd.CommandText = "uspRetrieveAccident";
            cmd.CommandType = CommandType.StoredProcedure;
            // CaseID is the only input. It is also overwritten from column 1 of each row read.
            cmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = this.CaseID;
            try
            {
                myConnection.Open();
                // The reader uses the open connection and is closed after the loop, before the
                // finally block closes the connection.
                SqlDataReader myReader = cmd.ExecuteReader();
                while (myReader.Read())
                {
                    // Columns 0 to 18 are assigned only when not NULL, so on a NULL the field
                    // keeps whatever value it held before Read.
                    if (!myReader.IsDBNull(0))
                    {
                        // Taking ID from column 0 gives the instance the key that Update later
                        // sends as @AccID.
                        this.ID = myReader.GetInt32(0);
                    }
                    if (!myReader.IsDBNull(1))
                    {
                        this.CaseID = myReader.GetInt32(1);
                    }
                    if (!myReader.IsDBNull(2))
                    {
                        this.AccidentDetails = myReader.GetString(2);
                    }
                    if (!myReader.IsDBNull(3))
                    {
                        this.TimeOfAccident = myReader.GetString(3);
                    }
                    if (!myReader.IsDBNull(4))
                    {
                        this.Location = myReader.GetString(4);
                    }
                    if (!myReader.IsDBNull(5))
                    {
                        this.RoadName = myReader.GetString(5);
                    }
                    if (!myReader.IsDBNull(6))
                    {
                        this.RoadType = myReader.GetString(6);
                    }
                    if (!myReader.IsDBNull(7))
                    {
                        this.NearestTown = myReader.GetString(7);
                    }
                    if (!myReader.IsDBNull(8))
                    {
                        // GetInt16 does no conversion, so the column must be a smallint; an int
                        // column would throw InvalidCastException.
                        this.NoOfLanes = myReader.GetInt16(8);
                    }
                    if (!myReader.IsDBNull(9))
                    {
                        this.SpeedLimit = myReader.GetInt16(9);
                    }
                    if (!myReader.IsDBNull(10))
                    {
                        this.Visability = myReader.GetString(10);
                    }
                    if (!myReader.IsDBNull(11))
                    {
                        this.Lighting = myReader.GetString(11);
                    }
                    if (!myReader.IsDBNull(12))
                    {
                        this.Weather = myReader.GetString(12);
                    }
                    if (!myReader.IsDBNull(13))
                    {
                        // The Char(1) column is read as a string and narrowed to a char.
                        // Convert.ToChar throws if that string is not exactly one character.
                        this.SeatBeltsWorn = Convert.ToChar(myReader.GetString(13));
                    }
                    if (!myReader.IsDBNull(14))
                    {
                        this.Dimensions = myReader.GetString(14);
                    }
                    if (!myReader.IsDBNull(15))
                    {
                        this.Construction = myReader.GetString(15);
                    }
                    if (!myReader.IsDBNull(16))
                    {
                        this.SurfaceCondition = myReader.GetString(16);
                    }
                    if (!myReader.IsDBNull(17))
                    {
                        this.HeadingTowards = myReader.GetString(17);
                    }
                    if (!myReader.IsDBNull(18))
                    {
                        this.WalkingRunning = Convert.ToChar(myReader.GetString(18));
                    }
                    // From column 19 to 41 every field has an else branch: a NULL flag becomes
                    // false and a NULL Other text becomes null. These values therefore never carry
                    // over from before the call.
                    if (!myReader.IsDBNull(19))
                    {
                        this.Weather_Sun = myReader.GetBoolean(19);
                    }
                    else
                    {
                        this.Weather_Sun = false;
                    }
                    if (!myReader.IsDBNull(20))
                    {
                        this.Weather_Rain = myReader.GetBoolean(20);
                    }
                    else
                    {
                        this.Weather_Rain = false;
                    }
                    if (!myReader.IsDBNull(21))
                    {
                        this.Weather_Snow = myReader.GetBoolean(21);
                    }
                    else
                    {
                        this.Weather_Snow = false;
                    }
                    if (!myReader.IsDBNull(22))
                    {
                        this.Weather_Ice = myReader.GetBoolean(22);
                    }
                    else
                    {
                        this.Weather_Ice = false;
                    }
                    if (!myReader.IsDBNull(23))
                    {
                        this.Weather_Fog = myReader.GetBoolean(23);
                    }
                    else
                    {
                        this.Weather_Fog = false;
                    }
                    if (!myReader.IsDBNull(24))
                    {
                        this.Weather_Other = myReader.GetString(24);
                    }
                    else
                    {
                        this.Weather_Other = null;
                    }

                    if (!myReader.IsDBNull(25))
                    {
                        this.Road_Dry = myReader.GetBoolean(25);
                    }
                    else
                    {
                        this.Road_Dry = false;
                    }
                    if (!myReader.IsDBNull(26))
                    {
                        this.Road_Wet = myReader.GetBoolean(26);
                    }
                    else
                    {
                        this.Road_Wet = false;
                    }
                    if (!myReader.IsDBNull(27))
                    {
                        this.Road_Snow = myReader.GetBoolean(27);
                    }
                    else
                    {
                        this.Road_Snow = false;
                    }
                    if (!myReader.IsDBNull(28))
                    {
                        this.Road_Ice = myReader.GetBoolean(28);
                    }
                    else
                    {
                        this.Road_Ice = false;
                    }
                    if (!myReader.IsDBNull(29))
                    {
                        this.Road_Mud = myReader.GetBoolean(29);
                    }
                    else
                    {
                        this.Road_Mud = false;
                    }
                    if (!myReader.IsDBNull(30))
                    {
                        this.Road_Oil = myReader.GetBoolean(30);
                    }
                    else
                    {
                        this.Road_Oil = false;
                    }
                    if (!myReader.IsDBNull(31))
                    {
                        this.Road_Other = myReader.GetString(31);
                    }
                    else
                    {
                        this.Road_Other = null;
                    }
                    if (!myReader.IsDBNull(32))
                    {
                        this.Circumstance_SideRoad = myReader.GetBoolean(32);
                    }
                    else
                    {
                        this.Circumstance_SideRoad = false;
                    }

                    if (!myReader.IsDBNull(33))
                    {
                        this.Circumstance_Rear = myReader.GetBoolean(33);
                    }
                    else
                    {
                        this.Circumstance_Rear = false;
                    }
                    if (!myReader.IsDBNull(34))
                    {
                        this.Circumstance_Parked = myReader.GetBoolean(34);
                    }
                    else
                    {
                        this.Circumstance_Parked = false;
                    }
                    if (!myReader.IsDBNull(35))
                    {
                        this.Circumstance_CarPark = myReader.GetBoolean(35);
                    }
                    else
                    {
                        this.Circumstance_CarPark = false;
                    }
                    if (!myReader.IsDBNull(36))
                    {
                        this.Circumstance_Roundabout = myReader.GetBoolean(36);
                    }
                    else
                    {
                        this.Circumstance_Roundabout = false;
                    }
                    if (!myReader.IsDBNull(37))
                    {
                        this.Circumstance_ChangingLanes = myReader.GetBoolean(37);
                    }
                    else
                    {
                        this.Circumstance_ChangingLanes = false;
                    }

                    if (!myReader.IsDBNull(38))
                    {
                        this.Circumstance_Concertina = myReader.GetBoolean(38);
                    }
                    else
                    {
                        this.Circumstance_Concertina = false;
                    }
                    if (!myReader.IsDBNull(39))
                    {
                        this.Circumstance_Other = myReader.GetString(39);
                    }
                    else
                    {
                        this.Circumstance_Other = null;
                    }

                    if (!myReader.IsDBNull(40))
                    {
                        this.InvolvedBus = myReader.GetBoolean(40);
                    }
                    else
                    {
                        this.InvolvedBus = false;
                    }
                    if (!myReader.IsDBNull(41))
                    {
                        this.ReportedToPolice = myReader.GetBoolean(41);
                    }
                    else
                    {
                        this.ReportedToPolice = false;
                    }
                    // Columns 42 to 46 go back to the keep-on-NULL rule: AccidentReported,
                    // ReportedDateAndWhom, WorkingLocation, WorkingLocationOtherDetails and
                    // PeriodOfExposure are left unchanged when NULL.
                    if (!myReader.IsDBNull(42))
                    {
                        this.AccidentReported = Convert.ToChar(myReader.GetString(42));
                    }
                    if (!myReader.IsDBNull(43))
                    {
                        this.ReportedDateAndWhom = myReader.GetString(43);
                    }

                    if (!myReader.IsDBNull(44))
                    {
                        this.WorkingLocation = Convert.ToChar(myReader.GetString(44));
                    }
                    if (!myReader.IsDBNull(45))
                    {
                        this.WorkingLocationOtherDetails = myReader.GetString(45);
                    }
                    if (!myReader.IsDBNull(46))
                    {
                        this.PeriodOfExposure = myReader.GetString(46);
                    }
                    if (!myReader.IsDBNull(47))
                    {
                        // Column 47, the last one read, is reset to false on NULL like the other
                        // flags.
                        this.EvidenceAvailable = myReader.GetBoolean(47);
                    }
                    else
                    {
                        this.EvidenceAvailable = false;
                    }
                }
                myReader.Close();
            }
            catch
            {
                throw;
            }
            finally
            {
                // Same cleanup order as Add and Update: close and dispose the connection, then
                // dispose the command.
                myConnection.Close();
                myConnection.Dispose();
                myConnection = null;
                cmd.Dispose();
                cmd = null;
            }
        }
        #endregion
    }
}
