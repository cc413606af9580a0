/*
 * Loads and stores one user's profile, rights and session data through SQL Server stored
 * procedures, and each method opens and closes its own connection from the connection string it is
 * given. GetDetails is the main entry point: it fills the profile from one of two procedures
 * chosen by pInsightUser and checks the typed password when logging on. On the non-pInsightUser
 * path it then runs the private loaders for case types, email addresses, delegates and teams, each
 * of which replaces its list on the object. Most methods send this.ID as @UserID, so ID must be
 * set before they are called.
 */
using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.IO;
using System.Linq;
using System.Runtime.ExceptionServices;
using NorteVo;
using System.Data;
using System.Drawing;
using System.Drawing.Imaging;
using NorteVo.DevEx;

namespace SOLMELIN
{
        /// <summary>
        /// Public mutable properties plus database methods. Before GetDetails the caller sets ID,
        /// and when logging on also sets Password to the typed value; the method then overwrites
        /// many of these properties from the result set.
        /// </summary>
        public class User
        {
            public string ID { get; set; }
            public string Surname{ get; set; }
            public string Forename{ get; set; }
            public string MiddleName{ get; set; }
            public string Title{ get; set; }
            public bool FeeEarner{ get; set; }
            public bool Supervisor { get; set; }
             public string JobTitle{ get; set; }
            public decimal ChargingRate{ get; set; }
            /// <summary>
            /// Before a logon call this holds the typed password. GetDetails replaces it with the
            /// stored column 9 value once the check is done, so afterwards it no longer holds what
            /// the user entered.
            /// </summary>
            public string Password { get; set; }
            /// <summary>
            /// Set only from the reader in GetDetails and read only by its logon check, where it is
            /// compared with TDES.SHA512_Encoding1252 of the upper-cased typed Password.
            /// </summary>
            private string TempPassword { get; set; }
            public string AccessLevel{ get; set; }
            /// <summary>
            /// At logon only the exact value "Y" blocks the user; null or any other value lets the
            /// password check run.
            /// </summary>
            public string Revoked{ get; set; }
            public string EmailAddress{ get; set; }
            public string WorkPhone{ get; set; }
            public string WorkExtensionNumber { get; set; }
            public string Mobile{ get; set; }
            public string Fax { get; set; }
            public string AlternateID { get; set; }
            public string AlternatePassword { get; set; }
            public DateTime LastUpdatedTime { get; set; }
            public string LastUpdatedUser { get; set; }
            /// <summary>
            /// Filled by Convert.ToChar on a string column, which throws unless the stored value is
            /// exactly one character long.
            /// </summary>
            public char DefaultCaseType { get; set; }
            public string Grade { get; set; } 
            public string GradeNotes { get; set; }
            public byte[] Signature { get; set; }
            public bool PendLettersAndEmails{ get; set; }
            public bool IsAManager { get; set; }
            public string SecureID { get; set; }
            public byte[] Certificate { get; set; }
            public string AccessToken { get; set; }
            public string RefreshToken { get; set; }
            public DateTime? AccessTokenValidUntil { get; set; }
            public DateTime? RefreshTokenValidUntil { get; set; }
            public DateTime? LastLoginTime { get; set; }
            public string UserType { get; set; }
            public string FeeCategoryCode { get; set; }
            public string ResourceID { get; set; }
            public int OwnBranchID { get; set; }
            public DateTime LastPasswordChangeTime { get; set; }
            public bool ForcePasswordChange { get; set; }
            /// <summary>
            /// Set by StartEndShift to the value it was given; StartTime is kept only while this is
            /// "In".
            /// </summary>
            public string InOut { get; set; }
            public DateTime? StartTime { get; set; }
            /// <summary>
            /// Taken from the time-log procedure's output in StartEndShift, or from column 35 in
            /// GetDetails.
            /// </summary>
            public int AlreadySignedInMins { get; set; }
            public int cNoOfCopies { get; set; }
            public bool cViewInWord { get; set; }
            /// <summary>
            /// Stays null until GetAuthorisedCaseTypes runs, either from a non-pInsightUser
            /// GetDetails or lazily from GetChargingRate.
            /// </summary>
            public List<CodeList> AuthorisedCaseTypes { get; set; }
            public List<UserFunctionAccess> UserFunctionAccess { get; set; }
            public List<string> EmailAddresses { get; set; }
            public List<string> DelegateForUserIDs { get; set; }
            public List<Team> MemberOfTeams { get; set; }
            public bool ViewAdjustments { get; set; }
            public bool AddAdjustments { get; set; }
            public string LinkedStaffID { get; set; }

            /// <summary>
            /// Returns 0 when at least one row was read and, with pLogon, the user is not revoked
            /// and the password matched; otherwise it returns -1, which includes the case where the
            /// procedure returns no rows. pLastestAppVersion receives the version column, or 0 when
            /// that column is absent or null.
            /// </summary>
            public int GetDetails(string pConn, bool pLogon, bool pEnableMultipleUserEmails, bool pInsightUser, int pUsersAppVersion, out int pLastestAppVersion)
            {
                // Records whether the result set contains the temp-password column at all, so the
                // blank value is written back only when that column exists.
                bool lReadTempPassword = false;
                int lReturnCode = -1;
                int lLastestAppVersion = 0;

                // The connection and command are disposed in the finally block below; the reader
                // is closed only on the normal path.
                SqlConnection Conn = new SqlConnection(pConn);
                    SqlCommand Cmd = Conn.CreateCommand();
                // The two procedures return different column layouts, so almost every index read
                // below is branched on this same flag.
                if (pInsightUser)
                    Cmd.CommandText = "uspReadUsers";
                    else
                    Cmd.CommandText = "uspGetUserDetails";

                    Cmd.CommandType = CommandType.StoredProcedure;
                    Cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = this.ID;
                    Cmd.Parameters.Add("@Login", SqlDbType.Bit).Value = pLogon;
                    // Zero means the caller supplied no version, and it is sent as SQL NULL.
                    if (pUsersAppVersion == 0)
                        Cmd.Parameters.Add("@UsersAppVersionNumber", SqlDbType.Int).Value = DBNull.Value;
                    else
                        Cmd.Parameters.Add("@UsersAppVersionNumber", SqlDbType.Int).Value = pUsersAppVersion;
                
                    try
                    {
                        Conn.Open();

                        SqlDataReader Rdr = Cmd.ExecuteReader();
                        // Each row overwrites the same properties, so with several rows the last
                        // one wins, and the logon check and the sub-loads run once per row.
                        while (Rdr.Read())
                        {
                            // Replaces the caller's ID with the stored one, and the sub-loads
                            // later in this loop use that stored value.
                            if (!Rdr.IsDBNull(0)) this.ID = Rdr.GetString(0);
                            if (!Rdr.IsDBNull(1)) this.Surname = Rdr.GetString(1);
                            if (!Rdr.IsDBNull(2)) this.Forename = Rdr.GetString(2);
                            if (!Rdr.IsDBNull(3)) this.MiddleName = Rdr.GetString(3);
                            if (!Rdr.IsDBNull(4)) this.Title = Rdr.GetString(4);
                        // Columns 5 and 6 mean different flags in each layout: view and add
                        // adjustments here, fee earner and supervisor below. Only "Y" gives true,
                        // any other non-null value gives false, and null leaves the earlier value
                        // unchanged.
                        if (pInsightUser)
                        {
                            if (!Rdr.IsDBNull(5))
                            {
                                if (Rdr.GetString(5) == "Y")
                                    this.ViewAdjustments = true;
                                else
                                    this.ViewAdjustments = false;
                            }
                                if (!Rdr.IsDBNull(6))
                            {
                                if (Rdr.GetString(6) == "Y")
                                    this.AddAdjustments = true;
                                else
                                    this.AddAdjustments = false;
                            }
                        }
                            else
                        {
                            if (!Rdr.IsDBNull(5))
                            {
                                if (Rdr.GetString(5) == "Y")
                                    this.FeeEarner = true;
                                else
                                    this.FeeEarner = false;
                            }
                            if (!Rdr.IsDBNull(6))
                            {
                                if (Rdr.GetString(6) == "Y")
                                    this.Supervisor = true;
                                else
                                    this.Supervisor = false;
                            }
                        }
                            if (!Rdr.IsDBNull(7)) this.JobTitle = Rdr.GetString(7);
                            if (!Rdr.IsDBNull(8))
                            {
                                // Column 8 is a float in the pInsightUser layout and SQL money
                                // otherwise. For example, a float 125.5 becomes 125.5m through the
                                // decimal cast.
                                if (pInsightUser)
                                    this.ChargingRate = (decimal)Rdr.GetFloat(8);
                                else
                                    this.ChargingRate = Rdr.GetSqlMoney(8).Value;
                            }

                            // Column 9, the stored password value, is skipped here and read only
                            // after the logon check, so the check still compares against the typed
                            // Password.
                            if (!Rdr.IsDBNull(10)) this.AccessLevel = Rdr.GetString(10);
                            if (!Rdr.IsDBNull(11)) this.Revoked = Rdr.GetString(11);
                            if (!Rdr.IsDBNull(12)) this.EmailAddress = Rdr.GetString(12);
                            if (!Rdr.IsDBNull(13)) this.WorkPhone = Rdr.GetString(13);
                            if (!Rdr.IsDBNull(14)) this.WorkExtensionNumber = Rdr.GetString(14);
                            if (!Rdr.IsDBNull(15)) this.Mobile = Rdr.GetString(15);
                            if (!Rdr.IsDBNull(16)) this.Fax = Rdr.GetString(16);
                            
                            // Column 19 is the branch ID in both layouts, so it is read before the
                            // layouts split.
                            if (!Rdr.IsDBNull(19)) this.OwnBranchID = Rdr.GetInt32(19);

                            if (pInsightUser)
                            {
                                if (!Rdr.IsDBNull(17)) this.LastUpdatedTime = Rdr.GetDateTime(17);
                                if (!Rdr.IsDBNull(18)) this.LastUpdatedUser = Rdr.GetString(18);
                            
                            if (!Rdr.IsDBNull(20)) this.LinkedStaffID = Rdr.GetString(20);
                            // Columns from 21 on are read only when the result set is wider than
                            // 21 columns. The temp-password and fee-category columns each have
                            // their own FieldCount guard, so narrower result sets leave those
                            // properties untouched.
                            if (Rdr.FieldCount > 21)
                            {
                                if (!Rdr.IsDBNull(21)) lLastestAppVersion = Rdr.GetInt32(21);
                                if (!Rdr.IsDBNull(22)) this.LastLoginTime = Rdr.GetDateTime(22);
                                if (!Rdr.IsDBNull(23)) this.UserType = Rdr.GetString(23);
                                if (Rdr.FieldCount > 24 && !Rdr.IsDBNull(24)) this.TempPassword = Rdr.GetString(24);
                                // Set whenever column 24 exists, even when its value is null; this
                                // flag allows the write-back after a successful logon.
                                if (Rdr.FieldCount > 24) lReadTempPassword = true;
                                if (Rdr.FieldCount > 25 && !Rdr.IsDBNull(25)) this.FeeCategoryCode = Rdr.GetString(25);
                            }
                        }
                            else
                        {
                            // In this layout columns 17 and 18 hold the alternate credentials, and
                            // the last-updated columns move to 20 and 21.
                            if (!Rdr.IsDBNull(17)) this.AlternateID = Rdr.GetString(17);
                            if (!Rdr.IsDBNull(18)) this.AlternatePassword = Rdr.GetString(18);
                            if (!Rdr.IsDBNull(20)) this.LastUpdatedTime = Rdr.GetDateTime(20);
                            if (!Rdr.IsDBNull(21)) this.LastUpdatedUser = Rdr.GetString(21);
                            if (!Rdr.IsDBNull(22)) this.DefaultCaseType = Convert.ToChar(Rdr.GetString(22));
                            if (!Rdr.IsDBNull(23)) this.Grade = Rdr.GetString(23);
                            if (!Rdr.IsDBNull(24)) this.GradeNotes = Rdr.GetString(24);
                            if (!Rdr.IsDBNull(25)) this.ResourceID = Rdr.GetValue(25).ToString();
                            if (!Rdr.IsDBNull(26)) this.PendLettersAndEmails = Rdr.GetBoolean(26);
                            if (!Rdr.IsDBNull(27)) this.LastPasswordChangeTime = Rdr.GetDateTime(27);
                            if (!Rdr.IsDBNull(28)) this.ForcePasswordChange = Rdr.GetBoolean(28);
                            if (!Rdr.IsDBNull(29)) this.InOut = Rdr.GetString(29);
                            if (!Rdr.IsDBNull(30)) this.IsAManager = Rdr.GetBoolean(30);

                            if (!Rdr.IsDBNull(31)) this.SecureID = Rdr.GetString(31);
                            if (!Rdr.IsDBNull(32)) this.Certificate = Utils.GetBytesFromSQLReader(Rdr, 32);
                            // Column 33 holds the latest application version that column 21 holds
                            // in the other layout, and it goes to the out parameter rather than a
                            // property.
                            if (!Rdr.IsDBNull(33)) lLastestAppVersion = Rdr.GetInt32(33);
                            if (!Rdr.IsDBNull(34)) this.StartTime = Rdr.GetDateTime(34);
                            if (!Rdr.IsDBNull(35)) this.AlreadySignedInMins = Rdr.GetInt32(35);
                            if (!Rdr.IsDBNull(36)) this.AccessToken = Rdr.GetString(36);
                            if (!Rdr.IsDBNull(37)) this.RefreshToken = Rdr.GetString(37);
                            if (!Rdr.IsDBNull(38)) this.AccessTokenValidUntil = Rdr.GetDateTime(38);
                            if (!Rdr.IsDBNull(39)) this.RefreshTokenValidUntil = Rdr.GetDateTime(39);
                            if (!Rdr.IsDBNull(40)) this.LastLoginTime = Rdr.GetDateTime(40);
                            if (!Rdr.IsDBNull(41)) this.UserType = Rdr.GetString(41);
                            // Same rule as the other layout, moved to column 42: the temp-password
                            // column counts as present even when its value is null.
                            if (Rdr.FieldCount > 42 && !Rdr.IsDBNull(42)) this.TempPassword = Rdr.GetString(42);
                            if (Rdr.FieldCount > 42) lReadTempPassword = true;
                            if (Rdr.FieldCount > 43 && !Rdr.IsDBNull(43)) this.FeeCategoryCode = Rdr.GetString(43);
                        }


                        // Logon                
                        if (pLogon)
                            {                            
                                // A revoked user always gets -1 and no password comparison is
                                // made; for a non-pInsightUser the function-access load below
                                // still runs.
                                if (this.Revoked == "Y")
                                {
                                    lReturnCode = -1;
                                }
                            else
                                {
                                    // Check password
                                    if (!Rdr.IsDBNull(9) && ((!pInsightUser && ((!string.IsNullOrWhiteSpace(this.TempPassword) && this.TempPassword != TDES.SHA512_Encoding1252(this.Password.ToUpper())) || (string.IsNullOrWhiteSpace(this.TempPassword) && Rdr.GetString(9) != TDES.SHA512_Unicode(this.Password.ToUpper())))) || (pInsightUser && ((!string.IsNullOrWhiteSpace(this.TempPassword) && this.TempPassword != TDES.SHA512_Encoding1252(this.Password.ToUpper())) || (string.IsNullOrWhiteSpace(this.TempPassword) && Rdr.GetString(9) != TDES.EncryptString(this.Password.ToUpper()))))))
                                    {
                                        // Mismatch path. The comparison runs only when column 9 is
                                        // non-null. When TempPassword holds a value, it must equal
                                        // TDES.SHA512_Encoding1252 of the upper-cased typed
                                        // Password. Otherwise column 9 must equal
                                        // TDES.SHA512_Unicode of it, or TDES.EncryptString of it
                                        // for pInsightUser. Because of the upper-casing, the case
                                        // of the typed password does not matter.
                                        lReturnCode = -1;
                                    }
                                    else
                                    {                                    
                                        // The match succeeded with the typed Password still
                                        // unchanged, which lets the write-back below hash it.
                                        lReturnCode = 0;
                                        // When the temp-password column exists but is blank, the
                                        // SHA512_Encoding1252 form of the typed password is saved
                                        // for this user through Utilities.UpdateUserTempPassword.
                                        if (lReadTempPassword && string.IsNullOrWhiteSpace(this.TempPassword))
                                        {
                                            Utilities.UpdateUserTempPassword(pConn, this.ID, TDES.SHA512_Encoding1252(this.Password.ToUpper()));
                                        }
                                    }
                                }
                                // Function access is loaded on every non-pInsightUser logon,
                                // whatever the outcome of the check, and never when pLogon is
                                // false.
                                if (!pInsightUser)
                                    GetUserFunctionAccess(pConn);
                            }
                        else
                            {
                                // Without pLogon, reading a row is enough for success, and no
                                // password is compared.
                                lReturnCode = 0;
                            }

                        if (!Rdr.IsDBNull(9))
                        {
                            // Only now is the typed password replaced with the stored value, after
                            // the check above has used it. Callers should not expect Password to
                            // hold the entered text after this call.
                            this.Password = Rdr.GetString(9);
                        }                        

                        // Each of these loads opens its own new connection while this reader is
                        // still open on the outer one, and each replaces its list on the object.
                        if (!pInsightUser)
                        {
                            GetAuthorisedCaseTypes(pConn);
                            GetEmailAddresses(pConn, pEnableMultipleUserEmails);
                            GetDelegateForUserIDs(pConn);
                            GetTeamsForUser(pConn);
                        }
                    }
                        
                        // Reached only when no exception occurred; on the error path the reader is
                        // left to the connection's disposal in finally.
                        Rdr.Close();
                    }
                    catch
                    {
                        throw;
                    }
                finally
                {
                    // Runs both after success and after the rethrow above, so the connection is
                    // released even when a read or a sub-load throws.
                    Conn.Close();
                    Conn.Dispose();
                    Conn = null;
                    Cmd.Dispose();
                    Cmd = null;
                }

            // The out value is assigned only on the normal return path.
            pLastestAppVersion = lLastestAppVersion;
            return lReturnCode;
            }

        /// <summary>
        /// Starts from the user's own ChargingRate and overrides it with the Rate of the first
        /// authorised case type whose Code equals pCaseType. When pCaseChargingRateCount is
        /// positive, it overrides again with a case-specific rate from the database, if one exists.
        /// Example: ChargingRate 150, case type rate 180 and case rate 200 gives 200; with a count
        /// of 0 it gives 180; with no matching type and a count of 0 it gives 150.
        /// </summary>
        public decimal GetChargingRate(string pConn, int pCaseID, string pCaseType, int pCaseChargingRateCount)
        {
            decimal lChargingRate = ChargingRate;

            try
            {

                // Loads the case types lazily when GetDetails has not filled them, for example
                // after a pInsightUser load or on a new object with only ID set.
                if (AuthorisedCaseTypes == null || AuthorisedCaseTypes.Count == 0)
                {
                    GetAuthorisedCaseTypes(pConn);
                }

                lChargingRate = (AuthorisedCaseTypes.Where(ct => ct.Code == pCaseType).FirstOrDefault())?.Rate ?? ChargingRate;

                // pCaseChargingRateCount only decides whether the extra query runs; its size is
                // not otherwise used.
                if (pCaseChargingRateCount > 0)
                {
                    SqlConnection Conn = new SqlConnection(pConn);
                    SqlCommand cmd = Conn.CreateCommand();
                    cmd.CommandText = "uspGetCaseChargingRate";
                    cmd.CommandType = CommandType.StoredProcedure;
                    cmd.Parameters.Add("@CaseID", SqlDbType.Int, 50).Value = pCaseID;
                    cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = this.ID;

                    try
                    {
                        Conn.Open();
                        // A null result (no row) or DBNull keeps the rate chosen above. The value
                        // is cast straight to decimal, so the procedure's column must be
                        // decimal-typed or the cast throws.
                        if (cmd.ExecuteScalar() != null && cmd.ExecuteScalar() != DBNull.Value)
                        {
                            lChargingRate = (decimal)cmd.ExecuteScalar();
                        }
                    }
                    catch
                    {
                        throw;
                    }
                    finally
                    {
                        Conn.Close();
                        Conn.Dispose();
                        Conn = null;
                        cmd.Dispose();
                        cmd = null;
                    }
                }
            }
            catch (Exception)
            {
                throw;
            }

            return lChargingRate;
        }                
        /// <summary>
        /// Returns the stored signature bytes or, when there are none, a 1x1 white JPEG, so callers
        /// get image bytes rather than null.
        /// </summary>
        public byte[] GetSignature(string pConn)
        {
            byte[] lReturnValue = null;

            SqlConnection Conn = new SqlConnection(pConn);
            SqlCommand cmd = Conn.CreateCommand();
            cmd.CommandText = "uspGetUserSignature";
            cmd.CommandType = CommandType.StoredProcedure;
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = this.ID;

            try
            {
                Conn.Open();
                if(cmd.ExecuteScalar() != null && cmd.ExecuteScalar() != DBNull.Value)
                {
                    lReturnValue = (byte[])cmd.ExecuteScalar();
                }
                else
                {
                    using (MemoryStream imageStream = new MemoryStream()) // Write default image to stream (white)
                    {
                        // A single white pixel gives the smallest valid image; JPEG encoding keeps
                        // the format consistent for whatever embeds the result.
                        var bitmap = new Bitmap(1, 1);
                        bitmap.SetPixel(0, 0, Color.White);
                        bitmap.Save(imageStream, ImageFormat.Jpeg);
                        lReturnValue = imageStream.ToArray();
                    }
                }
            }
            catch
            {
                throw;
            }
            finally
            {
                Conn.Close();
                Conn.Dispose();
                Conn = null;
                cmd.Dispose();
                cmd = null;
            }

            return lReturnValue;
        }
        public int ChangeUserPassword(string pConn, string pOldPassword, string pNewpassword)
        {
            int lReturnCode = 0;

            SqlConnection Conn = new SqlConnection(pConn);
            SqlCommand cmd = Conn.CreateCommand();
            cmd.CommandText = "uspChangeUserPassword";
            cmd.CommandType = CommandType.StoredProcedure;
            cmd.Parameters.Add("@ID", SqlDbType.VarChar, 50).Value = this.ID;
            // Always sent as false from this class.
            cmd.Parameters.Add("@CMCPortalUser", SqlDbType.Bit, 50).Value = false;
            cmd.Parameters.Add("@OldPassword", SqlDbType.NVarChar, 128).Value = pOldPassword;
            cmd.Parameters.Add("@NewPassword", SqlDbType.NVarChar, 128).Value = pNewpassword;
            SqlParameter Returncode = cmd.Parameters.Add("@Returncode", SqlDbType.Int);
            Returncode.Direction = ParameterDirection.Output;

            try
            {
                Conn.Open();
                cmd.ExecuteNonQuery();                
                // Convert.ToInt32 turns the output value into the return code.
                lReturnCode = Convert.ToInt32(cmd.Parameters["@ReturnCode"].Value);
            }
            catch
            {
                throw;
            }
            finally
            {
                Conn.Close();
                Conn.Dispose();
                Conn = null;
                cmd.Dispose();
                cmd = null;
            }

            return lReturnCode;
        }
        /// <summary>
        /// Replaces UserFunctionAccess with one entry per returned row. The list is created before
        /// the query, so it is empty rather than null when no rows come back. None of the four
        /// columns is checked for null, so a null in any of them throws.
        /// </summary>
        private void GetUserFunctionAccess(string pConn)
        {
            UserFunctionAccess = new List<UserFunctionAccess>();

            SqlConnection Conn = new SqlConnection(pConn);
            SqlCommand cmd = Conn.CreateCommand();
            cmd.CommandText = "uspGetUserFunctionAccess";
            cmd.CommandType = CommandType.StoredProcedure;
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = this.ID;

            try
            {                
                Conn.Open();
                SqlDataReader Rdr = cmd.ExecuteReader();
                while (Rdr.Read())
                {
                    UserFunctionAccess lUserFunctionAccess = new UserFunctionAccess();
                    lUserFunctionAccess.FunctionID = Rdr.GetInt32(0);                    
                    lUserFunctionAccess.FunctionName = Rdr.GetString(1);
                    lUserFunctionAccess.SystemID = Rdr.GetString(2);
                    lUserFunctionAccess.AccessType = Rdr.GetString(3);
                    UserFunctionAccess.Add(lUserFunctionAccess);
                }
                Rdr.Close();
            }
            catch
            {
                throw;
            }
            finally
            {
                Conn.Close();
                Conn.Dispose();
                Conn = null;
                cmd.Dispose();
                cmd = null;
            }
        }

        /// <summary>
        /// Each row becomes a CodeList built from columns 0, 3, 2 and 1, with a fixed 0 and null.
        /// Column 2 is read as a decimal, and GetChargingRate later matches case types by Code and
        /// reads their Rate.
        /// </summary>
        private void GetAuthorisedCaseTypes(string pConn)
        {
            AuthorisedCaseTypes = new List<CodeList>();
            
            SqlConnection Conn = new SqlConnection(pConn);
            SqlCommand cmd = Conn.CreateCommand();
            cmd.CommandText = "uspGetUsersAuthorisedCaseTypes";
            cmd.CommandType = CommandType.StoredProcedure;
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = this.ID;

            try
            {
                Conn.Open();
                SqlDataReader Rdr = cmd.ExecuteReader();
                while (Rdr.Read())
                {
                    AuthorisedCaseTypes.Add(new CodeList(Rdr.GetString(0), Rdr.GetString(3), Rdr.GetDecimal(2), 0, Rdr.GetString(1), null));
                }
                Rdr.Close();
            }
            catch
            {
                throw;
            }
            finally
            {
                Conn.Close();
                Conn.Dispose();
                Conn = null;
                cmd.Dispose();
                cmd = null;
            }
        }
        /// <summary>
        /// With multiple emails off, the list holds only EmailAddress, and it is added even when
        /// null. Otherwise it holds every address the procedure returns, and EmailAddress is not
        /// added by this code.
        /// </summary>
        public void GetEmailAddresses(string pConn, bool pEnableMultipleUserEmails)
        {
            EmailAddresses = new List<string>();

            if (!pEnableMultipleUserEmails)
            {
                EmailAddresses.Add(this.EmailAddress);
                return;
            }

            SqlConnection Conn = new SqlConnection(pConn);
            SqlCommand cmd = Conn.CreateCommand();
            cmd.CommandText = "uspGetUsersEmailAddresses";
            cmd.CommandType = CommandType.StoredProcedure;
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = this.ID;

            try
            {
                Conn.Open();
                SqlDataReader Rdr = cmd.ExecuteReader();
                while (Rdr.Read())
                {
                    EmailAddresses.Add(Rdr.GetString(0));
                }
                Rdr.Close();
            }
            catch
            {
                throw;
            }
            finally
            {
                Conn.Close();
                Conn.Dispose();
                Conn = null;
                cmd.Dispose();
                cmd = null;
            }
        }
        /// <summary>
        /// Replaces DelegateForUserIDs with the first column of each row returned for this user.
        /// </summary>
        private void GetDelegateForUserIDs(string pConn)
        {
            DelegateForUserIDs = new List<string>();

            SqlConnection Conn = new SqlConnection(pConn);
            SqlCommand cmd = Conn.CreateCommand();
            cmd.CommandText = "uspGetUserDelegates";
            cmd.CommandType = CommandType.StoredProcedure;
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = this.ID;

            try
            {
                Conn.Open();
                SqlDataReader Rdr = cmd.ExecuteReader();
                while (Rdr.Read())
                {
                    DelegateForUserIDs.Add(Rdr.GetString(0));
                }
                Rdr.Close();
            }
            catch
            {
                throw;
            }
            finally
            {
                Conn.Close();
                Conn.Dispose();
                Conn = null;
                cmd.Dispose();
                cmd = null;
            }
        }
        /// <summary>
        /// Builds a Team from each row's ID, name and active flag; the three columns are read
        /// without null checks.
        /// </summary>
        private void GetTeamsForUser(string pConn)
        {
            MemberOfTeams = new List<Team>();

            SqlConnection Conn = new SqlConnection(pConn);
            SqlCommand cmd = Conn.CreateCommand();
            cmd.CommandText = "uspGetUserTeams";
            cmd.CommandType = CommandType.StoredProcedure;
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = this.ID;

            try
            {
                Conn.Open();
                SqlDataReader Rdr = cmd.ExecuteReader();
                while (Rdr.Read())
                {
                    Team cTeam = new Team();
                    cTeam.ID = Rdr.GetInt32(0);
                    cTeam.Name = Rdr.GetString(1);
                    cTeam.Active = Rdr.GetBoolean(2);
                    MemberOfTeams.Add(cTeam);
                }
                Rdr.Close();
            }
            catch
            {
                throw;
            }
            finally
            {
                Conn.Close();
                Conn.Dispose();
                Conn = null;
                cmd.Dispose();
                cmd = null;
            }
        }

        /// <summary>
        /// Saves a Resource in two passes. The first saves it with ResourceID "0" so that
        /// Resource.Update can assign a UniqueID. Only when that ID is above 0 is the resource
        /// saved again, with ResourceID set from DevExUtils.DexEvAppointmentResource of that ID.
        /// Returns UniqueID as it stands after the saves.
        /// </summary>
        public int AddResource(string pConn)
        {
            Resource lResource = new Resource();
            lResource.UniqueID = 0;
            // The name is Forename and Surname joined by one space, and a null part becomes empty;
            // for example Forename "Ann" with a null Surname gives "Ann ".
            lResource.ResourceName = this.Forename + " " + this.Surname;
            lResource.ResourceID = "0";
            lResource.ResourceID2 = this.ID;
            lResource.ResourceType = "User";
            lResource.Update(pConn);

            if (lResource.UniqueID > 0)
            {
                string lAppointmentResource = DevExUtils.DexEvAppointmentResource(lResource.UniqueID);
                lResource.ResourceID = lAppointmentResource;
                lResource.ResourceType = "User";
                lResource.Update(pConn);
            }
            return lResource.UniqueID;
        }

        /// <summary>
        /// Sends pInOut to the time-log procedure and mirrors the result on the object.
        /// AlreadySignedInMins comes from the output, and InOut is set to pInOut. StartTime is
        /// taken from the output only when pInOut is exactly "In" (the comparison is
        /// case-sensitive) and is cleared for any other value. Returns true on every normal exit,
        /// and failures surface as exceptions.
        /// </summary>
        public bool StartEndShift(string pConn, string pInOut)
        {
            SqlConnection Conn = new SqlConnection(pConn);
            SqlCommand cmd = Conn.CreateCommand();
            cmd.CommandType = CommandType.StoredProcedure;
            cmd.CommandText = "uspStartStopUserTimeLog";
            // The parameter is three characters wide, which fits "In" and "Out".
            cmd.Parameters.Add("@InOut", SqlDbType.VarChar, 3).Value = pInOut;
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = this.ID;
            SqlParameter AlreadySignedInMins = cmd.Parameters.Add("@AlreadySignedInMins", SqlDbType.Int);
            AlreadySignedInMins.Direction = ParameterDirection.Output;
            SqlParameter StartTime = cmd.Parameters.Add("@StartTime", SqlDbType.DateTime);
            StartTime.Direction = ParameterDirection.Output;

            try
            {
                Conn.Open();
                cmd.ExecuteNonQuery();
                this.AlreadySignedInMins = Convert.ToInt32(cmd.Parameters["@AlreadySignedInMins"].Value);
                this.InOut = pInOut;
                if (pInOut == "In")
                    this.StartTime = Convert.ToDateTime(cmd.Parameters["@StartTime"].Value);
                else
                    this.StartTime = null;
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
                cmd.Dispose();
                cmd = null;
            }

            return true;
        }

        /// <summary>
        /// Writes the two tokens and their expiry times exactly as they are on the object. Returns
        /// true on every normal exit, and database errors propagate.
        /// </summary>
        public bool UpdateAccessToken(string pConn)
        {
            SqlConnection Conn = new SqlConnection(pConn);
            SqlCommand cmd = Conn.CreateCommand();
            cmd.CommandType = CommandType.StoredProcedure;
            cmd.CommandText = "uspUpdateUserAccessToken";
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = this.ID;
            cmd.Parameters.Add("@AccessToken", SqlDbType.NVarChar, 50).Value = this.AccessToken;
            cmd.Parameters.Add("@RefreshToken", SqlDbType.NVarChar, 50).Value = this.RefreshToken;
            cmd.Parameters.Add("@AccessTokenValidUntil", SqlDbType.DateTime).Value = this.AccessTokenValidUntil;
            cmd.Parameters.Add("@RefreshTokenValidUntil", SqlDbType.DateTime).Value = this.RefreshTokenValidUntil;
            try
            {
                Conn.Open();
                cmd.ExecuteNonQuery();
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
                cmd.Dispose();
                cmd = null;
            }

            return true;
        }

        /// <summary>
        /// Returns the fee-earner case count, the supervisor case count and the task count, in that
        /// order, from the procedure's three output parameters.
        /// </summary>
        public (int,int,int) GetUserCasesAndTaskCount(string pConn)
        {
            int TotalFECases = -1;
            int TotalSupervisorCases = -1;
            int TotalTasks = -1;

            SqlConnection Conn = new SqlConnection(pConn);
            SqlCommand cmd = Conn.CreateCommand();
            cmd.CommandText = "uspGetUserCaseAndTaskCount";
            cmd.CommandType = CommandType.StoredProcedure;
            cmd.Parameters.Clear();
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = this.ID;
            SqlParameter p1 = cmd.Parameters.Add("@TotalFECases", SqlDbType.Int);
            p1.Direction = ParameterDirection.Output;
            SqlParameter p2 = cmd.Parameters.Add("@TotalSupervisorCases", SqlDbType.Int);
            p2.Direction = ParameterDirection.Output;
            SqlParameter p3 = cmd.Parameters.Add("@TotalTasks", SqlDbType.Int);
            p3.Direction = ParameterDirection.Output;

            
            try
            {
                Conn.Open();

                // To cure the arithmetic exception problem, force ARITHABORT On
                SqlCommand SetArithabrtOnCmd = new SqlCommand("Set ARITHABORT On", Conn);
                // Runs on the same open connection before the procedure, so the session setting is
                // in force for that call.
                SetArithabrtOnCmd.ExecuteNonQuery();
                
                // The outputs are read only after ExecuteNonQuery has completed, which is when the
                // provider fills them.
                cmd.ExecuteNonQuery();
                TotalFECases = Convert.ToInt32(cmd.Parameters["@TotalFECases"].Value);
                TotalSupervisorCases = Convert.ToInt32(cmd.Parameters["@TotalSupervisorCases"].Value);
                TotalTasks = Convert.ToInt32(cmd.Parameters["@TotalTasks"].Value);
            }
            catch
            {
                TotalFECases = 0;
                TotalSupervisorCases = 0;
                TotalTasks = 0;
                throw;
            }
            finally
            {
                Conn.Close();
                Conn.Dispose();
                Conn = null;
                cmd.Dispose();
                cmd = null;
            }

            return (TotalFECases, TotalSupervisorCases, TotalTasks );
        }

        /// <summary>
        /// Looks up a user by email address. If at least one row matches, it copies ID, Forename
        /// and Surname from it and returns true, and with several matches the last row wins. With
        /// no match the object is unchanged and false is returned. The direct casts throw if any of
        /// the three columns is null.
        /// </summary>
        public bool GetUserIDByEmailAddress(string pConn, string pEmailAddress)
        {
            bool lReturnCode = false;

            SqlConnection Conn = new SqlConnection(pConn);
            SqlCommand cmd = Conn.CreateCommand();
            cmd.CommandText = "uspGetUserIDByEmailAddress";
            cmd.CommandType = CommandType.StoredProcedure;
            cmd.Parameters.Add("@EmailAddress", SqlDbType.NVarChar, 100).Value = pEmailAddress;

            try
            {
                Conn.Open();
                SqlDataReader Rdr = cmd.ExecuteReader();
                while (Rdr.Read())
                {
                    lReturnCode = true;
                    ID = (string)Rdr["ID"];
                    Forename = (string)Rdr["Forename"];
                    Surname = (string)Rdr["Surname"];
                }               
                Rdr.Close();
            }
            catch
            {
                throw;
            }
            finally
            {
                Conn.Close();
                Conn.Dispose();
                Conn = null;
                cmd.Dispose();
                cmd = null;
            }

            return lReturnCode;
        }
    }
}
