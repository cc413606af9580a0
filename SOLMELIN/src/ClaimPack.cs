/*
 * Loads and saves a claim pack and its child rows through SQL Server stored procedures, opening a
 * new connection for every call. Update writes the pack header and takes the ID returned in the
 * output parameter. It then passes that ID to UpdateDetails, which deletes or updates each flagged
 * detail row inside one transaction. Read fills the header from the returned rows, then calls
 * GetClaimPackJudgmentsForClaim and ReadDetails with the ID it just read, so both child lists
 * follow whatever header was found. The header write and the detail transaction are separate, so a
 * failure in the details leaves the header change in place.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
    /// <summary>
    /// Create a claim pack structure
    /// </summary>
    public class ClaimPack
    {
        public int ID { get; set; }
        public string PackType { get; set; }
        public int CaseID { get; set; }
        public int ClaimIndex { get; set; }
        public string Comments { get; set; }
        public string LastUpdatedUser { get; set; }
        public DateTime LastUpdatedTime { get; set; }
        public DateTime AddedTime { get; set; }
        public bool Updated { get; set; }
        public bool Deleted { get; set; }
        /// <summary>
        /// Filled by Read through ReadDetails. UpdateDetails walks it and acts only on items whose
        /// Deleted or Updated flag is set, so items loaded and left unflagged cause no database
        /// call.
        /// </summary>
        public List<ClaimPackDetail> ClaimPackDetails;
        /// <summary>
        /// Rebuilt from scratch by GetClaimPackJudgmentsForClaim; no method here writes these rows
        /// back.
        /// </summary>
        public List<ClaimPackJudgment> ClaimPackJudgments;

        //*********************************************************************************
        //
        // method to update the claim pack record using user record
        //
        //*********************************************************************************

        public int Update(string pConn, User pUser)
        {
            // The change stays on the object, so after Update a pack that started with ClaimIndex
            // 0 reports 1.
            if (this.ClaimIndex == 0)
                this.ClaimIndex = 1;   // just in case this claim index has not been provided

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();

            cmd.CommandText = "uspUpdateClaimPack";

            cmd.CommandType = System.Data.CommandType.StoredProcedure;

            cmd.Parameters.Add("@ID", SqlDbType.Int).Value = this.ID;
            cmd.Parameters.Add("@PackType", SqlDbType.Char, 1).Value = this.PackType;
            cmd.Parameters.Add("@ClaimIndex", SqlDbType.Int).Value = this.ClaimIndex;
            cmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = this.CaseID;
            // A null Comments is sent as database NULL, while an empty string is sent as an empty
            // string.
            cmd.Parameters.Add("@Comments", SqlDbType.NVarChar, 500).Value = (object)this.Comments ?? DBNull.Value;
            // pUser is dereferenced here, so a null user throws before the connection is opened.
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUser.ID;
            // The procedure hands a pack ID back through this output parameter, which is read only
            // after ExecuteNonQuery completes.
            SqlParameter prm = cmd.Parameters.Add("@OutID", SqlDbType.Int);
            prm.Direction = System.Data.ParameterDirection.Output;

            try
            {
                conn.Open();
                // next execute the command
                cmd.ExecuteNonQuery();
                // ID is replaced here, before the details are saved, so UpdateDetails below
                // attaches every detail row to the ID the procedure returned rather than the one
                // sent in.
                this.ID = Convert.ToInt32(cmd.Parameters["@OutID"].Value);
            }
            catch
            {
                throw;
            }
            finally
            {
                // Runs whether or not the procedure threw, so the connection is released on both
                // paths before any exception reaches the caller.
                conn.Close();
                conn.Dispose();
                conn = null;
                cmd.Dispose();
                cmd = null;
            }

            // now update the claim pack details
            this.UpdateDetails(pConn, pUser.ID, this.ID);

            // Returns 0 whenever nothing throws. The details are saved in their own transaction
            // after the header connection has closed, so a failure there leaves the header write
            // committed.
            return 0;
        }

        //*********************************************************************************
        //
        // method to delete the claim pack record using user record
        //
        //*********************************************************************************

        public bool Delete(string pConn, User pUser)
        {
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();

            cmd.CommandText = "uspDeleteClaimPack";

            cmd.CommandType = System.Data.CommandType.StoredProcedure;

            // Only the pack ID and the user are sent; the detail and judgment lists on this object
            // are neither read nor cleared.
            cmd.Parameters.Add("@ID", SqlDbType.Int).Value = this.ID;
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUser.ID;

            try
            {
                conn.Open();
                // next execute the command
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
            // Any database error is rethrown above, so reaching this line only means the procedure
            // ran; true does not say whether a row matched.
            return true;
        }

        //*********************************************************************************
        //
        // method to read a claim pack record using passed data
        //
        //*********************************************************************************

        public bool Read(string pConn)
        {
            // Stays false unless the procedure returns at least one row, and that is what the
            // caller gets back as found or not found.
            bool result = false;
            if (this.ClaimIndex == 0)
                this.ClaimIndex = 1;   // just in case this claim index has not been provided

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();

            cmd.CommandText = "uspReadClaimPack";

            cmd.CommandType = System.Data.CommandType.StoredProcedure;

            // All four values go to the procedure together, so ID, ClaimIndex, PackType and CaseID
            // should hold what the caller wants matched before Read is called.
            cmd.Parameters.Add("@ID", SqlDbType.Int).Value = this.ID;
            cmd.Parameters.Add("@ClaimIndex", SqlDbType.Int).Value = this.ClaimIndex;


            cmd.Parameters.Add("@PackType", SqlDbType.Char, 1).Value = this.PackType;
            cmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = this.CaseID;

            try
            {
                conn.Open();
                // next execute the command
                SqlDataReader rs = cmd.ExecuteReader();
                // Columns are read by position 0 to 7. If several rows come back, each one
                // overwrites the fields and the last row wins; a NULL column leaves the property's
                // earlier value in place.
                while (rs.Read())
                {
                    result = true;
                    if (!rs.IsDBNull(0))
                        this.ID = rs.GetInt32(0);
                    if (!rs.IsDBNull(1))
                        this.PackType = rs.GetString(1);
                    if (!rs.IsDBNull(2))
                        this.CaseID = rs.GetInt32(2);
                    if (!rs.IsDBNull(3))
                        this.ClaimIndex = rs.GetInt32(3);
                    if (!rs.IsDBNull(4))
                        this.Comments = rs.GetString(4);
                    if (!rs.IsDBNull(5))
                        this.LastUpdatedTime = rs.GetDateTime(5);
                    if (!rs.IsDBNull(6))
                        this.LastUpdatedUser = rs.GetString(6);
                    if (!rs.IsDBNull(7))
                        this.AddedTime = rs.GetDateTime(7);
                }
                rs.Close();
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
            // Runs even when no row was found, using ID as it stands. It must follow the reader
            // loop so that it sees the ID taken from column 0.
            this.GetClaimPackJudgmentsForClaim(pConn);

            // need to read the claim pack details too
            this.ClaimPackDetails = ReadDetails(pConn, this.ID);

            return result;
        }


        //*********************************************************************************
        //
        // method to update the claim pack details records using passed users
        //
        //*********************************************************************************

        public int UpdateDetails(string pConn, string pUserID, int pClaimPackID)
        {
            SqlConnection conn = new SqlConnection(pConn);
            SqlTransaction trans = null;
            // One command is reused for every item, with its text and parameters reset per item.
            // All calls share one transaction, so the detail changes land together or not at all.
            SqlCommand cmd = conn.CreateCommand();
            cmd.CommandType = System.Data.CommandType.StoredProcedure;

            try
            {
                conn.Open();
                trans = conn.BeginTransaction();

                // update details table
                if (this.ClaimPackDetails != null)
                {
                    // Deleted is checked first, so an item flagged both Deleted and Updated is
                    // only deleted, and an item with neither flag is skipped.
                    foreach (var item in this.ClaimPackDetails)
                    {
                        cmd.Parameters.Clear();
                        if (item.Deleted)
                        {
                            cmd.CommandText = "uspDeleteClaimPackDetail";
                            cmd.Parameters.Add("@ID", SqlDbType.Int).Value = item.ID;
                            cmd.Transaction = trans;
                            cmd.ExecuteNonQuery();
                        }
                        else if (item.Updated)
                        {
                            cmd.CommandText = "uspUpdateClaimPackDetail";

                            // we want to update details from the dataset
                            cmd.Parameters.Add("@ID", SqlDbType.Int).Value = item.ID;
                            cmd.Parameters.Add("@ClaimPackID", SqlDbType.Int).Value = pClaimPackID;
                            cmd.Parameters.Add("@ClaimType", SqlDbType.Int).Value = item.ClaimType;
                            // A sub-type of 0 means none and is stored as NULL; any other value is
                            // sent as is.
                            if (item.ClaimSubType == 0)
                                cmd.Parameters.Add("@ClaimSubType", SqlDbType.Int).Value = DBNull.Value;
                            else
                                cmd.Parameters.Add("@ClaimSubType", SqlDbType.Int).Value = item.ClaimSubType;
                            // GroundsForDefence becomes NULL only when null, so an empty string is
                            // saved as empty. EvidenceFilename below becomes NULL for both null
                            // and empty.
                            if (item.GroundsForDefence == null)
                                cmd.Parameters.Add("@GroundsForDefence", SqlDbType.NVarChar, 100).Value = DBNull.Value;
                            else
                                cmd.Parameters.Add("@GroundsForDefence", SqlDbType.NVarChar, 100).Value = item.GroundsForDefence;
                            if (string.IsNullOrEmpty(item.EvidenceFilename))
                                cmd.Parameters.Add("@EvidenceFileName", SqlDbType.NVarChar, 100).Value = DBNull.Value;
                            else
                                cmd.Parameters.Add("@EvidenceFileName", SqlDbType.NVarChar, 100).Value = item.EvidenceFilename;
                            cmd.Parameters.Add("@Comments", SqlDbType.NVarChar, 500).Value = (object)item.Comments ?? DBNull.Value;
                            cmd.Parameters.Add("@GrossValue", SqlDbType.Money).Value = item.GrossValue;
                            cmd.Parameters.Add("@VATValue", SqlDbType.Money).Value = item.VATValue;
                            cmd.Parameters.Add("@NetValue", SqlDbType.Money).Value = item.NetValue;
                            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUserID;
                            SqlParameter prm = cmd.Parameters.Add("@OutID", SqlDbType.Int);
                            prm.Direction = System.Data.ParameterDirection.Output;
                            cmd.Transaction = trans;
                            cmd.ExecuteNonQuery();
                            // The returned ID is written back onto the item, so a caller holding
                            // the list sees the ID the procedure handed back.
                            item.ID = Convert.ToInt32(cmd.Parameters["@OutID"].Value);
                        }
                    }
                }
                // Also reached when ClaimPackDetails is null, which commits an empty transaction
                // and returns 0.
                trans.Commit();
            }
            catch
            {
                // trans is still null if Open or BeginTransaction failed, and in that case there
                // is nothing to roll back.
                if (trans != null)
                    trans.Rollback();
                throw;
            }
            finally
            {
                conn.Close();
                conn.Dispose();
                conn = null;
                if (trans != null)
                    trans.Dispose();
                trans = null;
                cmd.Dispose();
                cmd = null;
            }
            return 0;
        }

        //*********************************************************************************
        //
        // method to read a claim pack details from the database
        //
        //*********************************************************************************

        public List<ClaimPackDetail> ReadDetails(string pConn, int pClaimPackId)
        {
            // Starts empty, so a pack with no detail rows yields an empty list rather than null.
            // The method returns the list and leaves assigning ClaimPackDetails to the caller, as
            // Read does.
            List<ClaimPackDetail> result = new List<ClaimPackDetail>();

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();
            cmd.CommandText = "uspReadClaimPackDetails";
            cmd.CommandType = System.Data.CommandType.StoredProcedure;

            cmd.Parameters.Add("@ClaimPackID", SqlDbType.Int).Value = pClaimPackId;

            try
            {
                conn.Open();
                // next execute the command
                SqlDataReader rs = cmd.ExecuteReader();
                // Each row becomes a new ClaimPackDetail filled by column position 0 to 12, and a
                // NULL column leaves that property at its default.
                while (rs.Read())
                {
                    ClaimPackDetail det = new ClaimPackDetail();
                    if (!rs.IsDBNull(0))
                        det.ID = rs.GetInt32(0);

                    if (!rs.IsDBNull(1))
                        det.ClaimPackID = rs.GetInt32(1);

                    if (!rs.IsDBNull(2))
                        det.ClaimType = rs.GetInt32(2);

                    if (!rs.IsDBNull(3))
                        det.ClaimSubType = rs.GetInt32(3);

                    if (!rs.IsDBNull(4))
                        det.GroundsForDefence = rs.GetString(4);

                    if (!rs.IsDBNull(5))
                        det.EvidenceFilename = rs.GetString(5);

                    if (!rs.IsDBNull(6))
                        det.Comments = rs.GetString(6);

                    // Money columns are read as SqlMoney and unwrapped to decimal. The IsDBNull
                    // check must come first because Value on a null SqlMoney throws.
                    if (!rs.IsDBNull(7))
                        det.GrossValue = rs.GetSqlMoney(7).Value;

                    if (!rs.IsDBNull(8))
                        det.VATValue = rs.GetSqlMoney(8).Value;

                    if (!rs.IsDBNull(9))
                        det.NetValue = rs.GetSqlMoney(9).Value;

                    if (!rs.IsDBNull(10))
                        det.LastUpdatedTime = rs.GetDateTime(10);

                    if (!rs.IsDBNull(11))
                        det.LastUpdatedUser = rs.GetString(11);

                    if (!rs.IsDBNull(12))
                        det.AddedTime = rs.GetDateTime(12);

                    result.Add(det);
                }
                rs.Close();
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
            return result;
        }

        //*********************************************************************************
        //
        // method to read a claim pack judgments from the database
        //
        //*********************************************************************************

        public void GetClaimPackJudgmentsForClaim(string pConn)
        {
            // The list is replaced before the query runs, so earlier judgments are dropped. If the
            // query throws, the list is left empty or holds only the rows read so far.
            this.ClaimPackJudgments = new List<ClaimPackJudgment>();

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();

            cmd.CommandText = "uspGetClaimPackJudgmentsForClaim";

            cmd.CommandType = System.Data.CommandType.StoredProcedure;

            // Keyed on this.ID alone, so ID must already hold the pack's ID; Read calls this only
            // after filling ID from the header row.
            cmd.Parameters.Add("@ClaimPackID", SqlDbType.Int).Value = this.ID;

            try
            {
                conn.Open();
                // next execute the command
                SqlDataReader rs = cmd.ExecuteReader();
                // Only three columns are taken, by position: ID, JudgmentIndex and PaymentStatus.
                while (rs.Read())
                {
                    ClaimPackJudgment det = new ClaimPackJudgment();
                    if (!rs.IsDBNull(0))
                        det.ID = rs.GetInt32(0);
                    if (!rs.IsDBNull(1))
                        det.JudgmentIndex = rs.GetInt32(1);
                    if (!rs.IsDBNull(2))
                        det.PaymentStatus = rs.GetString(2);

                    this.ClaimPackJudgments.Add(det);
                }
                rs.Close();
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
    }
}
