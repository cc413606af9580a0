/*
 * Maps one third-party person record, with its name, address, contact and case-link fields,
 * between these properties and SQL Server stored procedures. GetDetails loads the record named by
 * ID into the properties. Add gets a new ID through GetNewId and inserts the properties, and
 * Update writes them back under the existing ID. UpdateDefendantVehicle, UpdateDNS and DeleteDNS
 * write case links from the same object and return without any database call when Registration or
 * DNSID is null or empty. Each method opens its own connection from the passed string and closes
 * it before returning or throwing, so the properties are the only state shared between calls.
 */
using System;
using System.Text;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
    /// <summary>
    /// Mutable record whose properties are both the input to the write methods and the output of
    /// GetDetails. Callers set ID before GetDetails, Update or the case-link methods, while Add
    /// replaces it.
    /// </summary>
    public class ThirdParty
    {
		#region Properties
		public string ID { get; set; }
        public string TypeOfPerson { get; set; }
        public string Surname { get; set; }
        public string Forename { get; set; }
        public string MiddleName { get; set; }
        public string Title { get; set; }
        /// <summary>
        /// '\0' means unset. GetDetails resets it to '\0' and fills it only from a non-null column,
        /// and Update and Add send it in a Char(1) parameter.
        /// </summary>
        public char Gender { get; set; }
        public string Suffix { get; set; }
        /// <summary>
        /// DateTime.MinValue marks an unknown date. GetDetails leaves it there for a null column,
        /// and Update and Add turn it back into a database null.
        /// </summary>
        public DateTime DateofBirth { get; set; }
        public string HouseID { get; set; }
        public string Street1 { get; set; }
        public string Street2 { get; set; }
        public string District { get; set; }
        public string Town { get; set; }
        public string County { get; set; }
        /// <summary>
        /// GetDetails replaces a null or empty value with "United Kingdom" for each row it reads.
        /// </summary>
        public string Country { get; set; }
        public string Postcode { get; set; }
        public string HomePhone { get; set; }
        public string WorkPhone { get; set; }
        public string WorkExtensionNumber { get; set; }
        public string Mobile { get; set; }
        public string Fax { get; set; }
        public string EmailAddress { get; set; }
        /// <summary>
        /// Follows the same '\0' convention and Char(1) write as Gender.
        /// </summary>
        public char PreferredContactMethod { get; set; }
        public string PreferredContactTime { get; set; }
        public string Notes { get; set; }
        public string Dept { get; set; }
        public DateTime LastUpdatedTime { get; set; }
        public string LastUpdatedUser {get;set;}
        public string Status { get; set; }
        public string SecureID { get; set; }
        /// <summary>
        /// Read only by UpdateDefendantVehicle, which does nothing while this is null or empty.
        /// </summary>
        public string Registration { get; set; }
        public string DNSRef { get; set; }
        /// <summary>
        /// UpdateDNS and DeleteDNS both return without touching the database while this is null or
        /// empty.
        /// </summary>
        public string DNSID { get; set; }
        public string DNSContactID { get; set; }
        #endregion

        
        /// <summary>
        /// Loads the record for the current ID through uspRetrieveThirdParty, optionally scoped to
        /// a case. Columns are read by position, so the procedure's column order must match the
        /// ordinals used below.
        /// </summary>
        public void GetDetails(string pConn, int pCaseID)
        {
            // The reader assigns only non-null columns, so this reset is what stops values from an
            // earlier load surviving. With no rows, ID keeps its input value and the fields reset
            // here stay blank; Country is defaulted only inside the row loop, so it stays empty
            // too.
            TypeOfPerson = "";
            Surname = "";
            Forename = "";
            MiddleName = "";
            Title = "";
            Gender = '\0';
            Suffix = "";
            DateofBirth = DateTime.MinValue;
            HouseID = "";
            Street1 = "";
            Street2 = "";
            District = "";
            Town = "";
            County = "";
            Country = "";
            Postcode = "";
            HomePhone = "";
            WorkPhone = "";
            WorkExtensionNumber = "";
            Mobile = "";
            Fax = "";
            EmailAddress = "";
            PreferredContactMethod = '\0';
            PreferredContactTime = "";
            Notes = "";
            Dept = "";
            LastUpdatedTime = DateTime.MinValue;
            LastUpdatedUser = "";
            Registration = "";
            DNSRef = "";
            DNSID = "";
            Status = "";
            SecureID = "";

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();
            cmd.CommandType = System.Data.CommandType.StoredProcedure;
            // ID must be set before the call; it is the only key sent.
            cmd.Parameters.Add("@ID", System.Data.SqlDbType.VarChar, 10).Value = this.ID;

            // A case ID of 0 means no case. For example, GetDetails(conn, 0) passes @CaseID as
            // NULL, while GetDetails(conn, 42) passes 42.
            if (pCaseID == 0)
            {
                cmd.Parameters.Add("@CaseID", System.Data.SqlDbType.Int).Value = System.DBNull.Value;
            }
            else
            {
                cmd.Parameters.Add("@CaseID", System.Data.SqlDbType.Int).Value = pCaseID;
            }

            cmd.CommandText = "uspRetrieveThirdParty";

            
            try
            {
                conn.Open();

                SqlDataReader ddrdr = cmd.ExecuteReader();

                // Each row overwrites the properties, so if the procedure returns several rows,
                // the last one wins.
                while (ddrdr.Read())
                {
                    if (!ddrdr.IsDBNull(0)) { this.ID = ddrdr.GetString(0); }
                    if (!ddrdr.IsDBNull(1)) { this.TypeOfPerson = ddrdr.GetString(1); }
                    if (!ddrdr.IsDBNull(2)) { this.Surname = ddrdr.GetString(2); }
                    if (!ddrdr.IsDBNull(3)) { this.Forename = ddrdr.GetString(3); }
                    if (!ddrdr.IsDBNull(4)) { this.MiddleName = ddrdr.GetString(4); }
                    if (!ddrdr.IsDBNull(5)) { this.Title = ddrdr.GetString(5); }
                    // Ordinal 6 is Suffix and 7 is Gender, the reverse of their property order.
                    // Keep these indexes in step with the procedure rather than with the class.
                    if (!ddrdr.IsDBNull(6)) { this.Suffix = ddrdr.GetString(6); }
                    // Convert.ToChar(string) needs exactly one character and throws
                    // FormatException otherwise, and that exception propagates out of GetDetails.
                    if (!ddrdr.IsDBNull(7)) { this.Gender = Convert.ToChar(ddrdr.GetString(7)); }
                    if (!ddrdr.IsDBNull(8)) { this.DateofBirth = ddrdr.GetDateTime(8); }
                    if (!ddrdr.IsDBNull(9)) { this.HouseID = ddrdr.GetString(9); }
                    if (!ddrdr.IsDBNull(10)) { this.Street1 = ddrdr.GetString(10); }
                    if (!ddrdr.IsDBNull(11)) { this.Street2 = ddrdr.GetString(11); }
                    if (!ddrdr.IsDBNull(12)) { this.District = ddrdr.GetString(12); }
                    if (!ddrdr.IsDBNull(13)) { this.Town = ddrdr.GetString(13); }
                    if (!ddrdr.IsDBNull(14)) { this.County = ddrdr.GetString(14); }
                    if (!ddrdr.IsDBNull(15)) { this.Country = ddrdr.GetString(15); }
                    // This runs after the Country column is read, so both a null column (which
                    // leaves the reset empty string) and an empty column value get the default.
                    if (this.Country == null || string.IsNullOrEmpty(this.Country)) { this.Country = "United Kingdom"; }
                    if (!ddrdr.IsDBNull(16)) { this.Postcode = ddrdr.GetString(16); }
                    if (!ddrdr.IsDBNull(17)) { this.HomePhone = ddrdr.GetString(17); }
                    if (!ddrdr.IsDBNull(18)) { this.WorkPhone = ddrdr.GetString(18); }
                    if (!ddrdr.IsDBNull(19)) { this.WorkExtensionNumber = ddrdr.GetString(19); }
                    if (!ddrdr.IsDBNull(20)) { this.Mobile = ddrdr.GetString(20); }
                    if (!ddrdr.IsDBNull(21)) { this.Fax = ddrdr.GetString(21); }
                    if (!ddrdr.IsDBNull(22)) { this.EmailAddress = ddrdr.GetString(22); }
                    // Has the same one-character requirement as Gender.
                    if (!ddrdr.IsDBNull(23)) { this.PreferredContactMethod = Convert.ToChar(ddrdr.GetString(23)); }
                    if (!ddrdr.IsDBNull(24)) { this.PreferredContactTime = ddrdr.GetString(24); }
                    if (!ddrdr.IsDBNull(25)) { this.Notes = ddrdr.GetString(25); }
                    if (!ddrdr.IsDBNull(26)) { this.Dept = ddrdr.GetString(26); }
                    if (!ddrdr.IsDBNull(27)) { this.LastUpdatedTime = ddrdr.GetDateTime(27); }
                    if (!ddrdr.IsDBNull(28)) { this.LastUpdatedUser = ddrdr.GetString(28); }
                    if (!ddrdr.IsDBNull(29)) { this.Status = ddrdr.GetString(29); }
                    if (!ddrdr.IsDBNull(30)) { this.SecureID = ddrdr.GetString(30); }
                    if (!ddrdr.IsDBNull(31)) { this.Registration = ddrdr.GetString(31); }
                    if (!ddrdr.IsDBNull(32)) { this.DNSID =   ddrdr.GetString(32); } else { this.DNSContactID = "";}
                    // DNSContactID is not in the reset list above. It is cleared only inside this
                    // row loop, so it keeps any earlier value when no row comes back.
                    if (!ddrdr.IsDBNull(33)) { this.DNSContactID = ddrdr.GetString(33); } else { this.DNSContactID = "";}
                    if (!ddrdr.IsDBNull(34)) { this.DNSRef = ddrdr.GetString(34); } else { this.DNSRef = "";}
                }

                // The reader is closed only on the success path; the finally block below closes
                // the connection either way.
                ddrdr.Close();
            }
            catch
            {
                // A bare throw rethrows the original exception with its stack trace, and the
                // finally block still closes and disposes the connection and command.
                throw;
            }
            finally
            {
                // Runs on success and on failure, so this method does not leave its connection
                // open.
                conn.Close();
                conn.Dispose();
                conn = null;
                cmd.Dispose();
                cmd = null;
            }
        }
        public void Update(string pConn, string pUserId, int pCaseID)
        {
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();
            // Only the date part is sent. The MinValue marker, such as one left by GetDetails for
            // a null birth date, goes out as a database null, so it round-trips unchanged.
            if (DateofBirth.Date == DateTime.MinValue)
                cmd.Parameters.Add("@DateOfBirth", System.Data.SqlDbType.DateTime).Value = System.DBNull.Value;
            else
                cmd.Parameters.Add("@DateOfBirth", System.Data.SqlDbType.DateTime).Value = DateofBirth.Date;
            cmd.Parameters.Add("@HouseID", System.Data.SqlDbType.VarChar, 35).Value = HouseID;
            cmd.Parameters.Add("@Street1", System.Data.SqlDbType.VarChar, 35).Value = Street1;
            cmd.Parameters.Add("@Street2", System.Data.SqlDbType.VarChar, 35).Value = Street2;
            cmd.Parameters.Add("@District", System.Data.SqlDbType.VarChar, 35).Value = District;
            cmd.Parameters.Add("@Town", System.Data.SqlDbType.VarChar, 35).Value = Town;
            cmd.Parameters.Add("@County", System.Data.SqlDbType.VarChar, 35).Value = County;
            cmd.Parameters.Add("@Country", System.Data.SqlDbType.VarChar, 35).Value = Country;
            cmd.Parameters.Add("@EmailAddress", System.Data.SqlDbType.VarChar, 100).Value = EmailAddress;
            cmd.Parameters.Add("@Fax", System.Data.SqlDbType.VarChar, 20).Value = Fax;
            // A null or empty forename is sent as a single space, so @Forename never gets a null
            // or empty string from this method.
            if ((Forename == null) || (string.IsNullOrEmpty(Forename))) cmd.Parameters.Add("@Forename", System.Data.SqlDbType.VarChar, 50).Value = " ";
            else cmd.Parameters.Add("@Forename", System.Data.SqlDbType.VarChar, 50).Value = Forename;
            // Gender is not null-mapped: an unset '\0' is passed as a character value.
            cmd.Parameters.Add("@Gender", System.Data.SqlDbType.Char, 1).Value = Gender;
            cmd.Parameters.Add("@Suffix", System.Data.SqlDbType.VarChar, 20).Value = Suffix;
            cmd.Parameters.Add("@HomePhone", System.Data.SqlDbType.VarChar, 20).Value = HomePhone;
            cmd.Parameters.Add("@Middlename", System.Data.SqlDbType.VarChar, 25).Value = MiddleName;
            cmd.Parameters.Add("@Mobile", System.Data.SqlDbType.VarChar, 20).Value = Mobile;
            cmd.Parameters.Add("@Postcode", System.Data.SqlDbType.VarChar, 20).Value = Postcode;
            cmd.Parameters.Add("@Surname", System.Data.SqlDbType.VarChar, 50).Value = Surname;
            cmd.Parameters.Add("@WorkExtensionNumber", System.Data.SqlDbType.VarChar, 10).Value = WorkExtensionNumber;
            cmd.Parameters.Add("@WorkPhone", System.Data.SqlDbType.VarChar, 20).Value = WorkPhone;
            cmd.Parameters.Add("@PreferredContactMethod", System.Data.SqlDbType.Char, 1).Value = PreferredContactMethod;
            cmd.Parameters.Add("@PreferredContactTime", System.Data.SqlDbType.VarChar, 25).Value = PreferredContactTime;
            cmd.Parameters.Add("@Title", System.Data.SqlDbType.VarChar, 10).Value = Title;
            // A size of -1 declares NVarChar(max), so Notes has no length cap here, unlike the
            // VarChar fields.
            cmd.Parameters.Add("@Notes", System.Data.SqlDbType.NVarChar, -1).Value = Notes;
            cmd.Parameters.Add("@Dept", System.Data.SqlDbType.VarChar, 50).Value = Dept;
            cmd.Parameters.Add("@ID", System.Data.SqlDbType.VarChar, 10).Value = ID;
            cmd.Parameters.Add("@TypeOfPerson", System.Data.SqlDbType.VarChar, 50).Value = TypeOfPerson;
            cmd.Parameters.Add("@UserID", System.Data.SqlDbType.NVarChar, 50).Value = pUserId;
            cmd.Parameters.Add("@Status", System.Data.SqlDbType.VarChar, 10).Value = Status;
            cmd.Parameters.Add("@SecureID", System.Data.SqlDbType.NVarChar, 256).Value = SecureID;
            cmd.CommandText = "uspUpdateThirdParty";
            cmd.CommandType = CommandType.StoredProcedure;

            try
            {
                conn.Open();
                int result = 0;
                // ExecuteNonQuery returns the row count reported for the procedure. Any value
                // below 1, such as 0 or -1, raises an exception whose message carries that number.
                result = cmd.ExecuteNonQuery();
                if (result < 1)
                {
                    throw new Exception("Routine:ThirdParty Record Not Updated - Response Code " + result.ToString());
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
                cmd.Dispose();
                cmd = null;
            }
        }

        /// <summary>
        /// Sends pCaseID, ID and Registration to uspUpdateCaseDefendantVehicle, and skips the call
        /// entirely when Registration is null or empty.
        /// </summary>
        public void UpdateDefendantVehicle(string pConn, int pCaseID)
        {
            if ((Registration == null) || (string.IsNullOrEmpty(Registration)))
            {
                return;
            }

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();

            cmd.Parameters.Add("@CaseID", System.Data.SqlDbType.Int).Value = pCaseID;
            cmd.Parameters.Add("@DefendantID", System.Data.SqlDbType.VarChar, 10).Value = ID;
            // Registration is capped at ten characters, the same as the ID parameters.
            cmd.Parameters.Add("@Registration", System.Data.SqlDbType.VarChar, 10).Value = Registration;
            cmd.CommandText = "uspUpdateCaseDefendantVehicle";
            cmd.CommandType = CommandType.StoredProcedure;

            try
            {
                conn.Open();
                int result = 0;
                result = cmd.ExecuteNonQuery();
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
        }

        /// <summary>
        /// Sends DNSID, DNSContactID and DNSRef for this person and case to uspUpdateDNS, and does
        /// nothing while DNSID is null or empty.
        /// </summary>
        public void UpdateDNS(string pConn, int pCaseID)
        {
            if ((DNSID == null) || (string.IsNullOrEmpty(DNSID)))
            {
                return;
            }

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();
            cmd.CommandText = "uspUpdateDNS";
            cmd.CommandType = CommandType.StoredProcedure;
            cmd.Parameters.Add("@CaseID", System.Data.SqlDbType.Int).Value = pCaseID;
            cmd.Parameters.Add("@DNSID", System.Data.SqlDbType.VarChar, 10).Value = DNSID;
            cmd.Parameters.Add("@DefendantID", System.Data.SqlDbType.VarChar, 10).Value = ID;
            // An empty contact becomes a database null, whereas an empty DNSRef below is sent as
            // an empty string.
            if ((DNSContactID == null) || (string.IsNullOrEmpty(DNSContactID)))
            {
                cmd.Parameters.Add("@ContactID", System.Data.SqlDbType.VarChar, 10).Value = System.DBNull.Value;
            }
            else
            {
                cmd.Parameters.Add("@ContactID", System.Data.SqlDbType.VarChar, 10).Value = DNSContactID;
            }
            cmd.Parameters.Add("@DNSRef", System.Data.SqlDbType.VarChar, 50).Value = DNSRef;

            try
            {
                conn.Open();
                // No row-count check is made here, so the call counts as done whenever the
                // procedure raises no error.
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
        }
        /// <summary>
        /// Calls uspDeleteDNS with the case and this person's ID. DNSID only gates the call and is
        /// not sent, so with no DNSID loaded the procedure is never called.
        /// </summary>
        public void DeleteDNS(string pConn, int pCaseID)
        {
            if ((DNSID == null) || (string.IsNullOrEmpty(DNSID)))
            {
                return;
            }
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();
            cmd.CommandText = "uspDeleteDNS";
            cmd.CommandType = CommandType.StoredProcedure;

            cmd.Parameters.Add("@CaseID", System.Data.SqlDbType.Int).Value = pCaseID;
            cmd.Parameters.Add("@DefendantID", System.Data.SqlDbType.VarChar, 10).Value = ID;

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
        }
        /// <summary>
        /// GetNewId first gets an ID from Title, Forename and Surname on its own connection. The
        /// properties are then inserted through uspInsertThirdParty with the same parameters Update
        /// uses. If GetNewId throws, ID keeps its previous value; if the insert step fails, ID is
        /// set to null.
        /// </summary>
        public void Add(string pConn, string pUserId, int pCaseID)
        {
            // ID is replaced unconditionally before the insert, so any ID the caller set is
            // discarded and the new one is the value sent as @ID.
            ID = GetNewId(pConn, Title, Forename, Surname);

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();
            if (DateofBirth.Date == DateTime.MinValue)
                cmd.Parameters.Add("@DateOfBirth", System.Data.SqlDbType.DateTime).Value = System.DBNull.Value;
            else
                cmd.Parameters.Add("@DateOfBirth", System.Data.SqlDbType.DateTime).Value = DateofBirth.Date;
            cmd.Parameters.Add("@HouseID", System.Data.SqlDbType.VarChar, 35).Value = HouseID;
            cmd.Parameters.Add("@Street1", System.Data.SqlDbType.VarChar, 35).Value = Street1;
            cmd.Parameters.Add("@Street2", System.Data.SqlDbType.VarChar, 35).Value = Street2;
            cmd.Parameters.Add("@District", System.Data.SqlDbType.VarChar, 35).Value = District;
            cmd.Parameters.Add("@Town", System.Data.SqlDbType.VarChar, 35).Value = Town;
            cmd.Parameters.Add("@County", System.Data.SqlDbType.VarChar, 35).Value = County;
            cmd.Parameters.Add("@Country", System.Data.SqlDbType.VarChar, 35).Value = Country;
            cmd.Parameters.Add("@EmailAddress", System.Data.SqlDbType.VarChar, 100).Value = EmailAddress;
            cmd.Parameters.Add("@Fax", System.Data.SqlDbType.VarChar, 20).Value = Fax;
            // The single-space substitution applies only to the insert; GetNewId above has already
            // received the original null or empty forename.
            if ((Forename == null) || (string.IsNullOrEmpty(Forename))) cmd.Parameters.Add("@Forename", System.Data.SqlDbType.VarChar, 50).Value = " ";
            else cmd.Parameters.Add("@Forename", System.Data.SqlDbType.VarChar, 50).Value = Forename;
            cmd.Parameters.Add("@Gender", System.Data.SqlDbType.Char, 1).Value = Gender;
            cmd.Parameters.Add("@Suffix", System.Data.SqlDbType.VarChar, 20).Value = Suffix;
            cmd.Parameters.Add("@HomePhone", System.Data.SqlDbType.VarChar, 20).Value = HomePhone;
            cmd.Parameters.Add("@Middlename", System.Data.SqlDbType.VarChar, 25).Value = MiddleName;
            cmd.Parameters.Add("@Mobile", System.Data.SqlDbType.VarChar, 20).Value = Mobile;
            cmd.Parameters.Add("@Postcode", System.Data.SqlDbType.VarChar, 20).Value = Postcode;
            cmd.Parameters.Add("@Surname", System.Data.SqlDbType.VarChar, 50).Value = Surname;
            cmd.Parameters.Add("@WorkExtensionNumber", System.Data.SqlDbType.VarChar, 10).Value = WorkExtensionNumber;
            cmd.Parameters.Add("@WorkPhone", System.Data.SqlDbType.VarChar, 20).Value = WorkPhone;
            cmd.Parameters.Add("@PreferredContactMethod", System.Data.SqlDbType.Char, 1).Value = PreferredContactMethod;
            cmd.Parameters.Add("@PreferredContactTime", System.Data.SqlDbType.VarChar, 25).Value = PreferredContactTime;
            cmd.Parameters.Add("@Title", System.Data.SqlDbType.VarChar, 10).Value = Title;
            cmd.Parameters.Add("@Notes", System.Data.SqlDbType.NVarChar, -1).Value = Notes;
            cmd.Parameters.Add("@Dept", System.Data.SqlDbType.VarChar, 50).Value = Dept;
            cmd.Parameters.Add("@ID", System.Data.SqlDbType.VarChar, 10).Value = ID;
            cmd.Parameters.Add("@TypeOfPerson", System.Data.SqlDbType.VarChar, 50).Value = TypeOfPerson;
            cmd.Parameters.Add("@UserID", System.Data.SqlDbType.NVarChar, 50).Value = pUserId;
            cmd.Parameters.Add("@Status", System.Data.SqlDbType.VarChar, 10).Value = Status;
            cmd.Parameters.Add("@SecureID", System.Data.SqlDbType.NVarChar, 256).Value = SecureID;
            cmd.CommandText = "uspInsertThirdParty";
            cmd.CommandType = CommandType.StoredProcedure;

            try
            {
                conn.Open();
                int result = 0;
                result = cmd.ExecuteNonQuery();
                // A count below 1 raises an exception here, and the catch below then clears ID.
                if (result < 1)
                {
                    throw new Exception("Routine:ThirdParty Record Not Added - Response Code " + result.ToString());
                }
            }
            catch
            {
                // Clears the ID from GetNewId after any failure in the open, the execute or the
                // row-count check, leaving the object with no ID after a failed insert.
                ID = null;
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
        }
        public string GetNewId(string pConn, string pTitle, string pForename, string pSurname)
        {
            string strReturn = "";

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();
            cmd.Parameters.Add("@Title", System.Data.SqlDbType.VarChar, 10).Value = pTitle;
            cmd.Parameters.Add("@Forename", System.Data.SqlDbType.VarChar, 50).Value = pForename;
            cmd.Parameters.Add("@Surname", System.Data.SqlDbType.VarChar, 50).Value = pSurname;
            SqlParameter param1 = cmd.Parameters.Add("@NewID", System.Data.SqlDbType.VarChar, 10);
            // The output value is filled in by ExecuteNonQuery, which is why it is read after the
            // call.
            param1.Direction = ParameterDirection.Output;

            cmd.CommandText = "uspGetNewPersonID";
            cmd.CommandType = CommandType.StoredProcedure;

            try
            {
                conn.Open();
                cmd.ExecuteNonQuery();
                // Convert.ToString turns a database null output into an empty string, so a
                // procedure that leaves @NewID unset yields "" rather than null.
                strReturn = Convert.ToString(cmd.Parameters["@NewID"].Value);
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

            return strReturn;
        }



    }


}
