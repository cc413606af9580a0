/*
 * Org holds one organisation's details as string properties and moves them to and from SQL Server
 * through stored procedures. Some read methods fill this instance's own properties: MoveToGlobals,
 * GetCurrentOrgCodes and GetOrgIDByAlternativeID. GetOrgDetails and GetOrgContacts instead return
 * new objects and leave the instance unchanged. The write methods send the properties as
 * parameters. Add always obtains a fresh ID from GetNewOrgId first, and the Rapid methods do so
 * when ID is empty. Add and Update then link every ContactIDs entry through AddOrgContact. Each
 * database method opens and closes its own connection from the string passed in, so calls share
 * state only through the properties, and most of them expect ID to be set first.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
    /// <summary>
    /// Every property except ContactIDs is a nullable string. Null means "no value": Initialise
    /// restores it, and the readers leave it in place whenever a column is DBNull.
    /// </summary>
    public class Org
    {
        /// <summary>
        /// Initialise clears neither this property nor Entity. After MoveToGlobals or
        /// GetCurrentOrgCodes, either one can still hold a value from an earlier load if the new
        /// row has DBNull in that column.
        /// </summary>
        public string EntityDesc { get; set; }
        /// <summary>
        /// This is the key sent as VarChar(10) to most procedures. Add replaces it with a new
        /// value, and it is set back to null when Add, UpdateRapidHospital or UpdateRapidOrg fails.
        /// </summary>
        public string ID { get; set; }
        public string Entity { get; set; }
        public string Name { get; set; }
        public string HouseID { get; set; }
        public string Street1 { get; set; }
        public string Street2 { get; set; }
        public string District { get; set; }
        public string Town { get; set; }
        public string County { get; set; }
        public string Country { get; set; }
        public string Postcode { get; set; }
        public string Phone { get; set; }
        public string Fax { get; set; }
        public string HomePage { get; set; }
        public string VATNo { get; set; }
        public string Notes { get; set; }
        public string AlternativeID { get; set; }
        public string SubType { get; set; }
        public string AlternativeID2 { get; set; }
        public string EmailAddress { get; set; }
        public string Status { get; set; }
        public string GroupCode { get; set; }
        public string GroupDescription { get; set; }
        public string DXNumber { get; set; }
        public string DXExchange { get; set; }
        /// <summary>
        /// GetOrgDetails uses this as an alternative lookup key when pBySecureID is true. It is
        /// sent as VarChar(64).
        /// </summary>
        public string SecureID { get; set; }
        public string FeeCategoryCode { get; set; }
        /// <summary>
        /// This holds contact IDs. MoveToGlobals fills it from the second result set, and Update
        /// and Add link each entry after the organisation row is written. The foreach loops cast
        /// every element to string, so a non-string element throws InvalidCastException partway
        /// through linking.
        /// </summary>
        public ArrayList ContactIDs { get; set; }

        /// <summary>
        /// Resets every property except Entity and EntityDesc to null. MoveToGlobals and
        /// GetCurrentOrgCodes call it only after ExecuteReader succeeds, so a failed connection or
        /// command leaves the previous values untouched.
        /// </summary>
        public void Initialise()
        {
            ID = null;
            Name = null;
            HouseID = null;
            Street1 = null;
            Street2 = null;
            District = null;
            Town = null;
            County = null;
            Country = null;
            Postcode = null;
            Phone = null;
            Fax = null;
            HomePage = null;
            VATNo = null;
            Notes = null;
            AlternativeID = null;
            SubType = null;
            AlternativeID2 = null;
            EmailAddress = null;
            Status = null;
            GroupCode = null;
            GroupDescription = null;
            DXExchange = null;
            DXNumber = null;
            SecureID = null;
            ContactIDs = null;
            FeeCategoryCode = null;
        }

        /// <summary>
        /// Load the organisation with the current ID, together with its contact IDs.
        /// </summary>
        public void MoveToGlobals(string pConn)
        {

            // Reads the row for the current ID into this instance. ID must be set before the call;
            // a null ID is passed to the procedure as the parameter value.
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand comm = conn.CreateCommand();

            comm.Parameters.Add("@ID", System.Data.SqlDbType.VarChar,10).Value = ID;
            // The bit flag is always sent as 0 (false) from here.
            comm.Parameters.Add("@CMCPortalUser", System.Data.SqlDbType.Bit).Value = 0; ;

            SqlParameter returncode = comm.Parameters.Add("@Returncode", System.Data.SqlDbType.Int);
            returncode.Direction = ParameterDirection.Output;

            comm.CommandText = "uspGetOrganisation";
            comm.CommandType = CommandType.StoredProcedure;

            try
            {
                conn.Open();
                SqlDataReader reader;
                reader = comm.ExecuteReader();

                // Read the stored procedure results, by column.
                Initialise();

                // Rows of the first result set are read into the same properties. If the procedure
                // returns more than one row, each non-null column of a later row overwrites the
                // earlier value, so the result can mix rows.
                while (reader.Read())
                {

                    // The column indexes are positional and must match the result set order of
                    // uspGetOrganisation. Entity is column 1 here, while GetOrgDetails reads it
                    // from column 0.
                    if (!reader.IsDBNull(0)) ID = reader.GetString(0);
                    if (!reader.IsDBNull(1)) Entity = reader.GetString(1);
                    if (!reader.IsDBNull(2)) Name = reader.GetString(2);
                    if (!reader.IsDBNull(3)) HouseID = reader.GetString(3);
                    if (!reader.IsDBNull(4)) Street1 = reader.GetString(4);
                    if (!reader.IsDBNull(5)) Street2 = reader.GetString(5);
                    if (!reader.IsDBNull(6)) District = reader.GetString(6);
                    if (!reader.IsDBNull(7)) Town = reader.GetString(7);
                    if (!reader.IsDBNull(8)) County = reader.GetString(8);
                    if (!reader.IsDBNull(9)) Country = reader.GetString(9);
                    if (!reader.IsDBNull(10)) Postcode = reader.GetString(10);
                    if (!reader.IsDBNull(11)) Phone = reader.GetString(11);
                    if (!reader.IsDBNull(12)) Fax = reader.GetString(12);
                    if (!reader.IsDBNull(13)) HomePage = reader.GetString(13);
                    if (!reader.IsDBNull(14)) VATNo = reader.GetString(14);
                    if (!reader.IsDBNull(15)) Notes = reader.GetString(15);
                    // Columns 16 and 17 are skipped; AlternativeID starts at column 18.
                    if (!reader.IsDBNull(18)) AlternativeID = reader.GetString(18);
                    if (!reader.IsDBNull(19)) SubType = reader.GetString(19);
                    if (!reader.IsDBNull(20)) AlternativeID2 = reader.GetString(20);
                    if (!reader.IsDBNull(21)) EmailAddress = reader.GetString(21);
                    if (!reader.IsDBNull(22)) Status = reader.GetString(22);
                    if (!reader.IsDBNull(23)) GroupCode = reader.GetString(23);
                    if (!reader.IsDBNull(24)) GroupDescription = reader.GetString(24);
                    if (!reader.IsDBNull(25)) DXNumber = reader.GetString(25);
                    if (!reader.IsDBNull(26)) DXExchange = reader.GetString(26);
                    if (!reader.IsDBNull(27)) SecureID = reader.GetString(27);
                    if (!reader.IsDBNull(28)) EntityDesc = reader.GetString(28);
                    if (!reader.IsDBNull(29)) FeeCategoryCode = reader.GetString(29);

                }

                // Moves to the second result set, which is expected to hold one contact ID per row
                // in column 0.
                reader.NextResult();

                // Rows whose ID is DBNull are skipped rather than added as null. ContactIDs
                // therefore holds only strings, which the foreach casts in Update and Add rely on.
                ArrayList temp = new ArrayList();
                while (reader.Read())
                {
                    if (!reader.IsDBNull(0))
                    {
                        temp.Add(reader.GetString(0));
                    }
                }

                // The list replaces ContactIDs wholesale. After a successful load it is never
                // null; it is empty when the second result set has no usable rows.
                ContactIDs = temp;

                reader.Close();

            }
            catch
            {
                // A bare throw rethrows the original exception with its stack trace, and the
                // finally block still closes the connection.
                throw;
            }
            finally
            {
                // Closing the connection also ends the reader when an exception skipped
                // reader.Close above.
                conn.Close();
                conn.Dispose();
                conn = null;
                comm.Dispose();
                comm = null;
            }

        }

        /// <summary>
        /// Returns a new BasicOrgDetails and does not change this instance. pBySecureID chooses
        /// both the key property and the procedure: true uses SecureID with
        /// uspGetOrgDetailsBySecureID, false uses ID with uspGetOrgDetails.
        /// </summary>
        public BasicOrgDetails GetOrgDetails(string pConn, bool pBySecureID)
        {
            SqlDataReader sqlReader;
            BasicOrgDetails org = new BasicOrgDetails();

            // If the chosen key is null, an empty object is returned without touching the
            // database. For example, with pBySecureID true and SecureID null, the result is empty
            // even when ID is set. An empty string is not caught here and still reaches the
            // procedure.
            if ((pBySecureID ? SecureID : ID) == null)
                return org;

            using (SqlConnection conn = new SqlConnection(pConn))
            {
                try
                {
                    using (SqlCommand comm = conn.CreateCommand())
                    {
                        comm.CommandType = CommandType.StoredProcedure;
                        if (pBySecureID)
                        {
                            comm.CommandText = "uspGetOrgDetailsBySecureID";
                            comm.Parameters.Add("@SecureID", System.Data.SqlDbType.VarChar, 64).Value = SecureID;
                        }
                        else
                        {
                            comm.CommandText = "uspGetOrgDetails";
                            comm.Parameters.Add("@ID", System.Data.SqlDbType.VarChar, 10).Value = ID;
                        }

                        // Allows the procedure up to 120 seconds, compared with the SqlCommand
                        // default of 30.
                        comm.CommandTimeout = 120;

                        conn.Open();
                        using (sqlReader = comm.ExecuteReader())
                        {
                            // If several rows come back, later non-null columns overwrite earlier
                            // ones. The column order differs from uspGetOrganisation: Entity is
                            // column 0 and ID column 1, and only columns 0 to 17 are read.
                            while (sqlReader.Read())
                            {
                                if (!sqlReader.IsDBNull(0)) org.Entity = sqlReader.GetString(0);
                                if (!sqlReader.IsDBNull(1)) org.ID = sqlReader.GetString(1);
                                if (!sqlReader.IsDBNull(2)) org.Name = sqlReader.GetString(2);
                                if (!sqlReader.IsDBNull(3)) org.HouseID = sqlReader.GetString(3);
                                if (!sqlReader.IsDBNull(4)) org.Street1 = sqlReader.GetString(4);
                                if (!sqlReader.IsDBNull(5)) org.Street2 = sqlReader.GetString(5);
                                if (!sqlReader.IsDBNull(6)) org.District = sqlReader.GetString(6);
                                if (!sqlReader.IsDBNull(7)) org.Town = sqlReader.GetString(7);
                                if (!sqlReader.IsDBNull(8)) org.County = sqlReader.GetString(8);
                                if (!sqlReader.IsDBNull(9)) org.Country = sqlReader.GetString(9);
                                if (!sqlReader.IsDBNull(10)) org.Postcode = sqlReader.GetString(10);
                                if (!sqlReader.IsDBNull(11)) org.Phone = sqlReader.GetString(11);
                                if (!sqlReader.IsDBNull(12)) org.SubType = sqlReader.GetString(12);
                                if (!sqlReader.IsDBNull(13)) org.AlternativeID = sqlReader.GetString(13);
                                if (!sqlReader.IsDBNull(14)) org.AlternativeID2 = sqlReader.GetString(14);
                                if (!sqlReader.IsDBNull(15)) org.Fax = sqlReader.GetString(15);
                                if (!sqlReader.IsDBNull(16)) org.EmailAddress = sqlReader.GetString(16);
                                if (!sqlReader.IsDBNull(17)) org.Status = sqlReader.GetString(17);
                            }
                            sqlReader.Close();
                        }
                    }

                    // The connection is closed here on success. The finally block closes again
                    // only if it is still open, and the using block disposes it in either case.
                    conn.Close();
                    conn.Dispose();

                }
                catch 
                {
                    // Caller handles exception
                    throw;
                }
                finally
                {
                    if (conn != null)
                    {
                        if (conn.State != ConnectionState.Closed)
                        {
                            conn.Close();
                            conn.Dispose();
                        }
                    }
                }
            }

            return org;
        }

        /// <summary>
        /// Returns one BasicPersonDetails per row of uspGetOrgContacts for the current ID. The list
        /// is empty, with no database call, when ID is null.
        /// </summary>
        public List<BasicPersonDetails> GetOrgContacts(string pConn)
        {
            SqlDataReader sqlReader;
            BasicPersonDetails p;
            List<BasicPersonDetails> people = new List<BasicPersonDetails>();

            if (ID == null)
                return people;

            using (SqlConnection conn = new SqlConnection(pConn))
            {
                try
                {
                    using (SqlCommand comm = conn.CreateCommand())
                    {
                        comm.CommandType = CommandType.StoredProcedure;
                        comm.CommandText = "uspGetOrgContacts";
                        comm.CommandTimeout = 120;
                        comm.Parameters.Add("@ID", System.Data.SqlDbType.VarChar, 10).Value = ID;

                        conn.Open();
                        using (sqlReader = comm.ExecuteReader())
                        {
                            while (sqlReader.Read())
                            {
                                // A new object is made for every row and added even when all its
                                // mapped columns are DBNull. Columns 0 and 7 are not read, so for
                                // example p.ID comes from column 1.
                                p = new BasicPersonDetails();

                                if (!sqlReader.IsDBNull(1)) p.ID = sqlReader.GetString(1);
                                if (!sqlReader.IsDBNull(2)) p.Surname = sqlReader.GetString(2);
                                if (!sqlReader.IsDBNull(3)) p.Forename = sqlReader.GetString(3);
                                if (!sqlReader.IsDBNull(4)) p.MiddleName = sqlReader.GetString(4);
                                if (!sqlReader.IsDBNull(5)) p.Title = sqlReader.GetString(5);
                                if (!sqlReader.IsDBNull(6)) p.WorkPhone = sqlReader.GetString(6);
                                if (!sqlReader.IsDBNull(8)) p.EmailAddress = sqlReader.GetString(8);
                                people.Add(p);
                            }
                            sqlReader.Close();
                        }
                    }

                    conn.Close();
                    conn.Dispose();

                }
                catch 
                {
                    // Caller handles exception
                    throw;
                }
                finally
                {
                    if (conn != null)
                    {
                        if (conn.State != ConnectionState.Closed)
                        {
                            conn.Close();
                            conn.Dispose();
                        }
                    }
                }
            }

            return people;
        }

        /// <summary>
        /// Update the current organisation
        /// </summary>
        public void Update(string pConn, string pUserID)
        {

            // Writes the current properties to the existing row via uspUpdateOrg. Entity,
            // EntityDesc and GroupDescription are not sent, and pUserID is not passed to the
            // procedure.
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand comm = conn.CreateCommand();

            comm.Parameters.Add("@ID", System.Data.SqlDbType.VarChar, 10).Value = ID;
            comm.Parameters.Add("@Name", System.Data.SqlDbType.VarChar, 100).Value = Name;
            comm.Parameters.Add("@HouseID", System.Data.SqlDbType.VarChar, 35).Value = HouseID;
            comm.Parameters.Add("@Street1", System.Data.SqlDbType.VarChar, 35).Value = Street1;
            comm.Parameters.Add("@Street2", System.Data.SqlDbType.VarChar, 35).Value = Street2;
            comm.Parameters.Add("@District", System.Data.SqlDbType.VarChar, 35).Value = District;
            comm.Parameters.Add("@Town", System.Data.SqlDbType.VarChar, 35).Value = Town;
            comm.Parameters.Add("@County", System.Data.SqlDbType.VarChar, 35).Value = County;
            comm.Parameters.Add("@Country", System.Data.SqlDbType.VarChar, 35).Value = Country;
            comm.Parameters.Add("@Postcode", System.Data.SqlDbType.VarChar, 20).Value = Postcode;
            comm.Parameters.Add("@Phone", System.Data.SqlDbType.VarChar, 20).Value = Phone;
            comm.Parameters.Add("@Fax", System.Data.SqlDbType.VarChar, 20).Value = Fax;
            comm.Parameters.Add("@Homepage", System.Data.SqlDbType.VarChar, 255).Value = HomePage;
            comm.Parameters.Add("@VATNo", System.Data.SqlDbType.VarChar, 15).Value = VATNo;
            // Size -1 with NVarChar maps to nvarchar(max), so Notes has no length cap here, unlike
            // the other fields.
            comm.Parameters.Add("@Notes", System.Data.SqlDbType.NVarChar, -1).Value = Notes;
            comm.Parameters.Add("@AlternativeID", System.Data.SqlDbType.VarChar, 50).Value = AlternativeID;
            comm.Parameters.Add("@SubType", System.Data.SqlDbType.VarChar, 50).Value = SubType;
            comm.Parameters.Add("@AlternativeID2", System.Data.SqlDbType.VarChar, 50).Value = AlternativeID2;
            comm.Parameters.Add("@EmailAddress", System.Data.SqlDbType.VarChar, 100).Value = EmailAddress;
            comm.Parameters.Add("@Status", System.Data.SqlDbType.VarChar, 10).Value = Status;
            comm.Parameters.Add("@GroupCode", System.Data.SqlDbType.VarChar, 20).Value = GroupCode;
            comm.Parameters.Add("@DXNumber", System.Data.SqlDbType.VarChar, 10).Value = DXNumber;
            comm.Parameters.Add("@DXExchange", System.Data.SqlDbType.VarChar, 50).Value = DXExchange;
            comm.Parameters.Add("@SecureID", System.Data.SqlDbType.VarChar, 64).Value = SecureID;
            comm.Parameters.Add("@FeeCategoryCode", System.Data.SqlDbType.VarChar, 10).Value = FeeCategoryCode;

            comm.CommandText = "uspUpdateOrg";
            comm.CommandType = CommandType.StoredProcedure;

            try
            {
                conn.Open();
                Int32 result = 0;
                // ExecuteNonQuery returns the number of rows affected. Any value below 1 raises an
                // exception, so the procedure must report at least one affected row. It returns -1
                // when the procedure sets NOCOUNT on, which also makes this check throw.
                if (comm.ExecuteNonQuery() < 1)
                {
                    throw new Exception("Routine: Update Organisation - Record Not Updated - Response Code " + result.ToString());
                }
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
                comm.Dispose();
                comm = null;
            }

            // Contacts are linked only after the update succeeded. Each link is a separate call
            // with its own connection and no shared transaction, so an exception partway leaves
            // the earlier links written.
            if (ContactIDs != null)
            {
                foreach (string contactID in ContactIDs)
                {
                    AddOrgContact(pConn, ID, contactID);
                }
            }

        }

        /// <summary>
        /// Add the current organisation
        /// </summary>
        public void Add(string pConn, string PUserID)
        {

            // Every call allocates a new ID from GetNewOrgId based on Name and overwrites any ID
            // already set. If that call throws, the exception leaves Add before the catch below
            // and ID keeps its earlier value.
            ID = GetNewOrgId(pConn);

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand comm = conn.CreateCommand();

            comm.Parameters.Add("@ID", System.Data.SqlDbType.VarChar, 10).Value = ID;
            // Unlike Update, the insert sends Entity as the organisation type.
            comm.Parameters.Add("@TypeOfOrganisation", System.Data.SqlDbType.VarChar, 50).Value = Entity;
            comm.Parameters.Add("@Name", System.Data.SqlDbType.VarChar, 100).Value = Name;
            comm.Parameters.Add("@HouseID", System.Data.SqlDbType.VarChar, 35).Value = HouseID;
            comm.Parameters.Add("@Street1", System.Data.SqlDbType.VarChar, 35).Value = Street1;
            comm.Parameters.Add("@Street2", System.Data.SqlDbType.VarChar, 35).Value = Street2;
            comm.Parameters.Add("@District", System.Data.SqlDbType.VarChar, 35).Value = District;
            comm.Parameters.Add("@Town", System.Data.SqlDbType.VarChar, 35).Value = Town;
            comm.Parameters.Add("@County", System.Data.SqlDbType.VarChar, 35).Value = County;
            comm.Parameters.Add("@Country", System.Data.SqlDbType.VarChar, 35).Value = Country;
            comm.Parameters.Add("@Postcode", System.Data.SqlDbType.VarChar, 20).Value = Postcode;
            comm.Parameters.Add("@Phone", System.Data.SqlDbType.VarChar, 20).Value = Phone;
            comm.Parameters.Add("@Fax", System.Data.SqlDbType.VarChar, 20).Value = Fax;
            comm.Parameters.Add("@Homepage", System.Data.SqlDbType.VarChar, 255).Value = HomePage;
            comm.Parameters.Add("@VATNo", System.Data.SqlDbType.VarChar, 15).Value = VATNo;
            comm.Parameters.Add("@Notes", System.Data.SqlDbType.NVarChar, -1).Value = Notes;
            comm.Parameters.Add("@AlternativeID", System.Data.SqlDbType.VarChar, 50).Value = AlternativeID;
            comm.Parameters.Add("@SubType", System.Data.SqlDbType.VarChar, 50).Value = SubType;
            comm.Parameters.Add("@AlternativeID2", System.Data.SqlDbType.VarChar, 50).Value = AlternativeID2;
            comm.Parameters.Add("@EmailAddress", System.Data.SqlDbType.VarChar, 100).Value = EmailAddress;
            comm.Parameters.Add("@Status", System.Data.SqlDbType.VarChar, 10).Value = Status;
            comm.Parameters.Add("@GroupCode", System.Data.SqlDbType.VarChar, 20).Value = GroupCode;
            comm.Parameters.Add("@DXNumber", System.Data.SqlDbType.VarChar, 10).Value = DXNumber;
            comm.Parameters.Add("@DXExchange", System.Data.SqlDbType.VarChar, 50).Value = DXExchange;
            comm.Parameters.Add("@SecureID", System.Data.SqlDbType.VarChar, 64).Value = SecureID;
            comm.Parameters.Add("@FeeCategoryCode", System.Data.SqlDbType.VarChar, 10).Value = FeeCategoryCode;

            comm.CommandText = "uspInsertOrg";
            comm.CommandType = CommandType.StoredProcedure;

            try
            {
                conn.Open();
                Int32 result = 0;
                // A result below 1 means the procedure reported no inserted row. This is treated
                // as failure and turned into an exception.
                result = comm.ExecuteNonQuery();
                if (result < 1)
                {
                    throw new Exception("Routine: Add Organisation - Record Not Aded - Response Code " + result.ToString());
                }
            }
            catch
            {
                // On any failure in the insert, ID is set back to null so the instance does not
                // carry an ID for a row that was not written.
                ID = null;
                throw;
            }
            finally
            {
                conn.Close();
                conn.Dispose();
                conn = null;
                comm.Dispose();
                comm = null;
            }

            // Contacts are linked to the newly allocated ID only after the insert succeeds, one
            // call and one connection per contact.
            if (ContactIDs != null)
            {
                foreach (string contactID in ContactIDs)
                {
                    AddOrgContact(pConn, ID, contactID);
                }
            }

        }

        /// <summary>
        /// Links one contact to an organisation. The organisation ID comes from pOrgId rather than
        /// this instance's ID, and the number of affected rows is not checked, so only an exception
        /// signals failure.
        /// </summary>
        public void AddOrgContact(string pConn, string pOrgId, string pContactID)
        {

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand comm = conn.CreateCommand();

            comm.Parameters.Add("@OrgID", System.Data.SqlDbType.VarChar, 10).Value = pOrgId;
            comm.Parameters.Add("@ContactID", System.Data.SqlDbType.VarChar, 10).Value = pContactID;

            comm.CommandText = "uspAddOrgContact";
            comm.CommandType = CommandType.StoredProcedure;

            try
            {
                conn.Open();
                comm.ExecuteNonQuery();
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
                comm.Dispose();
                comm = null;
            }
        }

        /// <summary>
        /// Returns true when uspOrgExists yields at least one row, whatever that row contains. An
        /// empty result gives false.
        /// </summary>
        private Boolean OrgExists(string pConn, string pOrgID)
        {
            Boolean result = false;

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand comm = conn.CreateCommand();

            result = false;
            comm.CommandText = "uspOrgExists";
            comm.CommandType = CommandType.StoredProcedure;
            comm.Parameters.Add("@OrgID", System.Data.SqlDbType.VarChar, 10).Value = pOrgID;

            try
            {
                conn.Open();
                SqlDataReader reader;
                reader = comm.ExecuteReader();
                if (reader.HasRows) // Record found
                {
                    result = true;
                }
                reader.Close();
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
                comm.Dispose();
                comm = null;
            }

            return result;
        }

        /// <summary>
        /// Same row-presence test as the overload above, but through uspCheckOrgExists with the
        /// organisation type added as a filter parameter.
        /// </summary>
        private Boolean OrgExists(string pConn, string pOrgID, string pTypeOfOrganisation)
        {
            Boolean result = false;

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand comm = conn.CreateCommand();

            result = false;
            comm.CommandText = "uspCheckOrgExists";
            comm.CommandType = CommandType.StoredProcedure;
            comm.Parameters.Add("@OrgID", System.Data.SqlDbType.VarChar, 10).Value = pOrgID;
            comm.Parameters.Add("@TypeOfOrganisation", System.Data.SqlDbType.VarChar, 50).Value = pTypeOfOrganisation;

            try
            {
                conn.Open();
                SqlDataReader reader;
                reader = comm.ExecuteReader();
                if (reader.HasRows) // Record found
                {
                    result = true;
                }
                reader.Close();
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
                comm.Dispose();
                comm = null;
            }

            return result;
        }

        /// <summary>
        /// Looks up an organisation by alternative ID, insurer name and type, and writes the match
        /// into ID. It returns true if any row had a non-null column 0. The last such row wins:
        /// rows "A", DBNull, "B" leave ID as "B". When nothing matches, it returns false and ID is
        /// unchanged.
        /// </summary>
        public Boolean GetOrgIDByAlternativeID(string pConn, string pAlternativeID, string pInsurerName, string pTypeOfOrganisation)
        {
            Boolean result = false;

 
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand comm = conn.CreateCommand();

            result = false;
            comm.CommandText = "uspGetOrgIDByAlternativeID";
            comm.CommandType = CommandType.StoredProcedure;
            comm.Parameters.Add("@AlternativeID", System.Data.SqlDbType.VarChar, 50).Value = pAlternativeID;
            comm.Parameters.Add("@InsurerName", System.Data.SqlDbType.VarChar, 100).Value = pInsurerName;
            comm.Parameters.Add("@TypeOfOrganisation", System.Data.SqlDbType.VarChar, 50).Value = pTypeOfOrganisation;

            try
            {
                conn.Open();
                SqlDataReader reader;
                reader = comm.ExecuteReader();
                while (reader.Read())
                {
                    if (!reader.IsDBNull(0))
                    {
                        ID = reader.GetString(0);
                        result = true;
                    }

                }
                reader.Close();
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
                comm.Dispose();
                comm = null;
            }

            return result;
        }

        private string GetNewOrgId(string pConn)
        {
            string result = "";

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand comm = conn.CreateCommand();

            comm.Parameters.Add("@Name", System.Data.SqlDbType.VarChar, 100).Value = Name;

            SqlParameter oparameter = comm.Parameters.Add("@NewID", System.Data.SqlDbType.VarChar, 10);
            oparameter.Direction = ParameterDirection.Output;

            comm.CommandText = "uspGetNewOrgID";
            comm.CommandType = CommandType.StoredProcedure;

            try
            {
                conn.Open();
                comm.ExecuteNonQuery();
                result = Convert.ToString(comm.Parameters["@NewID"].Value);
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
                comm.Dispose();
                comm = null;
            }

            return result;

        }

        /// <summary>
        /// Saves the current properties through uspUpdateRapidHospital. A null or empty ID first
        /// gets a fresh one from GetNewOrgId, so the same method serves both new and existing rows.
        /// EmailAddress, GroupCode, the DX fields, SecureID and FeeCategoryCode are not sent.
        /// </summary>
        public void UpdateRapidHospital(string pConn, string pUserID)
        {

            if (String.IsNullOrEmpty(ID))
            {
                ID = GetNewOrgId(pConn);
            }

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand comm = conn.CreateCommand();

            comm.Parameters.Add("@ID", System.Data.SqlDbType.VarChar, 10).Value = ID;
            comm.Parameters.Add("@Name", System.Data.SqlDbType.VarChar, 100).Value = Name;
            comm.Parameters.Add("@HouseID", System.Data.SqlDbType.VarChar, 35).Value = HouseID;
            comm.Parameters.Add("@Street1", System.Data.SqlDbType.VarChar, 35).Value = Street1;
            comm.Parameters.Add("@Street2", System.Data.SqlDbType.VarChar, 35).Value = Street2;
            comm.Parameters.Add("@District", System.Data.SqlDbType.VarChar, 35).Value = District;
            comm.Parameters.Add("@Town", System.Data.SqlDbType.VarChar, 35).Value = Town;
            comm.Parameters.Add("@County", System.Data.SqlDbType.VarChar, 35).Value = County;
            comm.Parameters.Add("@Country", System.Data.SqlDbType.VarChar, 35).Value = Country;
            // An empty Postcode is sent as DBNull, so "" and null reach the procedure the same
            // way. The other string properties are passed as they stand.
            if (String.IsNullOrEmpty(Postcode))
                comm.Parameters.Add("@Postcode", System.Data.SqlDbType.VarChar, 20).Value = DBNull.Value;
            else
                comm.Parameters.Add("@Postcode", System.Data.SqlDbType.VarChar, 20).Value = Postcode;
            comm.Parameters.Add("@Phone", System.Data.SqlDbType.VarChar, 20).Value = Phone;
            comm.Parameters.Add("@Fax", System.Data.SqlDbType.VarChar, 20).Value = Fax;
            comm.Parameters.Add("@Homepage", System.Data.SqlDbType.VarChar, 255).Value = HomePage;
            comm.Parameters.Add("@VATNo", System.Data.SqlDbType.VarChar, 15).Value = VATNo;
            comm.Parameters.Add("@Notes", System.Data.SqlDbType.NVarChar, -1).Value = Notes;
            comm.Parameters.Add("@AlternativeID", System.Data.SqlDbType.VarChar, 50).Value = AlternativeID;
            comm.Parameters.Add("@SubType", System.Data.SqlDbType.VarChar, 50).Value = SubType;
            comm.Parameters.Add("@AlternativeID2", System.Data.SqlDbType.VarChar, 50).Value = AlternativeID2;
            comm.Parameters.Add("@Status", System.Data.SqlDbType.VarChar, 10).Value = Status;

            comm.CommandText = "uspUpdateRapidHospital";
            comm.CommandType = CommandType.StoredProcedure;

            try
            {
                conn.Open();
                Int32 result = 0;
                // Fewer than one affected row is turned into an exception, which then reaches the
                // catch below.
                if (comm.ExecuteNonQuery() < 1)
                {
                    throw new Exception("Routine: Update Organisation - Record Not Updated - Response Code " + result.ToString());
                }
            }
            catch
            {
                // ID is cleared on any failure, including when it was already set before the call,
                // so a failed save of an existing row also wipes its ID on this instance.
                ID = null;
                throw;
            }
            finally
            {
                conn.Close();
                conn.Dispose();
                conn = null;
                comm.Dispose();
                comm = null;
            }


        }

        /// <summary>
        /// Saves the current properties through one of two procedures chosen by
        /// pTypeOfOrganisation. A null or empty ID gets a new one first. Unlike
        /// UpdateRapidHospital, the affected-row count is not checked, so only an exception counts
        /// as failure.
        /// </summary>
        public void UpdateRapidOrg(string pConn, string pUserID, string pTypeOfOrganisation)
        {

            if (String.IsNullOrEmpty(ID))
            {
                ID = GetNewOrgId(pConn);
            }

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand comm = conn.CreateCommand();

            comm.Parameters.Add("@ID", System.Data.SqlDbType.VarChar, 10).Value = ID;
            comm.Parameters.Add("@Name", System.Data.SqlDbType.VarChar, 100).Value = Name;
            comm.Parameters.Add("@HouseID", System.Data.SqlDbType.VarChar, 35).Value = HouseID;
            comm.Parameters.Add("@Street1", System.Data.SqlDbType.VarChar, 35).Value = Street1;
            comm.Parameters.Add("@Street2", System.Data.SqlDbType.VarChar, 35).Value = Street2;
            comm.Parameters.Add("@District", System.Data.SqlDbType.VarChar, 35).Value = District;
            comm.Parameters.Add("@Town", System.Data.SqlDbType.VarChar, 35).Value = Town;
            comm.Parameters.Add("@County", System.Data.SqlDbType.VarChar, 35).Value = County;
            comm.Parameters.Add("@Country", System.Data.SqlDbType.VarChar, 35).Value = Country;
            comm.Parameters.Add("@Postcode", System.Data.SqlDbType.VarChar, 20).Value = Postcode;
            comm.Parameters.Add("@Phone", System.Data.SqlDbType.VarChar, 20).Value = Phone;
            comm.Parameters.Add("@Fax", System.Data.SqlDbType.VarChar, 20).Value = Fax;
            comm.Parameters.Add("@Homepage", System.Data.SqlDbType.VarChar, 255).Value = HomePage;
            comm.Parameters.Add("@VATNo", System.Data.SqlDbType.VarChar, 15).Value = VATNo;
            comm.Parameters.Add("@Notes", System.Data.SqlDbType.NVarChar, -1).Value = Notes;
            comm.Parameters.Add("@AlternativeID", System.Data.SqlDbType.VarChar, 50).Value = AlternativeID;
            // An empty or null SubType is sent as DBNull; every other field is passed as it
            // stands.
            if (String.IsNullOrEmpty(SubType))
            {
                comm.Parameters.Add("@SubType", System.Data.SqlDbType.VarChar, 50).Value = DBNull.Value;
            }
            else
            {
                comm.Parameters.Add("@SubType", System.Data.SqlDbType.VarChar, 50).Value = SubType;
            }
            comm.Parameters.Add("@AlternativeID2", System.Data.SqlDbType.VarChar, 50).Value = AlternativeID2;
            comm.Parameters.Add("@EmailAddress", System.Data.SqlDbType.VarChar, 100).Value = EmailAddress;
            comm.Parameters.Add("@Status", System.Data.SqlDbType.VarChar, 10).Value = Status;
            comm.Parameters.Add("@TypeOfOrganisation", System.Data.SqlDbType.VarChar, 50).Value = pTypeOfOrganisation;
            comm.Parameters.Add("@GroupCode", System.Data.SqlDbType.VarChar, 20).Value = GroupCode;
            comm.Parameters.Add("@DXNumber", System.Data.SqlDbType.VarChar, 10).Value = DXNumber;
            comm.Parameters.Add("@DXExchange", System.Data.SqlDbType.VarChar, 50).Value = DXExchange;

            // The single | evaluates all three comparisons, which gives the same result as || for
            // these bool tests. The match is exact and case-sensitive: "LAAPolice", "LAACourt" and
            // "CPS" go to uspUpdateLAAOrg, and any other value, including null, goes to
            // uspUpdateRapidOrg.
            if (pTypeOfOrganisation == "LAAPolice" |
                pTypeOfOrganisation == "LAACourt" |
                pTypeOfOrganisation == "CPS" )
            {
                comm.CommandText = "uspUpdateLAAOrg";
            }
            else
            {
                comm.CommandText = "uspUpdateRapidOrg";
            }
            
            comm.CommandType = CommandType.StoredProcedure;

            try
            {
                conn.Open();
                comm.ExecuteNonQuery();
            }
            catch
            {
                // As in UpdateRapidHospital, a failure clears ID whether or not it was set before
                // the call.
                ID = null;
                throw;
            }
            finally
            {
                conn.Close();
                conn.Dispose();
                conn = null;
                comm.Dispose();
                comm = null;
            }


        }

        /// <summary>
        /// Loads the organisation codes recorded for a case and organisation type into this
        /// instance. The type is sent as NVarChar(50), whereas the other methods send it as
        /// VarChar.
        /// </summary>
        public void GetCurrentOrgCodes(string pConn, int pCaseID, string pTypeOfOrganisation)
        {

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand comm = conn.CreateCommand();

            comm.CommandText = "uspGetCurrentOrgCodes";
            comm.CommandType = CommandType.StoredProcedure;

            comm.Parameters.Add("@CaseID", System.Data.SqlDbType.Int).Value = pCaseID;
            comm.Parameters.Add("@TypeOfOrganisation", System.Data.SqlDbType.NVarChar, 50).Value = pTypeOfOrganisation;

            try
            {
                conn.Open();
                SqlDataReader reader;
                reader = comm.ExecuteReader();

                // Read the stored procedure results, by column.
                Initialise();

                // Column 0 is not read; ID comes from column 1. With several rows, each non-null
                // column of a later row overwrites the earlier value.
                while (reader.Read())
                {
                    if (!reader.IsDBNull(1))
                    {
                        ID = reader.GetString(1);
                    }
                    if (!reader.IsDBNull(2))
                    {
                        Entity = reader.GetString(2);
                    }                    
                    if (!reader.IsDBNull(3))
                    {
                        SubType = reader.GetString(3);
                    }
                    if (!reader.IsDBNull(4))
                    {
                        Status = reader.GetString(4);
                    }                    
                    if (!reader.IsDBNull(5))
                    {
                        AlternativeID = reader.GetString(5);
                    }
                    if (!reader.IsDBNull(6))
                    {
                        AlternativeID2 = reader.GetString(6);
                    }                   
                    if (!reader.IsDBNull(7))
                    {
                        GroupCode = reader.GetString(7);
                    }

                }

                reader.Close();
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
                comm.Dispose();
                comm = null;
            }
        }

    }
}
