using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;

namespace SOLMELIN
{
    /// <summary>Readers, record locks and stored-procedure calls shared by the SOLMELIN classes.</summary>
    public static class Utilities
    {
        private static SqlCommand NewCommand(SqlConnection pConn, string pProcedure)
        {
            SqlCommand cmd = pConn.CreateCommand();
            cmd.CommandText = pProcedure;
            cmd.CommandType = CommandType.StoredProcedure;
            return cmd;
        }

        private static void Close(SqlConnection pConn, SqlCommand pCmd)
        {
            pConn.Close();
            pConn.Dispose();
            if (pCmd != null) pCmd.Dispose();
        }

        /// <summary>Maps the current uspGetDocumentDetails row (columns in CaseDocument's property order) to a new CaseDocument; NULL text gives "".</summary>
        public static CaseDocument ProcessCaseDocumentReader(SqlDataReader pReader)
        {
            Func<int, string> s = i => pReader.IsDBNull(i) ? "" : pReader.GetString(i);
            CaseDocument d = new CaseDocument();
            if (!pReader.IsDBNull(0)) d.ID = pReader.GetInt32(0);
            if (!pReader.IsDBNull(1)) d.CaseID = pReader.GetInt32(1);
            d.DocumentID = s(2); d.Type = s(3); d.SubType = s(4); d.Title = s(5); d.Description = s(6); d.Filename = s(7); d.Status = s(8);
            if (!pReader.IsDBNull(9)) d.Timestamp = pReader.GetDateTime(9);
            d.LastUpdatedUser = s(10);
            if (!pReader.IsDBNull(11)) d.LastUpdatedTime = pReader.GetDateTime(11);
            if (!pReader.IsDBNull(12)) d.Selected = pReader.GetBoolean(12);
            d.LockUser = s(13);
            if (!pReader.IsDBNull(14)) d.ReceiptRequired = pReader.GetBoolean(14);
            if (!pReader.IsDBNull(15)) d.Urgent = pReader.GetBoolean(15);
            d.SenderID = s(16); d.Sender = s(17); d.RecipientID = s(18); d.Recipient = s(19); d.OurRef = s(20); d.YourRef = s(21); d.FeeEarnerID = s(22);
            return d;
        }

        /// <summary>Locks record pID of entity (table) pEntityName for pUserID. Item1: 0 = locked for this user, -9 = another user holds it, -1 = no such record; Item2: the lock holder.</summary>
        public static (int, string) LockEntityRecord(string pConn, string pUserID, int pID, string pEntityName)
        {
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = NewCommand(conn, "uspLockEntityRecord");
            cmd.Parameters.Add("@EntityName", SqlDbType.NVarChar, 50).Value = pEntityName;
            cmd.Parameters.Add("@ID", SqlDbType.Int).Value = pID;
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUserID;
            cmd.Parameters.Add("@LockUser", SqlDbType.NVarChar, 50).Direction = ParameterDirection.Output;
            cmd.Parameters.Add("@ReturnValue", SqlDbType.Int).Direction = ParameterDirection.Output;
            try
            {
                conn.Open();
                cmd.ExecuteNonQuery();
                object lockUser = cmd.Parameters["@LockUser"].Value;
                return (Convert.ToInt32(cmd.Parameters["@ReturnValue"].Value), lockUser == DBNull.Value ? null : Convert.ToString(lockUser));
            }
            finally { Close(conn, cmd); }
        }

        /// <summary>Clears the lock of record pID of entity pEntityName: 0 = done, -1 = no such record.</summary>
        public static int UnLockLockEntityRecord(string pConn, int pID, string pEntityName)
        {
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = NewCommand(conn, "uspUnLockEntityRecord");
            cmd.Parameters.Add("@EntityName", SqlDbType.NVarChar, 50).Value = pEntityName;
            cmd.Parameters.Add("@ID", SqlDbType.Int).Value = pID;
            cmd.Parameters.Add("@ReturnValue", SqlDbType.Int).Direction = ParameterDirection.Output;
            try
            {
                conn.Open();
                cmd.ExecuteNonQuery();
                return Convert.ToInt32(cmd.Parameters["@ReturnValue"].Value);
            }
            finally { Close(conn, cmd); }
        }

        /// <summary>Stores the user's new-style (SHA-512) password hash.</summary>
        public static void UpdateUserTempPassword(string pConn, string pUserID, string pHash)
        {
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = NewCommand(conn, "uspUpdateUserTempPassword");
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUserID;
            cmd.Parameters.Add("@TempPassword", SqlDbType.NVarChar, 128).Value = pHash;
            try
            {
                conn.Open();
                cmd.ExecuteNonQuery();
            }
            finally { Close(conn, cmd); }
        }

        public static List<LaaClaimCodeLimit> GetLAAClaimCodeLimits(string pConn, string pLAA_AreaCode, int pLAAFeeLimitsDateRange)
        {
            List<LaaClaimCodeLimit> list = new List<LaaClaimCodeLimit>();
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = NewCommand(conn, "uspGetLAAClaimCodeLimits");
            cmd.Parameters.Add("@AreaCode", SqlDbType.NVarChar, 10).Value = (object)pLAA_AreaCode ?? DBNull.Value;
            cmd.Parameters.Add("@DateRange", SqlDbType.Int).Value = pLAAFeeLimitsDateRange;
            try
            {
                conn.Open();
                SqlDataReader r = cmd.ExecuteReader();
                while (r.Read())
                {
                    LaaClaimCodeLimit l = new LaaClaimCodeLimit();
                    if (!r.IsDBNull(0)) l.ClaimCodeRule = r.GetString(0);
                    if (!r.IsDBNull(1)) l.Area = r.GetString(1);
                    if (!r.IsDBNull(2)) l.DateRange = r.GetInt32(2);
                    if (!r.IsDBNull(3)) l.Type = r.GetString(3);
                    if (!r.IsDBNull(4)) l.Limit = r.GetDecimal(4);
                    list.Add(l);
                }
                r.Close();
            }
            finally { Close(conn, cmd); }
            return list;
        }

        /// <summary>
        /// Magistrates' court standard fee for the category and area in the fee date range (LAAFeeSetsAndLimits) holding the representation order date:
        /// core costs up to the lower limit earn the lower fee (capped at that limit), else the higher fee (capped at the higher limit, the escape threshold).
        /// pApplyUplift adds the schedule's uplift %; pIncludeTravelWaiting gives its travel and waiting cap; no caller input gives a VAT reclaim (0).
        /// </summary>
        public static void GetStandardFees(string pConn, List<DateRange> pDateRanges, DateTime pRepresentationOrderDate, string pLAA_AreaCode,
            string pStandardFeeCategory, bool pApplyUplift, bool pIncludeTravelWaiting, decimal pCoreCosts, ref string pCategoryUsed, ref decimal pStandardFee,
            ref decimal pEscapeFee, ref decimal pCaseUplift, ref decimal pCappedStandardFee, ref decimal pCappedTravelWaiting, ref decimal pVATReclaim)
        {
            DateRange range = pDateRanges == null ? null : pDateRanges.FirstOrDefault(p => p.Type == MyEnums.Parm_DateRanges_LAAFeeSetsAndLimits
                && p.StartDate <= pRepresentationOrderDate && p.EndDate >= pRepresentationOrderDate);
            if (range == null) throw new Exception("No LAA fee date range holds the representation order date " + pRepresentationOrderDate.ToShortDateString());

            decimal[] fee = null; // lower fee, lower limit, higher fee, higher limit, uplift %, travel and waiting cap
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = NewCommand(conn, "uspGetLAAStandardFees");
            cmd.Parameters.Add("@DateRange", SqlDbType.Int).Value = range.ID;
            cmd.Parameters.Add("@AreaCode", SqlDbType.NVarChar, 10).Value = (object)pLAA_AreaCode ?? DBNull.Value;
            cmd.Parameters.Add("@StandardFeeCategory", SqlDbType.NVarChar, 20).Value = (object)pStandardFeeCategory ?? DBNull.Value;
            try
            {
                conn.Open();
                SqlDataReader r = cmd.ExecuteReader();
                if (r.Read()) fee = Enumerable.Range(0, 6).Select(i => r.IsDBNull(i) ? 0m : r.GetDecimal(i)).ToArray();
                r.Close();
            }
            finally { Close(conn, cmd); }
            if (fee == null) throw new Exception("No magistrates' court standard fee for category " + pStandardFeeCategory + " in area " + pLAA_AreaCode);

            bool lower = pCoreCosts <= fee[1];
            pCategoryUsed = lower ? "Lower Standard Fee" : pCoreCosts <= fee[3] ? "Higher Standard Fee" : "Non-Standard Fee";
            pStandardFee = lower ? fee[0] : fee[2];
            pCappedStandardFee = lower ? fee[1] : fee[3];
            pEscapeFee = fee[3];
            pCaseUplift = pApplyUplift ? Math.Round(pStandardFee * fee[4] / 100, 2, MidpointRounding.AwayFromZero) : 0;
            pStandardFee += pCaseUplift;
            pCappedTravelWaiting = pIncludeTravelWaiting ? fee[5] : 0;
            pVATReclaim = 0;
        }

        /// <summary>Saves one loss list (pLossType) of a case/pack by the rows' flags: deleted rows are removed, new (added or ID 0) and updated rows written. The list then holds what is stored, new rows with their IDs.</summary>
        public static void UpdateLossDetails(string pConn, string pUserID, int pCaseID, int pPackID, char pLossType, List<LossDetails> pLosses)
        {
            if (pLosses == null) return;
            SqlConnection conn = new SqlConnection(pConn);
            try
            {
                conn.Open();
                for (int i = 0; i < pLosses.Count; i++)
                {
                    LossDetails l = pLosses[i];
                    if (l.deleted)
                    {
                        if (l.ID == 0) continue;
                        using (SqlCommand del = NewCommand(conn, "uspDeleteLossDetails"))
                        {
                            del.Parameters.Add("@ID", SqlDbType.Int).Value = l.ID;
                            del.ExecuteNonQuery();
                        }
                        continue;
                    }
                    if (!l.added && !l.updated && l.ID != 0) continue;
                    using (SqlCommand cmd = NewCommand(conn, "uspUpdateLossDetails"))
                    {
                        Func<object, object> v = o => o ?? DBNull.Value;
                        SqlParameterCollection p = cmd.Parameters;
                        p.Add("@ID", SqlDbType.Int).Value = l.ID;
                        p.Add("@CaseID", SqlDbType.Int).Value = pCaseID;
                        p.Add("@PackID", SqlDbType.Int).Value = pPackID;
                        p.Add("@Type", SqlDbType.NChar, 1).Value = pLossType.ToString();
                        p.Add("@LossType", SqlDbType.Int).Value = l.LossType;
                        p.Add("@EvidenceFilename", SqlDbType.NVarChar, 500).Value = v(l.EvidenceFilename);
                        p.Add("@GrossValue", SqlDbType.Money).Value = l.GrossValue;
                        p.Add("@PercContribNegDeductions", SqlDbType.Decimal).Value = l.PercContribNegDeductions;
                        p.Add("@GrossValueAfterContrib", SqlDbType.Money).Value = l.GrossValueAfterContrib;
                        p.Add("@Comments", SqlDbType.NVarChar, -1).Value = v(l.Comments);
                        p.Add("@InterimPaymentRequestDate", SqlDbType.DateTime).Value = l.InterimPaymentRequestDate == default(DateTime) ? (object)DBNull.Value : l.InterimPaymentRequestDate;
                        p.Add("@DocumentStatus", SqlDbType.NVarChar, 10).Value = v(l.DocumentStatus);
                        p.Add("@Agreed", SqlDbType.Bit).Value = l.Agreed;
                        p.Add("@AmountInDispute", SqlDbType.Money).Value = l.AmountInDispute;
                        p.Add("@PercInterestRate", SqlDbType.Decimal).Value = l.PercInterestRate;
                        p.Add("@Interest", SqlDbType.Money).Value = l.Interest;
                        p.Add("@VATValue", SqlDbType.Money).Value = l.VATValue;
                        p.Add("@Instructions", SqlDbType.NVarChar, -1).Value = v(l.Instructions);
                        p.Add("@LossSubType", SqlDbType.Int).Value = l.LossSubType;
                        p.Add("@TariffType", SqlDbType.SmallInt).Value = l.TariffType;
                        p.Add("@InjuryDuration", SqlDbType.SmallInt).Value = l.InjuryDuration;
                        p.Add("@ExcepCircUplift", SqlDbType.Bit).Value = l.ExcepCircUplift;
                        p.Add("@ExcepCircUpliftPercent", SqlDbType.SmallInt).Value = l.ExcepCircUpliftPercent;
                        p.Add("@ExcepCircUpliftReason", SqlDbType.NVarChar, 500).Value = v(l.ExcepCircUpliftReason);
                        p.Add("@LossOngoing", SqlDbType.Bit).Value = l.LossOngoing;
                        p.Add("@EvidenceAvailable", SqlDbType.NChar, 1).Value = l.EvidenceAvailable == '\0' ? (object)DBNull.Value : l.EvidenceAvailable.ToString();
                        p.Add("@ECResult", SqlDbType.NVarChar, 50).Value = v(l.ECResult);
                        p.Add("@RMResult", SqlDbType.NVarChar, 50).Value = v(l.RMResult);
                        p.Add("@UserID", SqlDbType.NVarChar, 50).Value = v(pUserID);
                        p.Add("@OutID", SqlDbType.Int).Direction = ParameterDirection.Output;
                        cmd.ExecuteNonQuery();
                        l.ID = Convert.ToInt32(p["@OutID"].Value);
                    }
                    l.Type = pLossType;
                    l.added = false;
                    l.updated = false;
                    pLosses[i] = l;
                }
                pLosses.RemoveAll(l => l.deleted);
            }
            finally { Close(conn, null); }
        }

        /// <summary>Reads one loss list (pLossType) of a case/pack; columns in LossDetails' field order.</summary>
        public static List<LossDetails> ReadLossDetails(string pConn, int pCaseID, int pPackID, char pLossType)
        {
            List<LossDetails> list = new List<LossDetails>();
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = NewCommand(conn, "uspGetLossDetails");
            cmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = pCaseID;
            cmd.Parameters.Add("@PackID", SqlDbType.Int).Value = pPackID;
            cmd.Parameters.Add("@Type", SqlDbType.NChar, 1).Value = pLossType.ToString();
            try
            {
                conn.Open();
                SqlDataReader r = cmd.ExecuteReader();
                while (r.Read())
                {
                    LossDetails l = new LossDetails();
                    Func<int, bool> n = i => r.IsDBNull(i);
                    Func<int, char> c = i => n(i) || r.GetString(i).Length == 0 ? '\0' : r.GetString(i)[0];
                    if (!n(0)) l.ID = r.GetInt32(0);
                    l.Type = c(1);
                    if (!n(2)) l.LossType = r.GetInt32(2);
                    if (!n(3)) l.EvidenceFilename = r.GetString(3);
                    if (!n(4)) l.GrossValue = r.GetDecimal(4);
                    if (!n(5)) l.PercContribNegDeductions = r.GetDecimal(5);
                    if (!n(6)) l.GrossValueAfterContrib = r.GetDecimal(6);
                    if (!n(7)) l.Comments = r.GetString(7);
                    if (!n(8)) l.InterimPaymentRequestDate = r.GetDateTime(8);
                    if (!n(9)) l.DocumentStatus = r.GetString(9);
                    if (!n(10)) l.Agreed = r.GetBoolean(10);
                    if (!n(11)) l.AmountInDispute = r.GetDecimal(11);
                    if (!n(12)) l.PercInterestRate = r.GetDecimal(12);
                    if (!n(13)) l.Interest = r.GetDecimal(13);
                    if (!n(14)) l.VATValue = r.GetDecimal(14);
                    if (!n(15)) l.Instructions = r.GetString(15);
                    if (!n(16)) l.LossSubType = r.GetInt32(16);
                    if (!n(17)) l.TariffType = Convert.ToInt16(r.GetValue(17));
                    if (!n(18)) l.InjuryDuration = Convert.ToInt16(r.GetValue(18));
                    if (!n(19)) l.ExcepCircUplift = r.GetBoolean(19);
                    if (!n(20)) l.ExcepCircUpliftPercent = Convert.ToInt16(r.GetValue(20));
                    if (!n(21)) l.ExcepCircUpliftReason = r.GetString(21);
                    if (!n(22)) l.LossOngoing = r.GetBoolean(22);
                    l.EvidenceAvailable = c(23);
                    if (!n(24)) l.ECResult = r.GetString(24);
                    if (!n(25)) l.RMResult = r.GetString(25);
                    list.Add(l);
                }
                r.Close();
            }
            finally { Close(conn, cmd); }
            return list;
        }

        /// <summary>Runs a stored procedure and returns its first result set; pParameters may be null, pCommandTimeout 0 keeps the default timeout.</summary>
        public static DataTable GetDataTable(string pConn, string pStoredProcedure, SqlParameter[] pParameters, int pCommandTimeout)
        {
            DataTable table = new DataTable();
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = NewCommand(conn, pStoredProcedure);
            if (pParameters != null) cmd.Parameters.AddRange(pParameters);
            if (pCommandTimeout > 0) cmd.CommandTimeout = pCommandTimeout;
            SqlDataAdapter adapter = new SqlDataAdapter(cmd);
            try
            {
                conn.Open();
                adapter.Fill(table);
            }
            finally
            {
                adapter.Dispose();
                Close(conn, cmd);
            }
            return table;
        }
    }
}
