/*
 * Stores parameter records keyed by Code, ID and SubID, each holding optional char, int, real,
 * text and date-range values, and reads, saves and deletes them through stored procedures. A
 * lookup either queries the database or filters a list that the caller keeps as a cache. Update
 * and delete write to the database first and then, if asked, apply the same change to that list
 * and return it. In GetParameters, GetParmRecord and UpdateParmRecord, a Code of 0 or a null ID or
 * SubID means that key is unspecified: it is sent as DBNull and left out of list filters.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
    /// <summary>
    /// Parm is a struct, so GetParmRecord and UpdateParmRecord write into the variable they are
    /// called on. Storing a Parm in a list stores a copy, so later changes to the variable do not
    /// reach the list.
    /// </summary>
    public struct Parm
    {
        public int Code;
        public string ID;
        public string SubID;
        public string CharValue;
        public int? IntValue;
        public float? RealValue;
        public string TextValue;
        public int? DateRange;
        public DateTime LastUpdatedTime;
        public string LastUpdatedUser;

        /// <summary>
        /// Produces the same state as default(Parm). Clearing the keys matters before reusing a
        /// variable for a search, since any non-zero Code or non-null ID or SubID left over would
        /// narrow the next lookup.
        /// </summary>
        public void Initialise()
        {
            Code = 0;
            ID = null;
            SubID = null;
            CharValue = null;
            TextValue = null;
            IntValue = null;
            RealValue = null;
            DateRange = null;
            LastUpdatedTime = new DateTime();
            LastUpdatedUser = null;
        }

        /// <summary>
        /// <para>
        /// This method retrieves one or more parameters from either a List of Parameters or the
        /// database itself.  Parameters can be obtained by Code, ID or SubID so the List is filtered
        /// based on the values provided in the Parm Object.  If a Code, ID or SubID is not provided
        /// in the Parm Object then this is not used in the filter.
        /// </para>
        /// 
        /// <para>Note that this method presumes that the List provided is sorted by Code then ID then SubID</para>
        /// </summary>
        /// <param name="pParameterList">A List of Parameters</param>
        /// <param name="pReadFromDatabase">If True then read Parameters from the database</param>
        /// <returns>A List of parameters</returns>
        public List<Parm> GetParameters(string pConn, List<Parm> pParameterList, bool pReadFromDatabase)
        {
            List<Parm> rList = new List<Parm>();

            if (pReadFromDatabase)
            {
                SqlConnection conn = new SqlConnection(pConn);
                conn.Open();
                SqlCommand readParameter = conn.CreateCommand();
                readParameter.CommandText = "uspRetrieveParameters";
                readParameter.CommandType = CommandType.StoredProcedure;
                // Unspecified keys are sent as DBNull and specified ones as given; for example,
                // Code 5 with ID and SubID null sends 5, DBNull, DBNull.
                if (this.Code == 0) readParameter.Parameters.Add("@ParameterCode", SqlDbType.Int).Value = DBNull.Value; else readParameter.Parameters.Add("@ParameterCode", SqlDbType.Int).Value = this.Code;
                if (this.ID == null) readParameter.Parameters.Add("@ParameterID", SqlDbType.NVarChar, 50).Value = DBNull.Value; else readParameter.Parameters.Add("@ParameterID", SqlDbType.NVarChar, 50).Value = this.ID;
                if (this.SubID == null) readParameter.Parameters.Add("@ParameterSubID", SqlDbType.NVarChar, 50).Value = DBNull.Value; else readParameter.Parameters.Add("@ParameterSubID", SqlDbType.NVarChar, 50).Value = this.SubID;

                try
                {
                    SqlDataReader readData = readParameter.ExecuteReader();
                    while (readData.Read())
                    {
                        Parm readParm = new Parm();
                        // The record starts with the requested Code so that a row whose code
                        // column is NULL still carries it; column 0 replaces it when present.
                        readParm.Code = this.Code;
                        if (!readData.IsDBNull(0)) readParm.Code = readData.GetInt32(0);
                        if (!readData.IsDBNull(1)) readParm.ID = readData.GetString(1);
                        if (!readData.IsDBNull(2)) readParm.SubID = readData.GetString(2);
                        // Columns 6 and 7 are not read, so LastUpdatedTime and LastUpdatedUser
                        // stay at their defaults in every returned record.
                        if (!readData.IsDBNull(3)) readParm.CharValue = readData.GetString(3);
                        if (!readData.IsDBNull(4)) readParm.IntValue = readData.GetInt32(4);
                        // GetFloat reads a SQL real column; a column of another type, such as
                        // float, throws InvalidCastException.
                        if (!readData.IsDBNull(5)) readParm.RealValue = readData.GetFloat(5);
                        if (!readData.IsDBNull(8)) readParm.TextValue = readData.GetString(8);
                        if (!readData.IsDBNull(9)) readParm.DateRange = readData.GetInt32(9);
                        rList.Add(readParm);
                    }
                    readData.Close();
                }
                catch
                {
                    throw;
                }
                finally
                {
                    conn.Close();
                    conn.Dispose();
                    conn = null;
                    readParameter.Dispose();
                    readParameter = null;
                }
            }

            else
            {
                // Get a subset from the Supplied List                
                if (Code == 0)
                    rList = pParameterList;

                else if (ID == null)
                {
                    // Code is always matched, and ID and SubID only when they are non-null. For
                    // example, Code 5 with ID null and SubID "A" returns every entry with Code 5
                    // and SubID "A", whatever its ID. Where keeps the list's order and builds a
                    // new list.
                    if (SubID == null)
                    {
                        // The fields are copied to locals because a lambda inside a struct's
                        // instance method cannot capture this.
                        int searchCode = this.Code;
                        rList = pParameterList.Where(p => p.Code == searchCode).ToList();
                    }
                    else
                    {
                        int searchCode = this.Code;
                        string searchSubID = this.SubID;
                        rList = pParameterList.Where(p => p.Code == searchCode && p.SubID == searchSubID).ToList();
                    }
                }
                else
                {
                    if (SubID == null)
                    {
                        int searchCode = this.Code;
                        string searchID = this.ID;
                        rList = pParameterList.Where(p => p.Code == searchCode && p.ID == searchID).ToList();
                    }
                    else
                    {
                        int searchCode = this.Code;
                        string searchID = this.ID;
                        string searchSubID = this.SubID;
                        rList = pParameterList.Where(p => p.Code == searchCode && p.ID == searchID && p.SubID == searchSubID).ToList();
                    }
                }
            }

            // When Code is 0 and no database read was requested, the result is pParameterList
            // itself, unfiltered even if ID or SubID is set, so changing the result changes the
            // caller's cache.
            return rList;
        }

        /// <summary>
        /// Works like the database path of GetParameters but calls uspGetDynamicLookupList and
        /// always sends Code as given, so 0 is sent as 0 rather than DBNull. Column 0 is not read,
        /// and every returned record carries the requested Code.
        /// </summary>
        public List<Parm> GetDynamicLookupList(string pConn)
        {
            List<Parm> rList = new List<Parm>();

            SqlConnection conn = new SqlConnection(pConn);
            conn.Open();
            SqlCommand readParameter = conn.CreateCommand();
            readParameter.CommandText = "uspGetDynamicLookupList";
            readParameter.CommandType = CommandType.StoredProcedure;
            readParameter.Parameters.Add("@ParameterCode", SqlDbType.Int).Value = this.Code;

            try
            {
                SqlDataReader readData = readParameter.ExecuteReader();
                while (readData.Read())
                {
                    Parm readParm = new Parm();
                    readParm.Code = this.Code;
                    if (!readData.IsDBNull(1)) readParm.ID = readData.GetString(1);
                    if (!readData.IsDBNull(2)) readParm.SubID = readData.GetString(2);
                    if (!readData.IsDBNull(3)) readParm.CharValue = readData.GetString(3);
                    if (!readData.IsDBNull(4)) readParm.IntValue = readData.GetInt32(4);
                    if (!readData.IsDBNull(5)) readParm.RealValue = readData.GetFloat(5);
                    if (!readData.IsDBNull(8)) readParm.TextValue = readData.GetString(8);
                    if (!readData.IsDBNull(9)) readParm.DateRange = readData.GetInt32(9);
                    rList.Add(readParm);
                }
                readData.Close();
            }
            catch
            {
                throw;
            }
            finally
            {
                conn.Close();
                conn.Dispose();
                conn = null;
                readParameter.Dispose();
                readParameter = null;
            }

            return rList;
        }

        /// <summary>
        /// Obtains the Parameter Record from a cached list or from the database.
        /// </summary>
        /// <param name="pConn">Database Connection string</param>
        /// <param name="pParameterList">List of cached Parameters</param>
        /// <param name="pReadFromDatabase">Read from database or cached store</param>
        public void GetParmRecord(string pConn, List<Parm> pParameterList, bool pReadFromDatabase)
        {
            // In order to reduce network traffic and data server load it is sometimes
            // expedient to pre-load a table and re-use the cached content.  However for
            // data such as Users it is important that the changes are read directly from
            // the datastore for integrity.
            //
            // In most cases the object is passed in with the Parameter Code value.  However 
            // in this method we will compare not just on Code but on all of the current values
            // in the object.  The search will only pull out those Parameters that have not
            // yet been specified in the object.

            if (pReadFromDatabase)
            {
                // Each returned row is copied into this record in turn, so the last row wins. A
                // NULL column leaves whatever the field already held, from the search values or an
                // earlier row; for example, a CharValue set before the call survives a NULL char
                // column. If no rows come back, the record is unchanged.
                SqlConnection conn = new SqlConnection(pConn);
                conn.Open();
                SqlCommand readParameter = conn.CreateCommand();
                readParameter.CommandText = "uspRetrieveParameters";
                readParameter.CommandType = CommandType.StoredProcedure;
                if (Code == 0) readParameter.Parameters.Add("@ParameterCode", SqlDbType.Int).Value = DBNull.Value; else readParameter.Parameters.Add("@ParameterCode", SqlDbType.Int).Value = Code;
                if (ID == null) readParameter.Parameters.Add("@ParameterID", SqlDbType.NVarChar, 50).Value = DBNull.Value; else readParameter.Parameters.Add("@ParameterID", SqlDbType.NVarChar, 50).Value = ID;
                if (SubID == null) readParameter.Parameters.Add("@ParameterSubID", SqlDbType.NVarChar, 50).Value = DBNull.Value; else readParameter.Parameters.Add("@ParameterSubID", SqlDbType.NVarChar, 50).Value = SubID;

                try
                {
                    SqlDataReader readData = readParameter.ExecuteReader();
                    while (readData.Read())
                    {
                        if (!readData.IsDBNull(0)) Code = readData.GetInt32(0);
                        if (!readData.IsDBNull(1)) ID = readData.GetString(1);
                        if (!readData.IsDBNull(2)) SubID = readData.GetString(2);
                        if (!readData.IsDBNull(3)) CharValue = readData.GetString(3);
                        if (!readData.IsDBNull(4)) IntValue = readData.GetInt32(4);
                        if (!readData.IsDBNull(5)) RealValue = readData.GetFloat(5);
                        if (!readData.IsDBNull(8)) TextValue = readData.GetString(8);
                        if (!readData.IsDBNull(9)) DateRange = readData.GetInt32(9);
                    }
                    readData.Close();
                }
                catch
                {
                    throw;
                }
                finally
                {
                    conn.Close();
                    conn.Dispose();
                    conn = null;
                    readParameter.Dispose();
                    readParameter = null;
                }
            }
            else
            {
                // With Code 0 the candidates are the whole cached list, so the first cached entry
                // is taken whatever ID or SubID hold. A null list throws ArgumentNullException
                // from Where when Code is set, and NullReferenceException from Count when Code is
                // 0.
                List<Parm> rList = new List<Parm>();

                // pull a sublist out that matches part of our search to 
                // find on code.
                if (Code == 0)
                    rList = pParameterList;

                else if (ID == null)
                {
                    if (SubID == null)
                    {
                        int searchCode = this.Code;
                        rList = pParameterList.Where(p => p.Code == searchCode).ToList();
                    }
                    else
                    {
                        int searchCode = this.Code;
                        string searchSubID = this.SubID;
                        rList = pParameterList.Where(p => p.Code == searchCode && p.SubID == searchSubID).ToList();
                    }
                }
                else
                {
                    if (SubID == null)
                    {
                        int searchCode = this.Code;
                        string searchID = this.ID;
                        rList = pParameterList.Where(p => p.Code == searchCode && p.ID == searchID).ToList();
                    }
                    else
                    {
                        int searchCode = this.Code;
                        string searchID = this.ID;
                        string searchSubID = this.SubID;
                        rList = pParameterList.Where(p => p.Code == searchCode && p.ID == searchID && p.SubID == searchSubID).ToList();
                    }
                }

                // Only the first match is copied, and no match leaves the record as it was.
                // Example: searching the cache [(5, "X", "A"), (5, "Y", "B")] with Code 5 and null
                // ID and SubID fills ID "X", SubID "A" and that entry's values.
                if (rList.Count > 0)
                {
                    Code = rList[0].Code;
                    ID = rList[0].ID;
                    SubID = rList[0].SubID;
                    CharValue = rList[0].CharValue;
                    IntValue = rList[0].IntValue;
                    RealValue = rList[0].RealValue;
                    TextValue = rList[0].TextValue;
                    // LastUpdatedTime and LastUpdatedUser are not copied from the cached entry.
                    DateRange = rList[0].DateRange;
                }
            }
        }

        public List<Parm> UpdateParmRecord(string pConn, List<Parm> pParameterList, string pUserId, bool pUpdateCache)
        {
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();

            // Update the Parameter in the database
            cmd.CommandText = "uspUpdateParameter";
            cmd.CommandType = CommandType.StoredProcedure;
            if (Code == 0) cmd.Parameters.Add("@Code", SqlDbType.Int).Value = DBNull.Value; else cmd.Parameters.Add("@Code", SqlDbType.Int).Value = Code;
            if (ID == null) cmd.Parameters.Add("@ID", SqlDbType.NVarChar, 50).Value = DBNull.Value; else cmd.Parameters.Add("@ID", SqlDbType.NVarChar, 50).Value = ID;
            if (SubID == null) cmd.Parameters.Add("@SubID", SqlDbType.NVarChar, 50).Value = DBNull.Value; else cmd.Parameters.Add("@SubID", SqlDbType.NVarChar, 50).Value = SubID;
            if (CharValue == null) cmd.Parameters.Add("@Char", SqlDbType.NVarChar, 255).Value = DBNull.Value; else cmd.Parameters.Add("@Char", SqlDbType.NVarChar, 255).Value = CharValue;
            if (IntValue == null) cmd.Parameters.Add("@Int", SqlDbType.Int).Value = DBNull.Value; else cmd.Parameters.Add("@Int", SqlDbType.Int).Value = IntValue;
            if (RealValue == null) cmd.Parameters.Add("@Real", SqlDbType.Float).Value = DBNull.Value; else cmd.Parameters.Add("@Real", SqlDbType.Float).Value = RealValue;
            if (TextValue == null) cmd.Parameters.Add("@Text", SqlDbType.NVarChar, -1).Value = DBNull.Value; else cmd.Parameters.Add("@Text", SqlDbType.NVarChar, -1).Value = TextValue;
            if (DateRange == null) cmd.Parameters.Add("@DateRange", SqlDbType.Int).Value = DBNull.Value; else cmd.Parameters.Add("@DateRange", SqlDbType.Int).Value = DateRange;
            // The if governs only the assignment; @UserID is added every time, with SYSTEM used
            // when no user is given.
            if (pUserId == null) pUserId = "SYSTEM"; cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUserId;
            SqlParameter outID = cmd.Parameters.Add("@OutID", SqlDbType.NVarChar, 50);
            outID.Direction = ParameterDirection.Output;

            try
            {
                conn.Open();
                cmd.ExecuteNonQuery();
                // Convert.ToString turns a DBNull output into an empty string, so if @OutID comes
                // back NULL the ID becomes empty and the cache search below uses that value.
                ID = Convert.ToString(cmd.Parameters["@OutID"].Value);

            }
            catch
            {
                throw;
            }
            finally
            {
                conn.Close();
                conn.Dispose();
                conn = null;
                cmd.Dispose();
                cmd = null;
            }

            // update our copy of the data store
            if (pUpdateCache)
            {
                // The search uses the ID returned by the procedure. A match on all three keys is
                // replaced by a copy of this record, and otherwise the copy is appended. FindIndex
                // stops at the first match, so later duplicates stay as they were.
                int CodeToFind = Code;
                string IDToFind = ID;
                string SubIDToFind = SubID;
                int idx = pParameterList.FindIndex(p => p.Code == CodeToFind && p.ID == IDToFind && p.SubID == SubIDToFind);

                if (idx == -1)
                    pParameterList.Add(this);
                else
                    pParameterList[idx] = this;
            }

            // The caller's list is changed in place and returned as the same instance; with
            // pUpdateCache false it comes back untouched.
            return pParameterList;
        }

        /// <summary>
        /// Code is sent as given, so unlike UpdateParmRecord a Code of 0 is sent as 0 rather than
        /// DBNull. The cache changes only after the delete succeeds, and only the first entry
        /// matching all three keys is removed.
        /// </summary>
        public List<Parm> DeleteParmRecord(string pConn, List<Parm> pParameterList, string pUserId, bool pUpdateCache)
        {
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();

            // Delete the Parameter from the database
            cmd.CommandText = "uspDeleteParameter";
            cmd.CommandType = CommandType.StoredProcedure;
            cmd.Parameters.Add("@Code", SqlDbType.Int).Value = Code;
            if (ID == null) cmd.Parameters.Add("@ID", SqlDbType.NVarChar, 50).Value = DBNull.Value; else cmd.Parameters.Add("@ID", SqlDbType.NVarChar, 50).Value = ID;
            if (SubID == null) cmd.Parameters.Add("@SubID", SqlDbType.NVarChar, 50).Value = DBNull.Value; else cmd.Parameters.Add("@SubID", SqlDbType.NVarChar, 50).Value = SubID;

            try
            {
                conn.Open();
                cmd.ExecuteNonQuery();
            }
            catch
            {
                throw;
            }
            finally
            {
                conn.Close();
                conn.Dispose();
                conn = null;
                cmd.Dispose();
                cmd = null;
            }

            if (pUpdateCache)
            {
                int CodeToFind = Code;
                string IDToFind = ID;
                string SubIDToFind = SubID;
                int idx = pParameterList.FindIndex(p => p.Code == CodeToFind && p.ID == IDToFind && p.SubID == SubIDToFind);

                if (idx != -1)
                    pParameterList.RemoveAt(idx);
            }

            return pParameterList;
        }
    }

    /// <summary>
    /// Holds one alert setting as plain fields with no behaviour of its own.
    /// </summary>
    public struct SignedInTimeAlert
    {
        public int TimeLimit;
        public int MaximumWorkingTimeAllowed;
        public int Type;
        public DateTime? ShownTime;
        public String Message;
        public String UserTypes;

        /// <summary>
        /// maxTime goes into MaximumWorkingTimeAllowed, and ShownTime starts as null.
        /// </summary>
        public SignedInTimeAlert(int timeLimit, int maxTime, int type, string message, String userTypes)
        {
            TimeLimit = timeLimit;
            MaximumWorkingTimeAllowed = maxTime;
            Type = type;
            ShownTime = null;
            Message = message;
            UserTypes = userTypes;
        }
    }
}
