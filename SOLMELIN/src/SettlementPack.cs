/*
 * Holds a case's settlement figures, comments and flags as a value type and moves them to and from
 * SQL Server through stored procedures keyed on CaseID. Update writes the header, saves the four
 * loss lists through Utilities.UpdateLossDetails with separate record types, then replaces the
 * case's disbursements. Read fills the header, the four loss lists and the disbursements in the
 * same order. Each step opens its own connection and only the disbursement replacement runs inside
 * a transaction, so a failure part way through Update leaves the earlier steps saved. Because
 * SettlementPack is a struct, Read fills only the variable it is called on, and calling it on a
 * copy leaves the original unchanged.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Data.SqlTypes;
using System.Collections.Generic;

namespace SOLMELIN
{
    /// <summary>
    /// defines the settlement pack for (intermediate) settlement
    /// </summary>
    public struct SettlementPack
    {
        /// <summary>
        /// The only key used: every procedure and loss-list call in this struct is scoped by
        /// CaseID, so it must be set before Read or Update.
        /// </summary>
        public int CaseID { get; set; }
        public string S2LossComments { get; set; }
        public string S2OfferComments { get; set; }
        public decimal InterimPaymentReceived { get; set; }
        public decimal LossesOfferedToDate { get; set; }
        public decimal CRUDeductions { get; set; }
        public decimal NetValueOfferToDate { get; set; }
        public bool AgreementReached { get; set; }
        /// <summary>
        /// default(DateTime) stands for no agreement date. Update sends it as NULL, and Read leaves
        /// it at default when the column is NULL.
        /// </summary>
        public DateTime DateOfAgreement { get; set; }
        public decimal AgreedGrossAmount { get; set; }
        public decimal AgreedNetAmount { get; set; }
        /// <summary>
        /// The four loss lists are stored under the same CaseID and told apart only by the record
        /// type passed with them, so swapping types between lists would swap where their rows are
        /// saved and read.
        /// </summary>
        public List<LossDetails> S2Losses { get; set; }
        public List<LossDetails> S2Offer { get; set; }
        public List<LossDetails> CPLosses { get; set; }
        public List<LossDetails> CPOffer { get; set; }
        public bool DisbursementsAgreedAndPaid { get; set; }
        /// <summary>
        /// Replaced as a whole on save: UpdateDisbursements deletes the case's rows and inserts
        /// these afresh.
        /// </summary>
        public List<Disbursement> Disbursements { get; set; }
        public decimal ClaimantFinalOffer { get; set; }
        public decimal DefendantFinalOffer { get; set; }
        public bool Stage1CostsPaid { get; set; }
        public bool Stage2CostsPaid { get; set; }
        public decimal S2InterimPaymentAmount { get; set; }
        public decimal CRUBenefitsReceived { get; set; }
        public string CRUBenefitsComments { get; set; }
        public bool UpToDateCRUCertificate { get; set; }
        public string CRUCertificateComments { get; set; }
        public string CRUReference { get; set; }
        public string CRUComments { get; set; }



        //*********************************************************************************
        //
        // method to update a settlement (part 2) pack to the database
        //
        //*********************************************************************************

        public int Update(string pConn, User pUser)
        {
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();

            cmd.CommandText = "uspAddCaseSettlementPack";

            cmd.CommandType = CommandType.StoredProcedure;

            cmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = this.CaseID;
            // String values are passed as they stand, with VarChar limits of 500 for the comment
            // fields and 20 for CRUReference.
            cmd.Parameters.Add("@LossComments", SqlDbType.VarChar, 500).Value = this.S2LossComments;
            cmd.Parameters.Add("@OfferComments", SqlDbType.VarChar, 500).Value = this.S2OfferComments;
            cmd.Parameters.Add("@InterimPaymentReceived", SqlDbType.Money).Value = this.InterimPaymentReceived;
            cmd.Parameters.Add("@LossesOfferedToDate", SqlDbType.Money).Value = this.LossesOfferedToDate;
            cmd.Parameters.Add("@CRUDeductions", SqlDbType.Money).Value = this.CRUDeductions;
            cmd.Parameters.Add("@NetValueOfferToDate", SqlDbType.Money).Value = this.NetValueOfferToDate;
            cmd.Parameters.Add("@AgreementReached", SqlDbType.Bit).Value = this.AgreementReached;
            // Only the date itself is tested, so AgreementReached set to true with no date still
            // sends NULL for the date.
            if (this.DateOfAgreement == default(DateTime))
            {
                cmd.Parameters.Add("@DateOfAgreement", SqlDbType.DateTime).Value = DBNull.Value;
            }
            else
            {
                cmd.Parameters.Add("@DateOfAgreement", SqlDbType.DateTime).Value = this.DateOfAgreement;
            }
            cmd.Parameters.Add("@AgreedGrossAmount", SqlDbType.Money).Value = this.AgreedGrossAmount;
            cmd.Parameters.Add("@AgreedNetAmount", SqlDbType.Money).Value = this.AgreedNetAmount;
            cmd.Parameters.Add("@DisbursementsAgreedAndPaid", SqlDbType.Bit).Value = this.DisbursementsAgreedAndPaid;
            cmd.Parameters.Add("@ClaimantFinalOffer", SqlDbType.Money).Value = this.ClaimantFinalOffer;
            cmd.Parameters.Add("@DefendantFinalOffer", SqlDbType.Money).Value = this.DefendantFinalOffer;
            cmd.Parameters.Add("@Stage1CostsPaid", SqlDbType.Bit).Value = this.Stage1CostsPaid;
            cmd.Parameters.Add("@Stage2CostsPaid", SqlDbType.Bit).Value = this.Stage2CostsPaid;
            cmd.Parameters.Add("@S2InterimPaymentAmount", SqlDbType.Money).Value = this.S2InterimPaymentAmount;
            cmd.Parameters.Add("@CRUBenefitsReceived", SqlDbType.Money).Value = this.CRUBenefitsReceived;
            cmd.Parameters.Add("@CRUBenefitsComments", SqlDbType.VarChar, 500).Value = this.CRUBenefitsComments;
            cmd.Parameters.Add("@UpToDateCRUCertificate", SqlDbType.Bit).Value = this.UpToDateCRUCertificate;
            cmd.Parameters.Add("@CRUCertificateComments", SqlDbType.VarChar, 500).Value = this.CRUCertificateComments;
            cmd.Parameters.Add("@CRUReference", SqlDbType.VarChar, 20).Value = this.CRUReference;
            cmd.Parameters.Add("@CRUComments", SqlDbType.VarChar, 500).Value = this.CRUComments;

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
                // Closed before the loss lists and disbursements are saved, so the header write is
                // already in the database when those later calls run.
                conn.Close();
                conn.Dispose();
                conn = null;
                cmd.Dispose();
                cmd = null;
            }

            // now if there are any loss entries update these too
            Utilities.UpdateLossDetails(pConn, pUser.ID, this.CaseID, 0, MyEnums.LossesRecType_S2_Claimed, this.S2Losses);
            // Each loss list is passed with its own record type and 0 as the fourth argument.
            // These are the same values Read later passes to Utilities.ReadLossDetails, so the two
            // must stay in step.
            Utilities.UpdateLossDetails(pConn, pUser.ID, this.CaseID, 0, MyEnums.LossesRecType_S2_Offered, this.S2Offer);
            Utilities.UpdateLossDetails(pConn, pUser.ID, this.CaseID, 0, MyEnums.LossesRecType_CP_Claimed, this.CPLosses);
            Utilities.UpdateLossDetails(pConn, pUser.ID, this.CaseID, 0, MyEnums.LossesRecType_CP_Offered, this.CPOffer);

            // finally any disbursements
            this.UpdateDisbursements(pConn);
            // UpdateDisbursements takes no user, unlike the header and loss-list calls. The method
            // returns 0 whenever no step throws.
            return 0;
        }

        //*********************************************************************************
        //
        // method to update disbursements to the database
        //
        //*********************************************************************************

        public int UpdateDisbursements(string pConn)
        {
            SqlConnection conn = new SqlConnection(pConn);
            SqlTransaction trans = null;
            // One command and one transaction cover the delete and every insert, so if any insert
            // fails the rollback also restores the rows the delete removed.
            SqlCommand cmd = conn.CreateCommand();

            cmd.CommandType = System.Data.CommandType.StoredProcedure;

            try
            {
                conn.Open();
                trans = conn.BeginTransaction();

                // All existing disbursements for the case are removed first, so the list on this
                // struct becomes the complete set, and a null list leaves the case with none.
                cmd.CommandText = "uspDeleteCaseDisbursements";
                cmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;
                cmd.Transaction = trans;
                cmd.ExecuteNonQuery();

                // The command text is set once for all inserts; only the parameters are cleared
                // per item.
                cmd.CommandText = "uspInsertCaseDisbursement";
                if (this.Disbursements != null)
                {
                    // cnt numbers the items from 1 in list order and is sent as the DisbursementID
                    // string. Three items get "1", "2" and "3", whatever IDs they were read with.
                    int cnt = 0;
                    foreach (var item in this.Disbursements)
                    {
                        ++cnt;
                        cmd.Parameters.Clear();

                        // we want to update claim detals from the dataset
                        cmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;
                        cmd.Parameters.Add("@DisbursementID", SqlDbType.VarChar, 50).Value = cnt.ToString();
                        cmd.Parameters.Add("@Disbursement", SqlDbType.VarChar, 100).Value = item.DisbursementDetails;
                        cmd.Parameters.Add("@AmountClaimed", SqlDbType.Money).Value = item.AmountClaimed;
                        // The item's own AmountPaid plays no part in what is written.
                        cmd.Parameters.Add("@AmountPaid", SqlDbType.Money).Value = 0;                   // set to zero at this stage                        
                        // Null and empty strings alike are stored as NULL for ReasonNotPaid and
                        // Notes, while DisbursementDetails is sent with no such conversion.
                        if (string.IsNullOrEmpty(item.ReasonNotPaid))
                        {
                            cmd.Parameters.Add("@ReasonNotPaid", SqlDbType.VarChar, 250).Value = DBNull.Value;
                        }
                        else
                        {
                            cmd.Parameters.Add("@ReasonNotPaid", SqlDbType.VarChar, 250).Value = item.ReasonNotPaid;
                        }
                        if (string.IsNullOrEmpty(item.Notes))
                        {
                            cmd.Parameters.Add("@Notes", SqlDbType.VarChar, 500).Value = DBNull.Value;
                        }
                        else
                        {
                            cmd.Parameters.Add("@Notes", SqlDbType.VarChar, 500).Value = item.Notes;
                        }
                        cmd.Transaction = trans;
                        cmd.ExecuteNonQuery();

                    }
                }
                trans.Commit();
            }
            catch
            {
                // trans is null if the connection failed to open or the transaction could not
                // begin, and then there is nothing to roll back.
                if (trans != null)
                    trans.Rollback();
                throw;
            }
            finally
            {
                conn.Close();
                conn.Dispose();
                conn = null;
                // The transaction is disposed after the connection is closed, by which point it
                // has been committed or rolled back.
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
        // method to read a settlement pack from the database
        //
        //*********************************************************************************

        public void Read(string pConn)
        {
            // Header fields change only from returned rows, so with no row they all keep the
            // values they had before the call.
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();

            cmd.CommandText = "uspRetrieveSettlementPack";

            cmd.CommandType = System.Data.CommandType.StoredProcedure;

            cmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = this.CaseID;

            try
            {
                conn.Open();
                // next execute the command
                SqlDataReader rs = cmd.ExecuteReader();
                // Columns are taken by position, starting at 1. If more than one row returns,
                // later rows overwrite earlier ones.
                while (rs.Read())
                {
                    if (!rs.IsDBNull(1))
                    {
                        this.S2LossComments = rs.GetString(1);
                    }
                    if (!rs.IsDBNull(2))
                    {
                        this.S2OfferComments = rs.GetString(2);
                    }
                    if (!rs.IsDBNull(3))
                    {
                        // Money columns are read as SqlMoney and unwrapped to decimal after the
                        // IsDBNull check, since Value on a null SqlMoney throws.
                        this.InterimPaymentReceived = rs.GetSqlMoney(3).Value;
                    }
                    if (!rs.IsDBNull(5))
                    {
                        this.LossesOfferedToDate = rs.GetSqlMoney(5).Value;
                    }
                    if (!rs.IsDBNull(6))
                    {
                        this.CRUDeductions = rs.GetSqlMoney(6).Value;
                    }
                    if (!rs.IsDBNull(7))
                    {
                        this.NetValueOfferToDate = rs.GetSqlMoney(7).Value;
                    }
                    // A NULL column resets AgreementReached, the two final offers,
                    // S2InterimPaymentAmount, CRUBenefitsReceived and UpToDateCRUCertificate to
                    // false or 0. The other fields are left as they were.
                    if (!rs.IsDBNull(8))
                    {
                        this.AgreementReached = rs.GetBoolean(8);
                    }
                    else
                    {
                        this.AgreementReached = false;
                    }
                    if (!rs.IsDBNull(9))
                    {
                        this.DateOfAgreement = rs.GetDateTime(9);
                    }
                    if (!rs.IsDBNull(10))
                    {
                        this.AgreedGrossAmount = rs.GetSqlMoney(10).Value;
                    }
                    if (!rs.IsDBNull(11))
                    {
                        this.AgreedNetAmount = rs.GetSqlMoney(11).Value;
                    }
                    if (!rs.IsDBNull(12))
                    {
                        this.DisbursementsAgreedAndPaid = rs.GetBoolean(12);
                    }
                    if (!rs.IsDBNull(13))
                    {
                        this.ClaimantFinalOffer = rs.GetSqlMoney(13).Value;
                    }
                    else
                    {
                        this.ClaimantFinalOffer = 0;
                    }
                    if (!rs.IsDBNull(14))
                    {
                        this.DefendantFinalOffer = rs.GetSqlMoney(14).Value;
                    }
                    else
                    {
                        this.DefendantFinalOffer = 0;
                    }
                    if (!rs.IsDBNull(15))
                    {
                        this.Stage1CostsPaid = rs.GetBoolean(15);
                    }
                    if (!rs.IsDBNull(16))
                    {
                        this.Stage2CostsPaid = rs.GetBoolean(16);
                    }
                    if (!rs.IsDBNull(17))
                    {
                        this.S2InterimPaymentAmount = rs.GetSqlMoney(17).Value;
                    }
                    else
                    {
                        this.S2InterimPaymentAmount = 0;
                    }
                    if (!rs.IsDBNull(18))
                    {
                        this.CRUBenefitsReceived = rs.GetSqlMoney(18).Value;
                    }
                    else
                    {
                        this.CRUBenefitsReceived = 0;
                    }
                    if (!rs.IsDBNull(19))
                    {
                        this.CRUBenefitsComments = rs.GetString(19);
                    }
                    if (!rs.IsDBNull(20))
                    {
                        this.UpToDateCRUCertificate = rs.GetBoolean(20);
                    }
                    else
                    {
                        this.UpToDateCRUCertificate = false;
                    }
                    if (!rs.IsDBNull(21))
                    {
                        this.CRUCertificateComments = rs.GetString(21);
                    }
                    if (!rs.IsDBNull(22))
                    {
                        this.CRUReference = rs.GetString(22);
                    }
                    if (!rs.IsDBNull(23))
                    {
                        this.CRUComments = rs.GetString(23);
                    }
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
            // now read the general stage 2 losses and offers
            this.S2Losses = Utilities.ReadLossDetails(pConn, this.CaseID, 0, MyEnums.LossesRecType_S2_Claimed);
            // The loss lists are read with the same record types and 0 argument that Update writes
            // them with, and each call replaces its list outright.
            this.S2Offer = Utilities.ReadLossDetails(pConn, this.CaseID, 0, MyEnums.LossesRecType_S2_Offered);

            // now read the claim pack losses and offers and any disbursement for the case
            this.CPLosses = Utilities.ReadLossDetails(pConn, this.CaseID, 0, MyEnums.LossesRecType_CP_Claimed);
            this.CPOffer = Utilities.ReadLossDetails(pConn, this.CaseID, 0, MyEnums.LossesRecType_CP_Offered);
            // Disbursements are read last and assigned as a new list, so any earlier list on this
            // struct is discarded.
            this.Disbursements = this.ReadDisbursements(pConn);
        }

        /// <summary>
        /// Returns every disbursement row for CaseID, mapped by position from column 1, with column
        /// 0 not read. An empty list, not null, comes back when the case has none.
        /// </summary>
        private List<Disbursement> ReadDisbursements(string pConn)
        {
            List<Disbursement> result = new List<Disbursement>();

            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();
            cmd.CommandText = "uspRetrieveCaseDisbursements";
            cmd.CommandType = System.Data.CommandType.StoredProcedure;
            cmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = this.CaseID;

            try
            {
                conn.Open();
                // next execute the command
                SqlDataReader rs = cmd.ExecuteReader();
                while (rs.Read())
                {
                    Disbursement row = new Disbursement();

                    if (!rs.IsDBNull(1))
                        row.DisbursementID = rs.GetString(1);
                    if (!rs.IsDBNull(2))
                        row.DisbursementDetails = rs.GetString(2);
                    if (!rs.IsDBNull(3))
                        row.AmountClaimed = rs.GetSqlMoney(3).Value;
                    if (!rs.IsDBNull(4))
                        row.AmountPaid = rs.GetSqlMoney(4).Value;
                    // NULL ReasonNotPaid and Notes are set to null explicitly, matching what
                    // UpdateDisbursements writes for null or empty values.
                    if (!rs.IsDBNull(5))
                    {
                         row.ReasonNotPaid  = rs.GetString(5);
                    }
                    else
                    {
                        row.ReasonNotPaid = null ;
                    }
                    if (!rs.IsDBNull(6))
                    {
                        row.Notes = rs.GetString(6);
                    }
                    else
                    {
                        row.Notes = null ;
                    }
                    result.Add(row);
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
    }

    /// <summary>
    /// record with the S2 pack details
    /// </summary>
    public struct SettlementPackInfo
    {
        public int PackID { get; set; }
    }
}
