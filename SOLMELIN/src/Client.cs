/*
 * Loads, inserts and updates one client record through SQL Server stored procedures, and holds
 * every column as a settable property on a Client instance. GetDetails fills the properties for a
 * case from four result sets in a fixed order: client, employment, friend, then vehicle. Update
 * and Add write the client columns and then chain to UpdateCaseClientEmployment and
 * UpdateClientVehicle for the same case. ID is the shared key: every method except GetNewId and
 * GetCourtDutyClients sends it, so it must be set before loading or updating, and Add fills it
 * from GetNewId first. Each method opens and closes its own connection, so the chained writes do
 * not share a connection or a transaction.
 */
using System;
using System.Text;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
    /// <summary>
    /// Properties start at their type defaults: null strings, '\0' chars, DateTime.MinValue dates,
    /// zero numbers and false. The load methods overwrite a property only when its column is
    /// non-null. The write methods read these defaults as "not entered": MinValue dates are sent as
    /// DBNull, and UpdateCaseClientEmployment uses them to decide whether to write at all.
    /// </summary>
    public class Client
    {
        /// <summary>
        /// Key sent by every load and write method. Add replaces it with the value from GetNewId
        /// and sets it back to null when the insert path fails. It is sent as a 10-character
        /// parameter.
        /// </summary>
        public string ID {get;set;}
        public string Surname { get; set; }
        public string Forename { get; set; }
        public string MiddleName { get; set; }
        public string Title { get; set; }
        public string Suffix { get; set; }
        /// <summary>
        /// Filled by Convert.ToChar on the column text, which throws unless the string is exactly
        /// one character long. Left at '\0' when the column is null or no row is read.
        /// </summary>
        public char Gender { get; set; }
        /// <summary>
        /// DateTime.MinValue means no date entered. Update and Add send DBNull in that case and
        /// otherwise send only the date part.
        /// </summary>
        public DateTime DateofBirth { get; set; }
        public string NINumber { get; set; }
        public string ReasonNoNINumber { get; set; }
        public char MaritalStatus { get; set; }
        public string DVLADriverNumber { get; set; }
        public string HouseID { get; set; }
        public string Street1 { get; set; }
        public string Street2 { get; set; }
        public string District { get; set; }
        public string Town { get; set; }
        public string County { get; set; }
        /// <summary>
        /// After each client row is read, this is set to "United Kingdom" when the column was null
        /// or held an empty string.
        /// </summary>
        public string Country { get; set; }
        public string Postcode { get; set; }
        public string HomePhone { get; set; }
        public string WorkPhone { get; set; }
        public string WorkExtensionNumber { get; set; }
        public string Mobile { get; set; }
        public string Fax { get; set; }
        public string EmailAddress { get; set; }
        public char PreferredContactMethod { get; set; }
        public string PreferredContactTime { get; set; }
        public string Notes { get; set; }
        /// <summary>
        /// Filled by GetDetails only. Update and Add never send it or LastUpdatedUser; they send
        /// the caller's pUserId instead.
        /// </summary>
        public DateTime LastUpdatedTime { get; set; }
        public string LastUpdatedUser { get; set; }
        public string ClientPassword { get; set; }
        public string PlaceOfBirth { get; set; }
        public string BirthSurname { get; set; }
        public string EthnicOrigin { get; set; }
        public string Disability { get; set; }
        public string Nationality { get; set; }
        public string SecureID { get; set; }
        public string VATNo { get; set; }
        /// <summary>
        /// Read with GetInt32, so the column must be an integer type; a value such as a decimal
        /// would make GetInt32 throw.
        /// </summary>
        public int PaymentTerms { get; set; }
        public string PreferredContactISOLanguageCode { get; set; }
        public char EmploymentStatus { get; set; }
        public string Profession { get; set; }
        public string PayrollReference { get; set; }
        public char PaymentPeriod { get; set; }
        /// <summary>
        /// Read with GetDouble and narrowed to float, so it keeps about seven significant digits.
        /// It is written back as SqlDbType.Float.
        /// </summary>
        public float Salary { get; set; }
        public string EmployerID { get; set; }
        public string EmployerContactID { get; set; }
        /// <summary>
        /// Maps to a one-character flag: only an exact "Y" loads as true and any other non-null
        /// text loads as false. UpdateCaseClientEmployment writes it back as "Y" or "N".
        /// </summary>
        public bool StillOffWork { get; set; }
        public DateTime AbsentFrom { get; set; }
        public DateTime AbsentTo {get;set;}
        public string AccountantID { get; set; }
        public string AccountantContactID { get; set; }
        public string AccountantRef { get; set; }
        public string EmploymentPeriod { get; set; }
        /// <summary>
        /// Filled by both GetDetails and ReadFriendDetails. No write method in this class sends
        /// this field or FriendReason.
        /// </summary>
        public string FriendID { get; set; }
        public string FriendReason { get; set; }
        /// <summary>
        /// A non-empty value here is the only thing that lets UpdateClientVehicle write anything.
        /// </summary>
        public string Registration { get; set; }

        public void GetDetails(string pConn, int pCaseID)
        {
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();

            cmd.CommandType = CommandType.StoredProcedure;
            cmd.CommandText = "uspGetCaseClientDetails";

            cmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = pCaseID;
            // When ID is still null here, the parameter's Value is null rather than DBNull.Value.
            cmd.Parameters.Add("@ClientID", SqlDbType.NVarChar, 10).Value = this.ID;

            try
            {
                conn.Open();

                SqlDataReader reader = cmd.ExecuteReader();

                // The first result set maps columns 0 to 40 by position. Adding, removing or
                // reordering columns in the procedure would shift every property below it.
                while (reader.Read())
                {
                    if (!reader.IsDBNull(0))
                        this.ID = reader.GetString(0);

                    if (!reader.IsDBNull(1))
                        this.Surname = reader.GetString(1);

                    if (!reader.IsDBNull(2))
                        this.Forename = reader.GetString(2);

                    if (!reader.IsDBNull(3))
                        this.MiddleName = reader.GetString(3);

                    if (!reader.IsDBNull(4))
                        this.Title = reader.GetString(4);

                    if (!reader.IsDBNull(5))
                        this.Suffix = reader.GetString(5);

                    if (!reader.IsDBNull(6))
                        this.Gender = Convert.ToChar(reader.GetString(6));

                    if (!reader.IsDBNull(7))
                        this.DateofBirth = reader.GetDateTime(7);

                    // Only the NI number is trimmed; every other string keeps any padding the
                    // column returns.
                    if (!reader.IsDBNull(8))
                        this.NINumber = reader.GetString(8).Trim();

                    if (!reader.IsDBNull(9))
                        this.MaritalStatus = Convert.ToChar(reader.GetString(9));

                    if (!reader.IsDBNull(10))
                        this.DVLADriverNumber = reader.GetString(10);

                    if (!reader.IsDBNull(11))
                        this.HouseID = reader.GetString(11);


                    if (!reader.IsDBNull(12))
                        this.Street1 = reader.GetString(12);


                    if (!reader.IsDBNull(13))
                        this.Street2 = reader.GetString(13);


                    if (!reader.IsDBNull(14))
                        this.District = reader.GetString(14);


                    if (!reader.IsDBNull(15))
                        this.Town = reader.GetString(15);


                    if (!reader.IsDBNull(16))
                        this.County = reader.GetString(16);


                    if (!reader.IsDBNull(17))
                        this.Country = reader.GetString(17);

                    // Runs once per row, so when the first result set is empty, Country keeps its
                    // previous value and gets no default.
                    if ((this.Country == null) | string.IsNullOrEmpty(this.Country))
                    {
                        this.Country = "United Kingdom";
                    }


                    if (!reader.IsDBNull(18))
                        this.Postcode = reader.GetString(18);

                    if (!reader.IsDBNull(19))
                        this.HomePhone = reader.GetString(19);


                    if (!reader.IsDBNull(20))
                        this.WorkPhone = reader.GetString(20);


                    if (!reader.IsDBNull(21))
                        this.WorkExtensionNumber = reader.GetString(21);


                    if (!reader.IsDBNull(22))
                        this.Mobile = reader.GetString(22);


                    if (!reader.IsDBNull(23))
                        this.Fax = reader.GetString(23);


                    if (!reader.IsDBNull(24))
                        this.EmailAddress = reader.GetString(24);


                    if (!reader.IsDBNull(25))
                        this.PreferredContactMethod = Convert.ToChar(reader.GetString(25));


                    if (!reader.IsDBNull(26))
                        this.PreferredContactTime = reader.GetString(26);


                    if (!reader.IsDBNull(27))
                        this.Notes = reader.GetString(27);

                    if (!reader.IsDBNull(28))
                        this.LastUpdatedTime = reader.GetDateTime(28);

                    if (!reader.IsDBNull(29))
                        this.LastUpdatedUser = reader.GetString(29);

                    if (!reader.IsDBNull(30))
                        this.ClientPassword = reader.GetString(30);

                    if (!reader.IsDBNull(31))
                        this.ReasonNoNINumber = reader.GetString(31);

                    if (!reader.IsDBNull(32))
                        this.PlaceOfBirth = reader.GetString(32);

                    if (!reader.IsDBNull(33))
                        this.BirthSurname = reader.GetString(33);

                    if (!reader.IsDBNull(34))
                        this.EthnicOrigin = reader.GetString(34);

                    if (!reader.IsDBNull(35))
                        this.Disability = reader.GetString(35);

                    if (!reader.IsDBNull(36))
                        this.Nationality = reader.GetString(36);

                    if (!reader.IsDBNull(37))
                        this.SecureID = reader.GetString(37);

                    if (!reader.IsDBNull(38))
                        this.VATNo = reader.GetString(38);

                    if (!reader.IsDBNull(39))
                        this.PaymentTerms = reader.GetInt32(39);

                    if (!reader.IsDBNull(40))
                        this.PreferredContactISOLanguageCode = reader.GetString(40);
                }

                // The second result set is employment data for the case. Its columns 0 to 13 are
                // mapped by position in the same way.
                reader.NextResult();

                while (reader.Read())
                {
                    if (!reader.IsDBNull(0))
                        this.EmploymentStatus = Convert.ToChar(reader.GetString(0));

                    if (!reader.IsDBNull(1))
                        this.Profession = reader.GetString(1);

                    if (!reader.IsDBNull(2))
                        this.PayrollReference = reader.GetString(2);

                    if (!reader.IsDBNull(3))
                        this.PaymentPeriod = Convert.ToChar(reader.GetString(3));

                    // Example: a stored 12345.678 arrives as a double and is held as the float
                    // 12345.68.
                    if (!reader.IsDBNull(4))
                        this.Salary = (float)reader.GetDouble(4);

                    if (!reader.IsDBNull(5))
                        this.EmployerID = reader.GetString(5);

                    if (!reader.IsDBNull(6))
                        this.AccountantID = reader.GetString(6);

                    if (!reader.IsDBNull(7))
                    {
                        // Comparison is case-sensitive and exact, so "y" or "Y " loads as false.
                        if (reader.GetString(7) == "Y")
                        {
                            this.StillOffWork = true;
                        }
                        else
                        {
                            this.StillOffWork = false;
                        }
                    }

                    if (!reader.IsDBNull(8))
                        this.AbsentFrom = reader.GetDateTime(8);

                    if (!reader.IsDBNull(9))
                        this.AbsentTo = reader.GetDateTime(9);

                    if (!reader.IsDBNull(10))
                        this.EmployerContactID = reader.GetString(10);

                    if (!reader.IsDBNull(11))
                        this.AccountantContactID = reader.GetString(11);

                    if (!reader.IsDBNull(12))
                        this.AccountantRef = reader.GetString(12);

                    if (!reader.IsDBNull(13))
                        this.EmploymentPeriod = reader.GetString(13);
                }

                // The third result set carries the friend link: ID in column 0, reason in column
                // 1.
                reader.NextResult();

                while (reader.Read())
                {
                    if (!reader.IsDBNull(0))
                        this.FriendID = reader.GetString(0);

                    if (!reader.IsDBNull(1))
                        this.FriendReason = reader.GetString(1);

                }

                // The fourth result set carries the vehicle registration; the last non-null row
                // read wins.
                reader.NextResult();

                while (reader.Read())
                {
                    if (!reader.IsDBNull(0))
                        this.Registration = reader.GetString(0);
                }

                reader.Close();

            }
            catch
            {
                throw;
            }
            finally
            {
                // Runs whether or not the read succeeded, so the connection is released even when
                // a Convert.ToChar or Get call throws part way through.
                conn.Close();
                conn.Dispose();
                conn = null;
                cmd.Dispose();
                cmd = null;
            }
        }

        /// <summary>
        /// Reads only the friend columns for the current ID. This is the same mapping as the third
        /// result set of GetDetails, but without a case number.
        /// </summary>
        public void ReadFriendDetails(string pConn)
        {

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();

            cmd.CommandType = CommandType.StoredProcedure;
            cmd.CommandText = "uspGetClientFriend";

            cmd.Parameters.Add("@ClientID", SqlDbType.NVarChar, 10).Value = this.ID;


            try
            {
                conn.Open();

                SqlDataReader reader = cmd.ExecuteReader();

                while (reader.Read())
                {
                    if (!reader.IsDBNull(0))
                        this.FriendID = reader.GetString(0);

                    if (!reader.IsDBNull(1))
                        this.FriendReason = reader.GetString(1);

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
                cmd.Dispose();
                cmd = null;
            }
        }

        /// <summary>
        /// Writes the client columns for the current ID, then writes employment and vehicle data
        /// for pCaseID through the two chained methods. Unlike Add, it does not check the affected
        /// row count. A failure in a chained step leaves the client row already updated.
        /// </summary>
        public void Update(string pConn, string pUserId, int pCaseID)
        {

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();


            // Only the date part is compared, so any time on DateTime.MinValue's date is also
            // treated as "not entered".
            if (this.DateofBirth.Date == DateTime.MinValue.Date)
            {
                cmd.Parameters.Add("@DateOfBirth", SqlDbType.DateTime).Value = System.DBNull.Value;
            }
            else
            {
                cmd.Parameters.Add("@DateOfBirth", SqlDbType.DateTime).Value = this.DateofBirth.Date;
            }

            // String properties that are null go in as a null Value, not DBNull.Value. Only
            // DateofBirth and Forename are substituted in this method.
            cmd.Parameters.Add("@NINumber", SqlDbType.VarChar, 9).Value = this.NINumber;
            cmd.Parameters.Add("@HouseID", SqlDbType.VarChar, 35).Value = this.HouseID;
            cmd.Parameters.Add("@Street1", SqlDbType.VarChar, 35).Value = this.Street1;
            cmd.Parameters.Add("@Street2", SqlDbType.VarChar, 35).Value = this.Street2;
            cmd.Parameters.Add("@District", SqlDbType.VarChar, 35).Value = this.District;
            cmd.Parameters.Add("@Town", SqlDbType.VarChar, 35).Value = this.Town;
            cmd.Parameters.Add("@County", SqlDbType.VarChar, 35).Value = this.County;
            cmd.Parameters.Add("@Country", SqlDbType.VarChar, 35).Value = this.Country;
            cmd.Parameters.Add("@DVLADriverNumber", SqlDbType.VarChar, 16).Value = this.DVLADriverNumber;
            cmd.Parameters.Add("@EmailAddress", SqlDbType.VarChar, 100).Value = this.EmailAddress;
            cmd.Parameters.Add("@Fax", SqlDbType.VarChar, 20).Value = this.Fax;
            // An empty or null forename is sent as a single space, so the column always receives a
            // non-empty string.
            if (string.IsNullOrEmpty(this.Forename)) cmd.Parameters.Add("@Forename", SqlDbType.VarChar, 50).Value = " "; else cmd.Parameters.Add("@Forename", SqlDbType.VarChar, 50).Value = this.Forename;
            // The char fields are sent as-is; an unset field sends '\0'.
            cmd.Parameters.Add("@Gender", SqlDbType.Char, 1).Value = this.Gender;
            cmd.Parameters.Add("@Suffix", SqlDbType.VarChar, 20).Value = this.Suffix;
            cmd.Parameters.Add("@MaritalStatus", SqlDbType.Char, 1).Value = this.MaritalStatus;
            cmd.Parameters.Add("@HomePhone", SqlDbType.VarChar, 20).Value = this.HomePhone;
            cmd.Parameters.Add("@Middlename", SqlDbType.VarChar, 25).Value = this.MiddleName;
            cmd.Parameters.Add("@Mobile", SqlDbType.VarChar, 20).Value = this.Mobile;
            cmd.Parameters.Add("@Postcode", SqlDbType.VarChar, 20).Value = this.Postcode;
            cmd.Parameters.Add("@Surname", SqlDbType.VarChar, 50).Value = this.Surname;
            cmd.Parameters.Add("@WorkExtensionNumber", SqlDbType.VarChar, 10).Value = this.WorkExtensionNumber;
            cmd.Parameters.Add("@WorkPhone", SqlDbType.VarChar, 20).Value = this.WorkPhone;
            cmd.Parameters.Add("@PreferredContactMethod", SqlDbType.Char, 1).Value = this.PreferredContactMethod;
            cmd.Parameters.Add("@PreferredContactTime", SqlDbType.VarChar, 25).Value = this.PreferredContactTime;
            cmd.Parameters.Add("@Title", SqlDbType.VarChar, 10).Value = this.Title;
            // Size -1 makes this an nvarchar(max) parameter, so the notes have no length limit at
            // this layer.
            cmd.Parameters.Add("@Notes", SqlDbType.NVarChar, -1).Value = this.Notes;
            cmd.Parameters.Add("@ID", SqlDbType.VarChar, 10).Value = this.ID;
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUserId;
            cmd.Parameters.Add("@ClientPassword", SqlDbType.VarChar, 50).Value = this.ClientPassword;
            cmd.Parameters.Add("@ReasonNoNIN", SqlDbType.VarChar, 250).Value = this.ReasonNoNINumber;
            cmd.Parameters.Add("@PlaceOfBirth", SqlDbType.VarChar, 50).Value = this.PlaceOfBirth;
            cmd.Parameters.Add("@BirthSurname", SqlDbType.VarChar, 25).Value = this.BirthSurname;
            cmd.Parameters.Add("@EthnicOrigin", SqlDbType.VarChar, 10).Value = this.EthnicOrigin;
            cmd.Parameters.Add("@Disability", SqlDbType.VarChar, 10).Value = this.Disability;
            cmd.Parameters.Add("@Nationality", SqlDbType.VarChar, 10).Value = this.Nationality;
            cmd.Parameters.Add("@SecureID", SqlDbType.VarChar, 256).Value = this.SecureID;
            cmd.Parameters.Add("@VATNo", SqlDbType.VarChar, 15).Value = this.VATNo;
            cmd.Parameters.Add("@PaymentTerms", SqlDbType.Int).Value = this.PaymentTerms;
            cmd.Parameters.Add("@PreferredContactISOLanguageCode", SqlDbType.NChar, 3).Value = this.PreferredContactISOLanguageCode;



            // The command text and type are set after the parameters; the order does not matter as
            // long as both are set before ExecuteNonQuery.
            cmd.CommandText = "uspUpdateClient";
            cmd.CommandType = CommandType.StoredProcedure;


            try
            {
                conn.Open();

                cmd.ExecuteNonQuery();

                // Opens a second connection while this one is still open. This call runs after the
                // client row is written, and it may return without writing.
                this.UpdateCaseClientEmployment(pConn, pCaseID);

                // Returns without writing when pCaseID is 0 or Registration is empty.
                this.UpdateClientVehicle(pConn, pCaseID);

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
        /// Sends the note text with the current ID for the procedure to add to the client's notes.
        /// The Notes property is not changed or reloaded here.
        /// </summary>
        public void AppendClientNotes(string pConn, string pNewNote)
        {

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();

            cmd.Parameters.Add("@ClientID", SqlDbType.VarChar, 10).Value = this.ID;
            // The parameter size is 255 characters, smaller than the unlimited @Notes parameter
            // used by Update and Add.
            cmd.Parameters.Add("@NewNote", SqlDbType.NVarChar, 255).Value = pNewNote;



            cmd.CommandText = "uspAppendClientNotes";
            cmd.CommandType = CommandType.StoredProcedure;


            try
            {
                conn.Open();

                int retVal = 0;

                retVal = cmd.ExecuteNonQuery();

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
        /// Writes the employment row for a case, but skips the call entirely when there is nothing
        /// to write. It is public and also chained from Update and Add.
        /// </summary>
        public void UpdateCaseClientEmployment(string pConn, int pCaseID)
        {
            // Returns when the case number is 0 or every checked field is still at its default.
            // Only EmployerID, AccountantID, EmploymentStatus, Profession, PaymentPeriod, Salary,
            // AbsentFrom and StillOffWork are checked. Example: a client with only
            // PayrollReference or AbsentTo set is skipped. Profession is compared with null, so an
            // empty string counts as entered.
            if ((pCaseID == 0) || (string.IsNullOrEmpty(this.EmployerID) && string.IsNullOrEmpty(this.AccountantID) && this.EmploymentStatus == '\0' && this.Profession == null && this.PaymentPeriod == '\0' && this.Salary == 0 && this.AbsentFrom == DateTime.MinValue && this.StillOffWork == false))
            {
                return;
            }


            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();

            cmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = pCaseID;
            cmd.Parameters.Add("@ClientID", SqlDbType.VarChar, 10).Value = this.ID;
            cmd.Parameters.Add("@EmploymentStatus", SqlDbType.Char, 1).Value = this.EmploymentStatus;
            cmd.Parameters.Add("@Profession", SqlDbType.VarChar, 50).Value = this.Profession;
            cmd.Parameters.Add("@PayrollReference", SqlDbType.VarChar, 15).Value = this.PayrollReference;
            cmd.Parameters.Add("@PaymentPeriod", SqlDbType.Char, 1).Value = this.PaymentPeriod;
            cmd.Parameters.Add("@Salary", SqlDbType.Float).Value = this.Salary;

            // Empty IDs become DBNull, so an empty string is never written as a key. The same rule
            // follows for AccountantID, AccountantContactID and EmployerContactID.
            cmd.Parameters.Add("@EmployerID", SqlDbType.VarChar, 10).Value = string.IsNullOrEmpty(this.EmployerID) ? System.DBNull.Value : (object)this.EmployerID;

            if (string.IsNullOrEmpty(this.AccountantID))
            {
                cmd.Parameters.Add("@AccountantID", SqlDbType.VarChar, 10).Value = System.DBNull.Value;
            }
            else
            {
                cmd.Parameters.Add("@AccountantID", SqlDbType.VarChar, 10).Value = this.AccountantID;
            }

            if (string.IsNullOrEmpty(this.AccountantContactID))
            {
                cmd.Parameters.Add("@AccountantContactID", SqlDbType.VarChar, 10).Value = System.DBNull.Value;
            }
            else
            {
                cmd.Parameters.Add("@AccountantContactID", SqlDbType.VarChar, 10).Value = this.AccountantContactID;
            }

            cmd.Parameters.Add("@AccountantRef", SqlDbType.VarChar, 50).Value = this.AccountantRef;

            if (string.IsNullOrEmpty(this.EmployerContactID))
            {
                cmd.Parameters.Add("@EmployerContactID", SqlDbType.VarChar, 10).Value = System.DBNull.Value;
            }
            else
            {
                cmd.Parameters.Add("@EmployerContactID", SqlDbType.VarChar, 10).Value = this.EmployerContactID;
            }

            // Always sends a flag, so an unset StillOffWork is written as "N", not as null.
            if (this.StillOffWork)
            {
                cmd.Parameters.Add("@StillOffWork", SqlDbType.Char, 1).Value = "Y";
            }
            else
            {
                cmd.Parameters.Add("@StillOffWork", SqlDbType.Char, 1).Value = "N";
            }

            // Both absence dates use the same MinValue-means-null rule as DateofBirth and keep
            // only the date part.
            if (this.AbsentFrom.Date == DateTime.MinValue.Date)
            {
                cmd.Parameters.Add("@AbsentFrom", SqlDbType.DateTime).Value = System.DBNull.Value;
            }
            else
            {
                cmd.Parameters.Add("@AbsentFrom", SqlDbType.DateTime).Value = this.AbsentFrom.Date;
            }

            if (this.AbsentTo.Date == DateTime.MinValue.Date)
            {
                cmd.Parameters.Add("@AbsentTo", SqlDbType.DateTime).Value = System.DBNull.Value;
            }
            else
            {
                cmd.Parameters.Add("@AbsentTo", SqlDbType.DateTime).Value = this.AbsentTo.Date;
            }

            cmd.Parameters.Add("@EmploymentPeriod", SqlDbType.VarChar, 500).Value = this.EmploymentPeriod;


            try
            {
                cmd.CommandText = "uspUpdateCaseClientEmployement";
                cmd.CommandType = CommandType.StoredProcedure;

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
        /// Writes the vehicle registration for a case. Both the case number and a registration are
        /// required.
        /// </summary>
        public void UpdateClientVehicle(string pConn, int pCaseID)
        {

            // If there is no Registration entered then we cannot update the client vehicle
            if ((pCaseID == 0) || (string.IsNullOrEmpty(this.Registration)))
            {
                return;
            }


            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();

            cmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = pCaseID;
            cmd.Parameters.Add("@ClientID", SqlDbType.VarChar, 10).Value = this.ID;
            cmd.Parameters.Add("@Registration", SqlDbType.VarChar, 10).Value = this.Registration;

            cmd.CommandText = "uspUpdateCaseClientVehicle";
            cmd.CommandType = CommandType.StoredProcedure;

            try
            {
                conn.Open();

                int retVal = 0;

                retVal = cmd.ExecuteNonQuery();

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
        /// Gets a new ID from GetNewId, inserts the client with the same columns Update sends,
        /// checks that a row was affected, and then writes employment and vehicle data for the
        /// case. GetNewId is called outside the try block, so if it throws, ID keeps its earlier
        /// value.
        /// </summary>
        public void Add(string pConn, string pUserId, int pCaseID)
        {
            this.ID = this.GetNewId(pConn, this.Title, this.Forename, this.Surname);

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();


            if (this.DateofBirth.Date == DateTime.MinValue.Date)
            {
                cmd.Parameters.Add("@DateOfBirth", SqlDbType.DateTime).Value = System.DBNull.Value;
            }
            else
            {
                cmd.Parameters.Add("@DateOfBirth", SqlDbType.DateTime).Value = this.DateofBirth.Date;
            }

            cmd.Parameters.Add("@NINumber", SqlDbType.VarChar, 9).Value = this.NINumber;
            cmd.Parameters.Add("@HouseID", SqlDbType.VarChar, 35).Value = this.HouseID;
            cmd.Parameters.Add("@Street1", SqlDbType.VarChar, 35).Value = this.Street1;
            cmd.Parameters.Add("@Street2", SqlDbType.VarChar, 35).Value = this.Street2;
            cmd.Parameters.Add("@District", SqlDbType.VarChar, 35).Value = this.District;
            cmd.Parameters.Add("@Town", SqlDbType.VarChar, 35).Value = this.Town;
            cmd.Parameters.Add("@County", SqlDbType.VarChar, 35).Value = this.County;
            cmd.Parameters.Add("@Country", SqlDbType.VarChar, 35).Value = this.Country;
            cmd.Parameters.Add("@DVLADriverNumber", SqlDbType.VarChar, 16).Value = this.DVLADriverNumber;
            cmd.Parameters.Add("@EmailAddress", SqlDbType.VarChar, 100).Value = this.EmailAddress;
            cmd.Parameters.Add("@Fax", SqlDbType.VarChar, 20).Value = this.Fax;
            // The same single-space substitution as Update, so an unnamed client still gets a
            // non-empty forename on insert. GetNewId is given the raw Forename, which may be null.
            if (string.IsNullOrEmpty(this.Forename)) cmd.Parameters.Add("@Forename", SqlDbType.VarChar, 50).Value = " "; else cmd.Parameters.Add("@Forename", SqlDbType.VarChar, 50).Value = this.Forename;
            cmd.Parameters.Add("@Gender", SqlDbType.Char, 1).Value = this.Gender;
            cmd.Parameters.Add("@Suffix", SqlDbType.VarChar, 20).Value = this.Suffix;
            cmd.Parameters.Add("@MaritalStatus", SqlDbType.Char, 1).Value = this.MaritalStatus;
            cmd.Parameters.Add("@HomePhone", SqlDbType.VarChar, 20).Value = this.HomePhone;
            cmd.Parameters.Add("@Middlename", SqlDbType.VarChar, 25).Value = this.MiddleName;
            cmd.Parameters.Add("@Mobile", SqlDbType.VarChar, 20).Value = this.Mobile;
            cmd.Parameters.Add("@Postcode", SqlDbType.VarChar, 20).Value = this.Postcode;
            cmd.Parameters.Add("@Surname", SqlDbType.VarChar, 50).Value = this.Surname;
            cmd.Parameters.Add("@WorkExtensionNumber", SqlDbType.VarChar, 10).Value = this.WorkExtensionNumber;
            cmd.Parameters.Add("@WorkPhone", SqlDbType.VarChar, 20).Value = this.WorkPhone;
            cmd.Parameters.Add("@PreferredContactMethod", SqlDbType.Char, 1).Value = this.PreferredContactMethod;
            cmd.Parameters.Add("@PreferredContactTime", SqlDbType.VarChar, 25).Value = this.PreferredContactTime;
            cmd.Parameters.Add("@Title", SqlDbType.VarChar, 10).Value = this.Title;
            cmd.Parameters.Add("@Notes", SqlDbType.NVarChar, -1).Value = this.Notes;
            cmd.Parameters.Add("@ID", SqlDbType.VarChar, 10).Value = this.ID;
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUserId;
            cmd.Parameters.Add("@ClientPassword", SqlDbType.VarChar, 50).Value = this.ClientPassword;
            cmd.Parameters.Add("@ReasonNoNIN", SqlDbType.VarChar, 250).Value = this.ReasonNoNINumber;
            cmd.Parameters.Add("@PlaceOfBirth", SqlDbType.VarChar, 50).Value = this.PlaceOfBirth;
            cmd.Parameters.Add("@BirthSurname", SqlDbType.VarChar, 25).Value = this.BirthSurname;
            cmd.Parameters.Add("@EthnicOrigin", SqlDbType.VarChar, 10).Value = this.EthnicOrigin;
            cmd.Parameters.Add("@Disability", SqlDbType.VarChar, 10).Value = this.Disability;
            cmd.Parameters.Add("@Nationality", SqlDbType.VarChar, 10).Value = this.Nationality;
            cmd.Parameters.Add("@SecureID", SqlDbType.VarChar, 256).Value = this.SecureID;
            cmd.Parameters.Add("@VATNo", SqlDbType.VarChar, 15).Value = this.VATNo;
            cmd.Parameters.Add("@PaymentTerms", SqlDbType.Int).Value = this.PaymentTerms;
            cmd.Parameters.Add("@PreferredContactISOLanguageCode", SqlDbType.NChar, 3).Value = this.PreferredContactISOLanguageCode;


            cmd.CommandText = "uspInsertClient";
            cmd.CommandType = CommandType.StoredProcedure;

            try
            {
                conn.Open();

                int retVal = 0;

                retVal = cmd.ExecuteNonQuery();

                // A count of 0, or the -1 that ExecuteNonQuery returns when row counts are
                // switched off, is treated as a failed insert and throws with the code in the
                // message.
                if (retVal <1)
                {
                    throw new Exception("Record Not Updated - Response Code " + retVal.ToString());
                }
                this.UpdateCaseClientEmployment(pConn, pCaseID);

                this.UpdateClientVehicle(pConn, pCaseID);

            }
            catch
            {
                // Clears ID on any failure inside the try block. This includes a failure in the
                // employment or vehicle step after the insert has already returned a positive row
                // count.
                this.ID = null;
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

            string retVal = "";

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();

            cmd.Parameters.Add("@Title", SqlDbType.VarChar, 10).Value = pTitle;
            cmd.Parameters.Add("@Forename", SqlDbType.VarChar, 50).Value = pForename;
            cmd.Parameters.Add("@Surname", SqlDbType.VarChar, 50).Value = pSurname;
            // Output size is 10, which matches the 10-character @ID and @ClientID parameters used
            // elsewhere.
            SqlParameter outputID = cmd.Parameters.Add("@NewID", SqlDbType.VarChar, 10);
            outputID.Direction = ParameterDirection.Output;

            cmd.CommandText = "uspGetNewPersonID";
            cmd.CommandType = CommandType.StoredProcedure;

            try
            {
                conn.Open();

                cmd.ExecuteNonQuery();

                // Convert.ToString turns a DBNull output into an empty string, so a procedure that
                // leaves @NewID unset yields "" rather than null.
                retVal = Convert.ToString(cmd.Parameters["@NewID"].Value);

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

            return retVal;

        }

        /// <summary>
        /// Reads no instance state and delegates the whole query to Utilities.GetDataTable,
        /// returning that table unchanged.
        /// </summary>
        public DataTable GetCourtDutyClients(string pConn)
        {
            return Utilities.GetDataTable(pConn, "uspGetCourtDutyClients", null, 0);

        }



    }
}
