/*
 * Saves and loads one OIC claim pack, identified by CaseID plus an optional one-character
 * PackType, through two stored procedures and the shared loss-detail helpers. Update sends every
 * property as a parameter to uspAddOICClaimPack and, once that succeeds, writes the claimed and
 * offered loss lists through Utilities.UpdateLossDetails. Read calls uspRetrieveOICClaimPack,
 * copies non-null columns onto the properties, then loads both lists through
 * Utilities.ReadLossDetails. Unset dates are held as the default DateTime and unanswered court
 * questions as null, and Update sends both as SQL NULL. The two loss-type characters passed to
 * each method pick the stored loss set for each list, so Update and Read need the same pair to
 * round-trip.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN.OIC.Classes
{
    /// <summary>
    /// The properties are both the input to Update and the output of Read. Read overwrites a
    /// property only when its column is non-null, so an instance that is reused keeps its earlier
    /// values wherever the database holds NULL.
    /// </summary>
    public class OICClaimPack
    {
        /// <summary>
        /// A null, empty or whitespace value is sent as NULL in both procedures; any other value is
        /// passed as a one-character value alongside CaseID.
        /// </summary>
        public string PackType { get; set; }
        public int CaseID { get; set; }
        public string ClaimComments { get; set; }
        public string OfferComments { get; set; }
        public string OfferType1 { get; set; }
        public string OfferType2 { get; set; }
        /// <summary>
        /// Sent as SQL money. There is no unset check here, so zero goes as 0 rather than NULL.
        /// </summary>
        public decimal InterimPaymentAmount { get; set; }
        /// <summary>
        /// The default DateTime (0001-01-01) means no date, and Update sends NULL for it. That also
        /// keeps it out of the SQL datetime type, whose range starts in 1753.
        /// </summary>
        public DateTime InterimPaymentDate { get; set; }
        public string InterimPaymentComments { get; set; }
        /// <summary>
        /// ClaimLosses and ClaimOffer are not part of the claim pack procedure. They are written
        /// and read separately, keyed by the loss-type characters given to Update and Read.
        /// </summary>
        public List<LossDetails> ClaimLosses { get; set; }
        public List<LossDetails> ClaimOffer { get; set; }
        /// <summary>
        /// Nullable so that an unanswered court question reaches the database as NULL rather than
        /// false.
        /// </summary>
        public bool? CourtOtherClaims { get; set; }
        public bool? CourtProceedings { get; set; }
        public bool? CourtDecisions { get; set; }
        public string CourtComments { get; set; }
        /// <summary>
        /// Like InterimPaymentDate, each of these dates uses the default DateTime as its unset
        /// value.
        /// </summary>
        public DateTime JudgementGivenDate { get; set; }
        public DateTime JudgementSealedDate { get; set; }
        public DateTime JudgementSentToClientDate { get; set; }
        public DateTime PaymentDueDate { get; set; }
        public DateTime PaymentDate { get; set; }
        public DateTime AppealDeadlineDate { get; set; }
        public string Payee { get; set; }

        public int Update(string pConn, User pUser, char pClaimedLossType, char pOfferredLossType)
        {
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();

            cmd.CommandText = "uspAddOICClaimPack";
            cmd.CommandType = CommandType.StoredProcedure;

            if (String.IsNullOrWhiteSpace(PackType)) cmd.Parameters.Add("@PackType", SqlDbType.Char, 1).Value = DBNull.Value;
            else cmd.Parameters.Add("@PackType", SqlDbType.Char, 1).Value = PackType;
            cmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;
            cmd.Parameters.Add("@ClaimComments", SqlDbType.NVarChar, 500).Value = ClaimComments;
            cmd.Parameters.Add("@OfferComments", SqlDbType.NVarChar, 500).Value = OfferComments;
            cmd.Parameters.Add("@OfferType1", SqlDbType.NVarChar, 100).Value = OfferType1;
            cmd.Parameters.Add("@OfferType2", SqlDbType.NVarChar, 100).Value = OfferType2;
            cmd.Parameters.Add("@InterimPaymentAmount", SqlDbType.Money).Value = InterimPaymentAmount;

            // Example: an InterimPaymentDate left unset equals new DateTime(), so
            // @InterimPaymentDate goes as NULL; a real date is sent unchanged.
            if (InterimPaymentDate == new DateTime()) cmd.Parameters.Add("@InterimPaymentDate", SqlDbType.DateTime).Value = DBNull.Value;
            else cmd.Parameters.Add("@InterimPaymentDate", SqlDbType.DateTime).Value = InterimPaymentDate;
            cmd.Parameters.Add("@InterimPaymentComments", SqlDbType.NVarChar, 500).Value = InterimPaymentComments;
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUser.ID;

            if (CourtOtherClaims == null) cmd.Parameters.Add("@CourtOtherClaims", SqlDbType.Bit).Value = DBNull.Value;
            else cmd.Parameters.Add("@CourtOtherClaims", SqlDbType.Bit).Value = CourtOtherClaims;

            if (CourtProceedings == null) cmd.Parameters.Add("@CourtProceedings", SqlDbType.Bit).Value = DBNull.Value;
            else cmd.Parameters.Add("@CourtProceedings", SqlDbType.Bit).Value = CourtProceedings;

            if (CourtDecisions == null) cmd.Parameters.Add("@CourtDecisions", SqlDbType.Bit).Value = DBNull.Value;
            else cmd.Parameters.Add("@CourtDecisions", SqlDbType.Bit).Value = CourtDecisions;
            // Null and empty become NULL. A string of only spaces is not caught here and is stored
            // as given, unlike PackType's whitespace check.
            if ((CourtComments == null) || (string.IsNullOrEmpty(CourtComments))) cmd.Parameters.Add("@CourtComments", SqlDbType.NVarChar, 500).Value = DBNull.Value;
            else cmd.Parameters.Add("@CourtComments", SqlDbType.NVarChar, 500).Value = CourtComments;

            if (JudgementGivenDate == new DateTime())  cmd.Parameters.Add("@JudgementGivenDate", SqlDbType.DateTime).Value = DBNull.Value;
            else cmd.Parameters.Add("@JudgementGivenDate", SqlDbType.DateTime).Value = JudgementGivenDate;

            if (JudgementSealedDate == new DateTime())  cmd.Parameters.Add("@JudgementSealedDate", SqlDbType.DateTime).Value = DBNull.Value;
            else cmd.Parameters.Add("@JudgementSealedDate", SqlDbType.DateTime).Value = JudgementSealedDate;

            if (JudgementSentToClientDate == new DateTime())  cmd.Parameters.Add("@JudgementSentToClientDate", SqlDbType.DateTime).Value = DBNull.Value;
            else cmd.Parameters.Add("@JudgementSentToClientDate", SqlDbType.DateTime).Value = JudgementSentToClientDate;

            if (PaymentDueDate == new DateTime())  cmd.Parameters.Add("@PaymentDueDate", SqlDbType.DateTime).Value = DBNull.Value;
            else cmd.Parameters.Add("@PaymentDueDate", SqlDbType.DateTime).Value = PaymentDueDate;

            if (PaymentDate == new DateTime())  cmd.Parameters.Add("@PaymentDate", SqlDbType.DateTime).Value = DBNull.Value;
            else cmd.Parameters.Add("@PaymentDate", SqlDbType.DateTime).Value = PaymentDate;

            if (AppealDeadlineDate == new DateTime())  cmd.Parameters.Add("@AppealDeadlineDate", SqlDbType.DateTime).Value = DBNull.Value;
            else cmd.Parameters.Add("@AppealDeadlineDate", SqlDbType.DateTime).Value = AppealDeadlineDate;

            cmd.Parameters.Add("@Payee", SqlDbType.NVarChar, 50).Value = Payee;

            // The catch only rethrows. The finally block closes and disposes the connection and
            // command whether or not the call succeeded.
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

            // Runs after the claim pack is saved and the connection is closed, so if the procedure
            // threw, neither list is written. Both calls pass 0 in the same argument position as
            // the reads in Read.
            Utilities.UpdateLossDetails(pConn, pUser.ID, CaseID, 0, pClaimedLossType, ClaimLosses);
            Utilities.UpdateLossDetails(pConn, pUser.ID, CaseID, 0, pOfferredLossType, ClaimOffer);
            return 0;
        }

        /// <summary>
        /// Fills this instance using the PackType and CaseID the caller has already set, so those
        /// must be assigned first. Results land on the properties; nothing is returned.
        /// </summary>
        public void Read(string pConn, char pClaimedLossType, char pOfferredLossType)
        {
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();

            cmd.CommandText = "uspRetrieveOICClaimPack";
            cmd.CommandType = CommandType.StoredProcedure;

            if (String.IsNullOrWhiteSpace(PackType)) cmd.Parameters.Add("@PackType", SqlDbType.Char, 1).Value = DBNull.Value;
            else cmd.Parameters.Add("@PackType", SqlDbType.Char, 1).Value = PackType;
            cmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;

            try
            {
                conn.Open();
                // Columns are read by ordinal from 2 to 19 and ordinals 0 and 1 are skipped, so
                // the procedure's column order must match this mapping.
                SqlDataReader r = cmd.ExecuteReader();

                // Each row is applied in turn, so when several rows come back, the last non-null
                // value for each column wins. With no rows, every property keeps its current
                // value.
                while (r.Read())
                {
                    if (!r.IsDBNull(2))
                    {
                        ClaimComments = r.GetString(2);
                    }
                    if (!r.IsDBNull(3))
                    {
                        OfferComments = r.GetString(3);
                    }
                    if (!r.IsDBNull(4))
                    {
                        OfferType1 = r.GetString(4);
                    }
                    if (!r.IsDBNull(5))
                    {
                        OfferType2 = r.GetString(5);
                    }
                    if (!r.IsDBNull(6))
                    {
                        // GetSqlMoney returns a SqlMoney, and its Value gives the decimal.
                        InterimPaymentAmount = r.GetSqlMoney(6).Value;
                    }
                    if (!r.IsDBNull(7))
                    {
                        InterimPaymentDate = r.GetDateTime(7);
                    }
                    if (!r.IsDBNull(8))
                    {
                        InterimPaymentComments = r.GetString(8);
                    }
                    if (!r.IsDBNull(9))
                    {
                        CourtOtherClaims = r.GetBoolean(9);
                    }
                    if (!r.IsDBNull(10))
                    {
                        CourtProceedings = r.GetBoolean(10);
                    }
                    if (!r.IsDBNull(11))
                    {
                        CourtDecisions = r.GetBoolean(11);
                    }
                    if (!r.IsDBNull(12))
                    {
                        CourtComments = r.GetString(12);
                    }
                    if (!r.IsDBNull(13))
                    {
                        JudgementGivenDate = r.GetDateTime(13);
                    }
                    if (!r.IsDBNull(14))
                    {
                        JudgementSealedDate = r.GetDateTime(14);
                    }
                    if (!r.IsDBNull(15))
                    {
                        JudgementSentToClientDate = r.GetDateTime(15);
                    }
                    if (!r.IsDBNull(16))
                    {
                        PaymentDueDate = r.GetDateTime(16);
                    }
                    if (!r.IsDBNull(17))
                    {
                        PaymentDate = r.GetDateTime(17);
                    }
                    if (!r.IsDBNull(18))
                    {
                        AppealDeadlineDate = r.GetDateTime(18);
                    }
                    if (!r.IsDBNull(19))
                    {
                        Payee = r.GetString(19);
                    }
                }
                r.Close();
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

            // Loaded after the connection is closed, one call per list. These assignments replace
            // both lists outright, even when no pack row was found.
            ClaimLosses = Utilities.ReadLossDetails(pConn, CaseID, 0, pClaimedLossType);
            ClaimOffer = Utilities.ReadLossDetails(pConn, CaseID, 0, pOfferredLossType);
        }
    }
}
