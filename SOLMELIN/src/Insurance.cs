/*
 * Inserts, rewrites, deletes and loads insurance policy records through stored procedures, and
 * each public method opens and closes its own SqlConnection from the connection string it is
 * given. Add and Update write the policy and then, depending on the entity string, link it to a
 * case defendant or to a client or person, so CaseID and PersonID must be set before those calls
 * for the link to happen. The three Read methods blank the properties, fill them from the result
 * rows and return how many rows came back. A DateTime.MinValue date and an empty claim handler are
 * written as database nulls, and LegalExpenses is written as Y or N.
 */
using System;
using System.Web;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using System.Security.Cryptography;
using VELRIDEX;

namespace SOLMELIN
{
    /// <summary>
    /// Mutable policy record. ID is the database key: Add and the Read methods fill it, and Update,
    /// Delete and the linking methods send it back to identify the row.
    /// </summary>
    public class Insurance
    {
        public int ID { get; set; }
        public string InsuranceCompanyID { get; set; }
        public string PolicyNumber { get; set; }
        public char PolicyType { get; set; }
        public float PolicyExcess {  get; set; }
        public DateTime PolicyStartDate {  get; set; }
        public DateTime PolicyEndDate {  get; set; }
        public string ClaimRefNo {  get; set; }
        public string ClaimHandler {  get; set; }
        public bool LegalExpenses {  get; set; }
        public char Cover {  get; set; }
        public float LevelOfCover {  get; set; }
        /// <summary>
        /// Add and Update do not write CaseID and PersonID to the policy row itself. They drive the
        /// linking calls that follow and the reads.
        /// </summary>
        public int CaseID { get; set; }
        public string PersonID { get; set; }

        public void Add(string pConn, string pEntity, string pUserID)
        {
            SqlConnection mConn = new SqlConnection(pConn);
            SqlCommand mCommand = mConn.CreateCommand();

            mCommand.Parameters.Add("@InsuranceCompanyID", SqlDbType.VarChar, 10).Value = InsuranceCompanyID;
            mCommand.Parameters.Add("@PolicyNumber", SqlDbType.VarChar, 20).Value = PolicyNumber;
            mCommand.Parameters.Add("@PolicyType", SqlDbType.Char, 1).Value = PolicyType;
            mCommand.Parameters.Add("@PolicyExcess", SqlDbType.Real).Value = PolicyExcess;
            // DateTime.MinValue is the unset marker, the same value the Read methods leave when
            // the column is null, so it is sent as a database null. Any other value is cut to
            // midnight by .Date, so a start at 14:30 is stored as 00:00 on the same day.
            if (PolicyStartDate == DateTime.MinValue)
            {
                mCommand.Parameters.Add("@PolicyStartDate", SqlDbType.DateTime).Value = DBNull.Value;
            }
            else
            {
                mCommand.Parameters.Add("@PolicyStartDate", SqlDbType.DateTime).Value = PolicyStartDate.Date;
            }
            if (PolicyEndDate == DateTime.MinValue)
            {
                mCommand.Parameters.Add("@PolicyEndDate", SqlDbType.DateTime).Value = DBNull.Value;
            }
            else
            {
                mCommand.Parameters.Add("@PolicyEndDate", SqlDbType.DateTime).Value = PolicyEndDate.Date;
            }
            mCommand.Parameters.Add("@ClaimRefNo", SqlDbType.VarChar, 50).Value = ClaimRefNo;
            // Null and empty handlers both become a database null. ClaimRefNo gets no such mapping
            // and is sent as given.
            if (ClaimHandler == null || string.IsNullOrEmpty(ClaimHandler))
            {
                mCommand.Parameters.Add("@ClaimHandler", SqlDbType.VarChar, 10).Value = DBNull.Value;
            }
            else
            {
                mCommand.Parameters.Add("@ClaimHandler", SqlDbType.VarChar, 10).Value = ClaimHandler;
            }
            // The bool is stored as a one-character flag, Y for true and N for false, and the Read
            // methods turn it back into a bool.
            if (LegalExpenses)
            {
                mCommand.Parameters.Add("@LegalExpenses", SqlDbType.Char, 1).Value = "Y";
            }
            else
            {
                mCommand.Parameters.Add("@LegalExpenses", SqlDbType.Char, 1).Value = "N";
            }
            mCommand.Parameters.Add("@Cover", SqlDbType.Char, 1).Value = Cover;
            mCommand.Parameters.Add("@LevelOfCover", SqlDbType.Real).Value = LevelOfCover;
            mCommand.Parameters.Add("@User", SqlDbType.NVarChar, 50).Value = pUserID;
            // Output parameter that the procedure fills with the new row's key; its value is read
            // only after ExecuteNonQuery returns.
            SqlParameter mParam = mCommand.Parameters.Add("@Identity", SqlDbType.Int);
            mParam.Direction = ParameterDirection.Output;

            mCommand.CommandText = "uspInsertInsurance";
            mCommand.CommandType = CommandType.StoredProcedure;

            try
            {
                mConn.Open();
                mCommand.ExecuteNonQuery();
                // ID has to be set here before linking, because both link procedures receive it as
                // @ID.
                ID = Convert.ToInt32(mCommand.Parameters["@Identity"].Value);
            }
            catch (Exception mExc)
            {
                // A failure in opening, executing or reading the key is wrapped with the entity
                // and company in the message, and the original exception is kept as the inner
                // exception.
                throw new Exception("pEntity: " + pEntity + "InsuranceCompanyID:" + InsuranceCompanyID.ToString() + " ", mExc);
            }
            finally
            {
                // Runs whether or not the insert succeeded, so the connection is released before
                // any exception leaves the method.
                mConn.Close();
                mConn.Dispose();
                mConn = null;
                mCommand.Dispose();
                mCommand = null;
            }
            // "Defendant" links to the case defendant, "ClientFunding" and "ClientMemberOrg" get
            // no link here, and every other entity name goes to the client or person link. Each
            // link opens a new connection after the insert's connection has closed, so insert and
            // link are separate calls with no shared transaction in this code.
            if (pEntity == "Defendant")
            {
                // Passes the CaseID property; Update passes its pCaseID argument at the same
                // point.
                UpdateDefendantInsurance(pConn,CaseID);
            }
            else if (pEntity != "ClientFunding" && pEntity != "ClientMemberOrg")
            {
                UpdateClientInsurance(pConn, pEntity);
            }
        }

        /// <summary>
        /// Links the policy in ID to case CaseID and to either a client or another person through
        /// uspUpdateClientInsurance.
        /// </summary>
        public void UpdateClientInsurance(string pConn, string pEntity)
        {
            // Returns before any connection is opened when there is no person to link.
            if (PersonID == null || string.IsNullOrEmpty(PersonID)) { return; }
            SqlConnection mConn = new SqlConnection(pConn);
            SqlCommand mCommand = mConn.CreateCommand();

            mCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            mCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;

            // Exactly one of @ClientID and @PersonID carries PersonID. "Client" fills @ClientID,
            // any other entity name fills @PersonID, and the other parameter is sent as null.
            if (pEntity == "Client")
            {
                mCommand.Parameters.Add("@ClientID", SqlDbType.VarChar, 10).Value = PersonID;
                mCommand.Parameters.Add("@PersonID", SqlDbType.VarChar, 10).Value = DBNull.Value;
            }
            else
            {
                mCommand.Parameters.Add("@ClientID", SqlDbType.VarChar, 10).Value = DBNull.Value;
                mCommand.Parameters.Add("@PersonID", SqlDbType.VarChar, 10).Value = PersonID;
            }

            mCommand.CommandText = "uspUpdateClientInsurance";
            mCommand.CommandType = CommandType.StoredProcedure;

            try
            {
                mConn.Open();
                int mCount = 0;
                mCount = mCommand.ExecuteNonQuery();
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
        /// Links the policy in ID to the defendant named by PersonID on case pCaseID through
        /// uspUpdateCaseDefInsurance, and is skipped when PersonID is null or empty.
        /// </summary>
        public void UpdateDefendantInsurance(string pConn, int pCaseID)
        {
            if (PersonID == null || string.IsNullOrEmpty(PersonID)) { return; }
            SqlConnection mConn = new SqlConnection(pConn);
            SqlCommand mCommand = mConn.CreateCommand();

            mCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = pCaseID;
            mCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            mCommand.Parameters.Add("@DefendantID", SqlDbType.VarChar, 10).Value = PersonID;

            mCommand.CommandText = "uspUpdateCaseDefInsurance";
            mCommand.CommandType = CommandType.StoredProcedure;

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

        /// <summary>
        /// Rewrites the policy row identified by ID through uspUpdateInsurance, using the same null
        /// and flag mappings as Add, then repeats Add's linking by entity. No key is read back, so
        /// ID must already hold the stored row's key.
        /// </summary>
        public void Update(string pConn, string pEntity, string pUserID, int pCaseID)
        {
            SqlConnection mConn = new SqlConnection(pConn);
            SqlCommand mCommand = mConn.CreateCommand();

            mCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            mCommand.Parameters.Add("@InsuranceCompanyID", SqlDbType.VarChar, 10).Value = InsuranceCompanyID;
            mCommand.Parameters.Add("@PolicyNumber", SqlDbType.VarChar, 20).Value = PolicyNumber;
            mCommand.Parameters.Add("@PolicyType", SqlDbType.Char, 1).Value = PolicyType;
            mCommand.Parameters.Add("@PolicyExcess", SqlDbType.Real).Value = PolicyExcess;
            // Same rules as Add: MinValue becomes null, and any other date keeps only its day.
            if (PolicyStartDate == DateTime.MinValue)
            {
                mCommand.Parameters.Add("@PolicyStartDate", SqlDbType.DateTime).Value = DBNull.Value;
            }
            else
            {
                mCommand.Parameters.Add("@PolicyStartDate", SqlDbType.DateTime).Value = PolicyStartDate.Date;
            }
            if (PolicyEndDate == DateTime.MinValue)
            {
                mCommand.Parameters.Add("@PolicyEndDate", SqlDbType.DateTime).Value = DBNull.Value;
            }
            else
            {
                mCommand.Parameters.Add("@PolicyEndDate", SqlDbType.DateTime).Value = PolicyEndDate.Date;
            }
            mCommand.Parameters.Add("@ClaimRefNo", SqlDbType.VarChar, 50).Value = ClaimRefNo;
            if (ClaimHandler == null || string.IsNullOrEmpty(ClaimHandler))
            {
                mCommand.Parameters.Add("@ClaimHandler", SqlDbType.VarChar, 10).Value = DBNull.Value;
            }
            else
            {
                mCommand.Parameters.Add("@ClaimHandler", SqlDbType.VarChar, 10).Value = ClaimHandler;
            }
            if (LegalExpenses)
            {
                mCommand.Parameters.Add("@LegalExpenses", SqlDbType.Char, 1).Value = "Y";
            }
            else
            {
                mCommand.Parameters.Add("@LegalExpenses", SqlDbType.Char, 1).Value = "N";
            }
            mCommand.Parameters.Add("@Cover", SqlDbType.Char, 1).Value = Cover;
            mCommand.Parameters.Add("@LevelofCover", SqlDbType.Real).Value = LevelOfCover;
            mCommand.Parameters.Add("@User", SqlDbType.NVarChar, 50).Value = pUserID;


            mCommand.CommandText = "uspUpdateInsurance";
            mCommand.CommandType = CommandType.StoredProcedure;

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
            // Same routing as Add, but the defendant link takes the pCaseID argument, while the
            // client link still reads the CaseID property.
            if (pEntity == "Defendant")
            {
                UpdateDefendantInsurance(pConn, pCaseID);
            }
            else if (pEntity != "ClientFunding" && pEntity != "ClientMemberOrg")
            {
                UpdateClientInsurance(pConn, pEntity);
            }
        }

        /// <summary>
        /// Deletes the row keyed by ID through uspDeleteInsurance and leaves the object's
        /// properties unchanged.
        /// </summary>
        public void Delete(string pConn, string pUserID)
        {
            SqlConnection mConn = new SqlConnection(pConn);
            SqlCommand mCommand = mConn.CreateCommand();
            mCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            mCommand.CommandText = "uspDeleteInsurance";
            mCommand.CommandType = CommandType.StoredProcedure;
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

        /// <summary>
        /// Loads the policy of person PersonID on case pCaseID through uspRetrievePersonIns and
        /// returns the number of rows read, so 0 means no policy was found.
        /// </summary>
        public int ReadDefIns(string pConn, int pCaseID)
        {
            int mCount = 0;
            SqlConnection mConn = new SqlConnection(pConn);
            SqlCommand mCommand = mConn.CreateCommand();
            mCommand.CommandText = "uspRetrievePersonIns";
            mCommand.CommandType = CommandType.StoredProcedure;
            mCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = pCaseID;
            mCommand.Parameters.Add("@PersonID", SqlDbType.VarChar, 10).Value = PersonID;
            // The fields are blanked first, so a null column or an empty result leaves defaults
            // instead of values from an earlier load. ID and PersonID are not reset here, so with
            // no rows ID keeps its previous value.
            InsuranceCompanyID = "";
            PolicyNumber = "";
            PolicyType = '\0';
            PolicyExcess = 0;
            PolicyStartDate = DateTime.MinValue;
            PolicyEndDate = DateTime.MinValue;
            ClaimRefNo = "";
            ClaimHandler = "";
            LegalExpenses = false;
            Cover = '\0';
            CaseID = pCaseID;
            LevelOfCover = 0;

            try
            {
                mConn.Open();
                SqlDataReader mReader = mCommand.ExecuteReader();

                // Each row overwrites the same properties, so with several rows the last row wins.
                while (mReader.Read())
                {
                    mCount++;
                    // Columns are read by position, so the procedure's column order must match: 0
                    // is the key, 1 to 10 are the policy fields and 13 is the level of cover.
                    // Columns 11 and 12 are not read.
                    if (!mReader.IsDBNull(0))
                    {
                        ID = mReader.GetInt32(0);
                    }
                    if (!mReader.IsDBNull(1))
                    {
                        InsuranceCompanyID = mReader.GetString(1);
                    }
                    if (!mReader.IsDBNull(2))
                    {
                        PolicyNumber = mReader.GetString(2);
                    }
                    if (!mReader.IsDBNull(3))
                    {
                        // Convert.ToChar(string) needs exactly one character, so an empty or
                        // longer value throws, and the exception is rethrown to the caller.
                        PolicyType = Convert.ToChar(mReader.GetString(3));
                    }
                    if (!mReader.IsDBNull(4))
                    {
                        PolicyExcess = mReader.GetFloat(4);
                    }
                    if (!mReader.IsDBNull(5))
                    {
                        PolicyStartDate = mReader.GetDateTime(5);
                    }
                    if (!mReader.IsDBNull(6))
                    {
                        PolicyEndDate = mReader.GetDateTime(6);
                    }
                    if (!mReader.IsDBNull(7))
                    {
                        ClaimRefNo = mReader.GetString(7);
                    }
                    if (!mReader.IsDBNull(8))
                    {
                        ClaimHandler = mReader.GetString(8);
                    }
                    if (!mReader.IsDBNull(9))
                    {
                        // Only an exact "Y" gives true; "N", a lower-case "y" or any other text
                        // gives false.
                        if (mReader.GetString(9) == "Y")
                        {
                            LegalExpenses = true;
                        }
                        else
                        {
                            LegalExpenses = false;
                        }
                    }
                    if (!mReader.IsDBNull(10))
                    {
                        Cover = Convert.ToChar(mReader.GetString(10));
                    }
                    if (!mReader.IsDBNull(13))
                    {
                        LevelOfCover = mReader.GetFloat(13);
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
            return mCount;
        }

        /// <summary>
        /// Loads the client-side policy for the case in the CaseID property through
        /// uspRetrieveClientCaseIns and returns the row count. Unlike ReadDefIns, it also fills
        /// PersonID from the result.
        /// </summary>
        public int ReadClientIns(string pConn)
        {
            int mCount = 0;
            SqlConnection mConn = new SqlConnection(pConn);
            SqlCommand mCommand = mConn.CreateCommand();
            mCommand.CommandText = "uspRetrieveClientCaseIns";
            mCommand.CommandType = CommandType.StoredProcedure;
            mCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;
            InsuranceCompanyID = "";
            PolicyNumber = "";
            PolicyType = '\0';
            PolicyExcess = 0;
            PolicyStartDate = DateTime.MinValue;
            PolicyEndDate = DateTime.MinValue;
            ClaimRefNo = "";
            ClaimHandler = "";
            LegalExpenses = false;
            Cover = '\0';
            // PersonID is cleared here, so after the call it holds only what the result supplied,
            // or an empty string if nothing did.
            PersonID = "";
            LevelOfCover = 0;

            try
            {
                mConn.Open();
                SqlDataReader mReader = mCommand.ExecuteReader();

                while (mReader.Read())
                {
                    mCount++;
                    if (!mReader.IsDBNull(0))
                    {
                        ID = mReader.GetInt32(0);
                    }
                    if (!mReader.IsDBNull(1))
                    {
                        InsuranceCompanyID = mReader.GetString(1);
                    }
                    if (!mReader.IsDBNull(2))
                    {
                        PolicyNumber = mReader.GetString(2);
                    }
                    if (!mReader.IsDBNull(3))
                    {
                        PolicyType = Convert.ToChar(mReader.GetString(3));
                    }
                    if (!mReader.IsDBNull(4))
                    {
                        PolicyExcess = mReader.GetFloat(4);
                    }
                    if (!mReader.IsDBNull(5))
                    {
                        PolicyStartDate = mReader.GetDateTime(5);
                    }
                    if (!mReader.IsDBNull(6))
                    {
                        PolicyEndDate = mReader.GetDateTime(6);
                    }
                    if (!mReader.IsDBNull(7))
                    {
                        ClaimRefNo = mReader.GetString(7);
                    }
                    if (!mReader.IsDBNull(8))
                    {
                        ClaimHandler = mReader.GetString(8);
                    }
                    if (!mReader.IsDBNull(9))
                    {
                        if (mReader.GetString(9) == "Y")
                        {
                            LegalExpenses = true;
                        }
                        else
                        {
                            LegalExpenses = false;
                        }
                    }
                    if (!mReader.IsDBNull(10))
                    {
                        Cover = Convert.ToChar(mReader.GetString(10));
                    }
                    if (!mReader.IsDBNull(13))
                    {
                        LevelOfCover = mReader.GetFloat(13);
                    }
                    // Columns 14 and 15 both feed PersonID. When both are non-null, column 15 is
                    // read last and wins: values C1 and P1 leave PersonID as P1.
                    if (!mReader.IsDBNull(14))
                    {
                        PersonID = mReader.GetString(14);
                    }
                    if (!mReader.IsDBNull(15))
                    {
                        PersonID = mReader.GetString(15);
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
            return mCount;
        }

        /// <summary>
        /// Loads a funding policy for the case in CaseID and returns the row count. pInsuranceType
        /// picks the procedure.
        /// </summary>
        public int ReadFundingIns(string pConn, string pInsuranceType)
        {
            int mCount = 0;
            SqlConnection mConn = new SqlConnection(pConn);
            SqlCommand mCommand = mConn.CreateCommand();
            InsuranceCompanyID = "";
            PolicyNumber = "";
            PolicyType = '\0';
            PolicyExcess = 0;
            PolicyStartDate = DateTime.MinValue;
            PolicyEndDate = DateTime.MinValue;
            ClaimRefNo = "";
            ClaimHandler = "";
            LegalExpenses = false;
            Cover = '\0';
            PersonID = "";
            LevelOfCover = 0;

            try
            {
                mCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;
                // Only these two exact strings set CommandText. The command is set up inside the
                // try, so a failure here still reaches the finally cleanup.
                if (pInsuranceType == "FundingInsurance")
                {
                    mCommand.CommandText = "uspGetCaseFundingInsurance";
                }
                else if (pInsuranceType == "FundingMemberOrg")
                {
                    mCommand.CommandText = "uspGetCaseFundingMemberOrg";
                }
                mCommand.CommandType = CommandType.StoredProcedure;
                mConn.Open();
                SqlDataReader mReader = mCommand.ExecuteReader();

                // Reads the same column positions as ReadDefIns. PersonID is cleared above but is
                // not filled from this result.
                while (mReader.Read())
                {
                    mCount++;
                    if (!mReader.IsDBNull(0))
                    {
                        ID = mReader.GetInt32(0);
                    }
                    if (!mReader.IsDBNull(1))
                    {
                        InsuranceCompanyID = mReader.GetString(1);
                    }
                    if (!mReader.IsDBNull(2))
                    {
                        PolicyNumber = mReader.GetString(2);
                    }
                    if (!mReader.IsDBNull(3))
                    {
                        PolicyType = Convert.ToChar(mReader.GetString(3));
                    }
                    if (!mReader.IsDBNull(4))
                    {
                        PolicyExcess = mReader.GetFloat(4);
                    }
                    if (!mReader.IsDBNull(5))
                    {
                        PolicyStartDate = mReader.GetDateTime(5);
                    }
                    if (!mReader.IsDBNull(6))
                    {
                        PolicyEndDate = mReader.GetDateTime(6);
                    }
                    if (!mReader.IsDBNull(7))
                    {
                        ClaimRefNo = mReader.GetString(7);
                    }
                    if (!mReader.IsDBNull(8))
                    {
                        ClaimHandler = mReader.GetString(8);
                    }
                    if (!mReader.IsDBNull(9))
                    {
                        if (mReader.GetString(9) == "Y")
                        {
                            LegalExpenses = true;
                        }
                        else
                        {
                            LegalExpenses = false;
                        }
                    }
                    if (!mReader.IsDBNull(10))
                    {
                        Cover = Convert.ToChar(mReader.GetString(10));
                    }
                    if (!mReader.IsDBNull(13))
                    {
                        LevelOfCover = mReader.GetFloat(13);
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
            // A count of 0 means no policy was found. With several rows, the properties hold the
            // last row.
            return mCount;
        }

    }
}
