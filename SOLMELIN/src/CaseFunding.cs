/*
 * Holds a case's funding choices and saves or loads them through stored procedures. Flags are
 * single chars, IDs are ints and the agreement date is a DateTime. Add turns the default date and
 * zero IDs into database NULL before calling uspAddCaseFunding. Read calls uspGetCaseFunding for
 * the current CaseID and fills fields by column position, skipping NULL columns. Unset values
 * therefore read back as the same defaults, so a record saved by Add and read into a fresh struct
 * keeps its NULLs as NULLs on the next Add.
 */
using NorteVo;
using Newtonsoft.Json;
using System;
using System.Data.SqlClient;
using System.Data;
using System.Web;

namespace SOLMELIN
{
    /// <summary>
    /// A struct, so Read must be called on the variable that should receive the values; a copy
    /// updated by Read does not change the original.
    /// </summary>
    public struct CaseFunding
    {
        private int mCaseID;
        /// <summary>
        /// Char flags default to '\0' and are sent as that character, not as NULL, when never set.
        /// </summary>
        private char mFundingUndertaken;
        private char mCFA;
        /// <summary>
        /// DateTime's default, 0001-01-01, acts as the "no date" marker for Add.
        /// </summary>
        private DateTime mCFADate;
        private char mInsurancePolicyTaken;
        private int mInsuranceID;
        private char mPreimiumsStaged;
        private string mIncreasingPoint;
        private char mMembershipOrganisationAgreement;
        private int mMembershipOrganisationInsuranceID;
        private char mOtherFunding;
        private string mOtherFundingDetails;
        private char mConsideredFreeLegalExpIns;
        private string mBillingType;

        public int CaseID { get { return mCaseID; } set { mCaseID = value; } }
        public char FundingUndertaken { get { return mFundingUndertaken; } set { mFundingUndertaken = value; } }
        public char CFA { get { return mCFA; } set { mCFA = value; } }
        public DateTime CFADate { get { return mCFADate; } set { mCFADate = value; } }
        public char InsurancePolicyTaken { get { return mInsurancePolicyTaken; } set { mInsurancePolicyTaken = value; } }
        public int InsuranceID { get { return mInsuranceID; } set { mInsuranceID = value; } }
        public char PreimiumsStaged { get { return mPreimiumsStaged; } set { mPreimiumsStaged = value; } }
        public string IncreasingPoint { get { return mIncreasingPoint; } set { mIncreasingPoint = value; } }
        public char MembershipOrganisationAgreement { get { return mMembershipOrganisationAgreement; } set { mMembershipOrganisationAgreement = value; } }
        public int MembershipOrganisationInsuranceID { get { return mMembershipOrganisationInsuranceID; } set { mMembershipOrganisationInsuranceID = value; } }
        public char OtherFunding { get { return mOtherFunding; } set { mOtherFunding = value; } }
        public string OtherFundingDetails { get { return mOtherFundingDetails; } set { mOtherFundingDetails = value; } }

        public char ConsideredFreeLegalExpIns { get { return mConsideredFreeLegalExpIns; } set { mConsideredFreeLegalExpIns = value; } }
        public string BillingType
        { get { return mBillingType; } set { mBillingType = value; } }

        /// <summary>
        /// Builds every parameter before opening the connection, then runs the procedure once.
        /// mResult is never changed here, so success returns 0 and failures come back as
        /// exceptions.
        /// </summary>
        public int Add(string pConn)
        {
            //Locals
            int mResult = 0;

            //sql stuff
            SqlConnection mMyConnection = new SqlConnection(pConn);

            //Command
            SqlCommand mMyCommand = mMyConnection.CreateCommand();
            mMyCommand.CommandText = "uspAddCaseFunding";
            mMyCommand.CommandType = CommandType.StoredProcedure;
            mMyCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;
            mMyCommand.Parameters.Add("@FundingUndertaken", SqlDbType.Char, 1).Value = FundingUndertaken;
            mMyCommand.Parameters.Add("@CFA", SqlDbType.Char, 1).Value = CFA;
            // new DateTime() equals the unset default, so an unset CFADate is stored as NULL; any
            // other date is sent as given.
            if(CFADate == new DateTime())
            {
                mMyCommand.Parameters.Add("@CFADate", SqlDbType.DateTime).Value = DBNull.Value;
            }
            else
            {
                mMyCommand.Parameters.Add("@CFADate", SqlDbType.DateTime).Value = CFADate;
            }
            
            mMyCommand.Parameters.Add("@InsurancePolicyTaken", SqlDbType.Char, 1).Value = InsurancePolicyTaken;
            // An ID of 0 is stored as NULL; for example, InsuranceID 0 sends NULL while 42 sends
            // 42.
            if(InsuranceID == 0)
            {
                mMyCommand.Parameters.Add("@InsuranceID", SqlDbType.Int).Value = DBNull.Value;
            }
            else
            {
                mMyCommand.Parameters.Add("@InsuranceID", SqlDbType.Int).Value = InsuranceID;
            }
            
            mMyCommand.Parameters.Add("@PreimiumsStaged", SqlDbType.Char, 1).Value = PreimiumsStaged;
            mMyCommand.Parameters.Add("@IncreasingPoint", SqlDbType.VarChar, 255).Value = IncreasingPoint;
            mMyCommand.Parameters.Add("@MembershipOrganisationAgreement", SqlDbType.Char, 1).Value = MembershipOrganisationAgreement;
            // Same zero-to-NULL rule as InsuranceID.
            if (MembershipOrganisationInsuranceID == 0)
            {
                mMyCommand.Parameters.Add("@MembershipOrganisationInsuranceID", SqlDbType.Int).Value = DBNull.Value;
            }
            else
            {
                mMyCommand.Parameters.Add("@MembershipOrganisationInsuranceID", SqlDbType.Int).Value = MembershipOrganisationInsuranceID;
            }
            mMyCommand.Parameters.Add("@OtherFunding", SqlDbType.Char, 1).Value = OtherFunding;
            mMyCommand.Parameters.Add("@OtherFundingDetails", SqlDbType.VarChar, 255).Value = OtherFundingDetails;
            mMyCommand.Parameters.Add("@ConsideredFreeLegalExpIns", SqlDbType.Char, 1).Value = ConsideredFreeLegalExpIns;
            // BillingType is a string but goes into a one-character Char parameter.
            mMyCommand.Parameters.Add("@BillingType", SqlDbType.Char, 1).Value = BillingType;

            // Open sits inside the try, so the finally block closes and disposes the connection
            // and command whether the open or the execute fails.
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
                mMyConnection.Close();
                mMyConnection.Dispose();
                mMyConnection = null;
                mMyCommand.Dispose();
                mMyCommand = null;
            }

            return mResult;
        }

        public void Read(string pConn)
        {
            //Sql Stuff
            SqlConnection mMyConnection = new SqlConnection(pConn);

            SqlCommand mMyCommand = mMyConnection.CreateCommand();
            mMyCommand.CommandText = "uspGetCaseFunding";
            mMyCommand.CommandType = CommandType.StoredProcedure;
            mMyCommand.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;

            try
            {
                mMyConnection.Open();

                SqlDataReader mMyReader = mMyCommand.ExecuteReader();
                // Each row returned overwrites the fields in turn, so the last row wins. A NULL
                // column leaves whatever value the field already had, which for a fresh struct is
                // the default that Add treats as NULL.
                while (mMyReader.Read())
                {
                    if (!mMyReader.IsDBNull(0)) { CaseID = mMyReader.GetInt32(0); }
                    // Convert.ToChar needs a string of exactly one character; an empty or longer
                    // value throws and the read stops.
                    if (!mMyReader.IsDBNull(1)) { FundingUndertaken = Convert.ToChar(mMyReader.GetString(1));  }
                    if (!mMyReader.IsDBNull(2)) { CFA = Convert.ToChar(mMyReader.GetString(2)); }
                    // A NULL date leaves CFADate at its previous value, such as the 0001-01-01
                    // default.
                    if (!mMyReader.IsDBNull(3)) { CFADate = mMyReader.GetDateTime(3);  }
                    if (!mMyReader.IsDBNull(4)) { InsurancePolicyTaken = Convert.ToChar(mMyReader.GetString(4)); }
                    if (!mMyReader.IsDBNull(5)) { InsuranceID = mMyReader.GetInt32(5); }
                    if (!mMyReader.IsDBNull(6)) { PreimiumsStaged = Convert.ToChar(mMyReader.GetString(6)); }
                    if (!mMyReader.IsDBNull(7)) { IncreasingPoint = mMyReader.GetString(7); }
                    if (!mMyReader.IsDBNull(8)) { MembershipOrganisationAgreement = Convert.ToChar(mMyReader.GetString(8)); }
                    if (!mMyReader.IsDBNull(9)) { MembershipOrganisationInsuranceID = mMyReader.GetInt32(9); }
                    if (!mMyReader.IsDBNull(10)) { OtherFunding = Convert.ToChar(mMyReader.GetString(10)); }
                    if (!mMyReader.IsDBNull(11)) { OtherFundingDetails = mMyReader.GetString(11); }
                    if (!mMyReader.IsDBNull(12)) { ConsideredFreeLegalExpIns = Convert.ToChar(mMyReader.GetString(12)); }
                    // Read as a whole string, unlike the char flags, so no length check applies.
                    if (!mMyReader.IsDBNull(13)) { BillingType = mMyReader.GetString(13); }
                }
                mMyReader.Close();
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
    }
}
