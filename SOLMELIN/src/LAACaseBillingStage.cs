/*
 * Represents one LAA case billing stage as a field-and-property record and moves it to and from
 * SQL Server through stored procedures. Each call opens and closes its own connection from the
 * supplied connection string. AddCaseBillingStage is the pricing path: for a new record it sums
 * the selected transactions into costs, disbursements, travel and waiting totals, and picks a
 * claim value by the fee type of the matching claim code limit. It then calls AddUpdate, which
 * sends every stored field plus a table of transaction IDs. Read, Delete, TryLock and UnLock all
 * key on ID, where zero marks a record not yet stored.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using Newtonsoft.Json.Linq;

namespace SOLMELIN
{
    /// <summary>
    /// Instances are filled either by setting properties before AddCaseBillingStage or AddUpdate,
    /// or by setting ID and calling Read; the CRUD methods read and write the instance's own fields
    /// rather than returning a new object.
    /// </summary>
    public class LAACaseBillingStage
    {
        #region VariableDeclarations

        /// <summary>
        /// Zero means the record has not been inserted yet. AddCaseBillingStage uses it to decide
        /// whether to price transactions, and AddUpdate uses it to decide whether to take the new
        /// identity from the procedure.
        /// </summary>
        private int m_ID;
        private int m_CaseID;
        private string m_Type;
        private DateTime m_DateAdded;
        private string m_FeeEarner;
        private string m_BillingStage;
        /// <summary>
        /// AddUpdate sends a value of 0 as a database null, so 0 and "not billed" are treated alike
        /// on save.
        /// </summary>
        private int? m_BilledBatchNumber;
        private DateTime? m_BilledDate;
        private DateTime? m_ConcludedDate;
        private string m_OutcomeCode;
        private DateTime? m_SubmissionMonth;
        private decimal? m_ClaimedValueNet;
        private decimal? m_ClaimedValueVAT;
        private decimal? m_ClaimedValueGross;
        /// <summary>
        /// The three ActualValue fields are non-nullable and are only assigned in Read; AddUpdate
        /// does not pass them to the update procedure.
        /// </summary>
        private decimal m_ActualValueNet;
        private decimal m_ActualValueVAT;
        private decimal m_ActualValueGross;
        private decimal? m_CostsValueNet;
        private decimal? m_CostsValueVAT;
        private decimal? m_CostsValueGross;
        private decimal? m_DisbursementsNet;
        private decimal? m_DisbursementsVAT;
        private decimal? m_DisbursementsGross;
        private decimal? m_WaitingNet;
        private decimal? m_WaitingVAT;
        private decimal? m_WaitingGross;
        private decimal? m_TravelNet;
        private decimal? m_TravelVAT;
        private decimal? m_TravelGross;
        private string m_ClaimCode;
        private int? m_OffenceCode;
        private bool? m_VATIndicator;
        private bool? m_DutySolicitor;
        private bool? m_YouthCourt;
        private int? m_NoOfSuspectsOrDefendants;
        private int? m_NoOfAttendances;
        private string m_StandardFeeCategory;
        private DateTime? m_RepresentationOrderDate;
        private string m_LockUser;
        /// <summary>
        /// Set by AddCaseBillingStage: false for FixedFee and ActualCosts, and true for PSFees and
        /// MagCourtFees only when core costs exceed ThresholdNet.
        /// </summary>
        private bool? m_ThresholdExceeded;
        /// <summary>
        /// Escape threshold that core costs are compared against; it is only assigned for the
        /// PSFees and MagCourtFees fee types.
        /// </summary>
        private decimal? m_ThresholdNet;
        /// <summary>
        /// Net total of the selected transactions that fall outside the disbursement, travel and
        /// waiting types. It drives the threshold test in AddCaseBillingStage.
        /// </summary>
        private decimal? m_CoreCosts;
        /// <summary>
        /// Only filled by Read from column 35; the update procedure receives the user ID instead of
        /// these two values.
        /// </summary>
        private DateTime m_LastUpdatedTime;
        private string m_LastUpdatedUser;
        #endregion

        #region Properties

        public int ID
        {
            get { return m_ID; }
            set { m_ID = value; }
        }

        public int CaseID
        {
            get { return m_CaseID; }
            set { m_CaseID = value; }
        }

        public string Type
        {
            get { return m_Type; }
            set { m_Type = value; }
        }

        public DateTime DateAdded
        {
            get { return m_DateAdded; }
            set { m_DateAdded = value; }
        }

        public string FeeEarner
        {
            get { return m_FeeEarner; }
            set { m_FeeEarner = value; }
        }

        public string BillingStage
        {
            get { return m_BillingStage; }
            set { m_BillingStage = value; }
        }

        public int? BilledBatchNumber
        {
            get { return m_BilledBatchNumber; }
            set { m_BilledBatchNumber = value; }
        }

        public DateTime? BilledDate
        {
            get { return m_BilledDate; }
            set { m_BilledDate = value; }
        }

        public DateTime? ConcludedDate
        {
            get { return m_ConcludedDate; }
            set { m_ConcludedDate = value; }
        }

        public string OutcomeCode
        {
            get { return m_OutcomeCode; }
            set { m_OutcomeCode = value; }
        }

        public DateTime? SubmissionMonth
        {
            get { return m_SubmissionMonth; }
            set { m_SubmissionMonth = value; }
        }

        public decimal? ClaimedValueNet
        {
            get { return m_ClaimedValueNet; }
            set { m_ClaimedValueNet = value; }
        }

        public decimal? ClaimedValueVAT
        {
            get { return m_ClaimedValueVAT; }
            set { m_ClaimedValueVAT = value; }
        }

        public decimal? ClaimedValueGross
        {
            get { return m_ClaimedValueGross; }
            set { m_ClaimedValueGross = value; }
        }

        public decimal ActualValueNet
        {
            get { return m_ActualValueNet; }
            set { m_ActualValueNet = value; }
        }

        public decimal ActualValueVAT
        {
            get { return m_ActualValueVAT; }
            set { m_ActualValueVAT = value; }
        }

        public decimal ActualValueGross
        {
            get { return m_ActualValueGross; }
            set { m_ActualValueGross = value; }
        }

        public decimal? CostsValueNet
        {
            get { return m_CostsValueNet; }
            set { m_CostsValueNet = value; }
        }

        public decimal? CostsValueVAT
        {
            get { return m_CostsValueVAT; }
            set { m_CostsValueVAT = value; }
        }

        public decimal? CostsValueGross
        {
            get { return m_CostsValueGross; }
            set { m_CostsValueGross = value; }
        }

        public decimal? DisbursementsNet
        {
            get { return m_DisbursementsNet; }
            set { m_DisbursementsNet = value; }
        }

        public decimal? DisbursementsVAT
        {
            get { return m_DisbursementsVAT; }
            set { m_DisbursementsVAT = value; }
        }

        public decimal? DisbursementsGross
        {
            get { return m_DisbursementsGross; }
            set { m_DisbursementsGross = value; }
        }

        public decimal? WaitingNet
        {
            get { return m_WaitingNet; }
            set { m_WaitingNet = value; }
        }

        public decimal? WaitingVAT
        {
            get { return m_WaitingVAT; }
            set { m_WaitingVAT = value; }
        }

        public decimal? WaitingGross
        {
            get { return m_WaitingGross; }
            set { m_WaitingGross = value; }
        }

        public decimal? TravelNet
        {
            get { return m_TravelNet; }
            set { m_TravelNet = value; }
        }

        public decimal? TravelVAT
        {
            get { return m_TravelVAT; }
            set { m_TravelVAT = value; }
        }

        public decimal? TravelGross
        {
            get { return m_TravelGross; }
            set { m_TravelGross = value; }
        }

        public string ClaimCode
        {
            get { return m_ClaimCode; }
            set { m_ClaimCode = value; }
        }

        public int? OffenceCode
        {
            get { return m_OffenceCode; }
            set { m_OffenceCode = value; }
        }

        public bool? VATIndicator
        {
            get { return m_VATIndicator; }
            set { m_VATIndicator = value; }
        }

        public bool? DutySolicitor
        {
            get { return m_DutySolicitor; }
            set { m_DutySolicitor = value; }
        }

        public bool? YouthCourt
        {
            get { return m_YouthCourt; }
            set { m_YouthCourt = value; }
        }

        public int? NoOfSuspectsOrDefendants
        {
            get { return m_NoOfSuspectsOrDefendants; }
            set { m_NoOfSuspectsOrDefendants = value; }
        }

        public int? NoOfAttendances
        {
            get { return m_NoOfAttendances; }
            set { m_NoOfAttendances = value; }
        }

        public string StandardFeeCategory
        {
            get { return m_StandardFeeCategory; }
            set { m_StandardFeeCategory = value; }
        }

        public DateTime? RepresentationOrderDate
        {
            get { return m_RepresentationOrderDate; }
            set { m_RepresentationOrderDate = value; }
        }

        public string LockUser
        {
            get { return m_LockUser; }
            set { m_LockUser = value; }
        }

        public bool? ThresholdExceeded
        {
            get { return m_ThresholdExceeded; }
            set { m_ThresholdExceeded = value; }
        }

        public decimal? ThresholdNet
        {
            get { return m_ThresholdNet; }
            set { m_ThresholdNet = value; }
        }

        public decimal? CoreCosts
        {
            get { return m_CoreCosts; }
            set { m_CoreCosts = value; }
        }

        public DateTime LastUpdatedTime
        {
            get { return m_LastUpdatedTime; }
            set { m_LastUpdatedTime = value; }
        }

        public string LastUpdatedUser
        {
            get { return m_LastUpdatedUser; }
            set { m_LastUpdatedUser = value; }
        }

        #endregion

        #region CRUD
        public DataTable GetLAACaseBillingStages(string pConn, string pMode, bool pIncludeCurrentDummyRow
            , bool pIncludeBilled, int pCaseID, int pBilledBatchNumber, string pClaimCode)
        {
            DataTable lTable = new DataTable();
            SqlConnection sqlConn = new SqlConnection(pConn);
            SqlCommand sqlComm = sqlConn.CreateCommand();
            sqlComm.CommandText = "uspReadLAACaseBillingStages";
            sqlComm.Parameters.Add("@IncludeCurrentDummyRow", SqlDbType.Bit).Value = pIncludeCurrentDummyRow;
            sqlComm.Parameters.Add("@IncludeBilled", SqlDbType.Bit).Value = pIncludeBilled;
            // The procedure always receives both @CaseID and @BilledBatchNumber, so each branch
            // sets one to a value or null and the other to null.
            if (pMode != "Case")
            {
                sqlComm.Parameters.Add("@CaseID", SqlDbType.Int).Value = DBNull.Value;
                if (pBilledBatchNumber == 0)
                {
                    sqlComm.Parameters.Add("@BilledBatchNumber", SqlDbType.Int).Value = DBNull.Value;
                }
                else
                {
                    sqlComm.Parameters.Add("@BilledBatchNumber", SqlDbType.Int).Value = pBilledBatchNumber;
                }                 
            }
            else
            {
                sqlComm.Parameters.Add("@CaseID", SqlDbType.Int).Value = pCaseID;
                sqlComm.Parameters.Add("@BilledBatchNumber", SqlDbType.Int).Value = DBNull.Value;
            }
            // An empty or null claim code becomes a database null, so the procedure gets one
            // representation for "no claim code filter".
            if (string.IsNullOrEmpty(pClaimCode))
            {
                sqlComm.Parameters.Add("@ClaimCode", SqlDbType.NVarChar, 10).Value = DBNull.Value;
            }
            else
            {
                sqlComm.Parameters.Add("@ClaimCode", SqlDbType.NVarChar, 10).Value = pClaimCode;
            }
            
            sqlComm.CommandType = CommandType.StoredProcedure;
            SqlDataAdapter sqlAdapter = new SqlDataAdapter(sqlComm);

            // The finally block closes and disposes the connection, adapter and command whether or
            // not Fill throws; the exception itself is rethrown unchanged.
            try
            {
                sqlConn.Open();
                // Fill opens no connection of its own here because it is already open; the table
                // gets its columns from the procedure's result set.
                sqlAdapter.Fill(lTable);
            }
            catch
            {
                throw;
            }
            finally
            {
                sqlConn.Close();
                sqlConn.Dispose();
                sqlConn = null;
                sqlAdapter.Dispose();
                sqlAdapter = null;
                sqlComm.Dispose();
                sqlComm = null;
            }

            return lTable;

        }
        /// <summary>
        /// Add CaseBillingStage record. This will be a dummyrow if the pSelectedTransactions is null.
        /// When a dummyrow is saved the work is brought into this bill.
        /// </summary>
        /// <param name="pConn"></param>
        /// <param name="pSelectedTransactions"></param>
        public bool AddCaseBillingStage(string pConn, string pUserID, List<Transaction> pSelectedTransactions, List<LaaClaimCodeLimit>
            pLAAClaimCodeLimits, string pLAA_AreaCode, List<DateRange> pDateRanges, int pLAAFeeLimitsDateRange,
            string pClaimCodeRule, VATRates pVATRates, PoliceStationSchemeFees pPoliceStationSchemeFees)
        {
            try
            {
                // The caller may pass the limits it already holds; if it passes null, they are
                // loaded for the given area and fee-limit date range.
                if(pLAAClaimCodeLimits == null)
                {
                    pLAAClaimCodeLimits = Utilities.GetLAAClaimCodeLimits(pConn, pLAA_AreaCode, pLAAFeeLimitsDateRange);
                }
                
                // Selects the limit whose rule, area and date range all match. A matching entry
                // must exist for a new record, because the fee type is read from it without a null
                // check further down.
                LaaClaimCodeLimit laaClaimCodeLimit = pLAAClaimCodeLimits.FirstOrDefault(p => p.ClaimCodeRule ==  
                    pClaimCodeRule & p.Area == pLAA_AreaCode & p.DateRange == pLAAFeeLimitsDateRange);

                // Table-valued payload for @TransactionIDsToUpdate. It has a single int column
                // named ID, matching the dbo.Array type that AddUpdate declares for the parameter.
                DataTable lTransactionIDsToUpdate = new DataTable();
                lTransactionIDsToUpdate.Columns.Add("ID", typeof(int));

                // Only a new record (ID 0) is priced. An existing record is saved with its current
                // values and a single transaction row of ID 0.
                if (ID == 0)
                {
                    decimal lCostsValueNet = 0;
                    decimal lCostsValueVAT = 0;
                    decimal lCostsValueGross = 0;
                    decimal lDisbursementsValueNet = 0;
                    decimal lDisbursementsValueVAT = 0;
                    decimal lDisbursementsValueGross = 0;
                    decimal lTravelValueNet = 0;
                    decimal lTravelValueVAT = 0;
                    decimal lTravelValueGross = 0;
                    decimal lWaitingValueNet = 0;
                    decimal lWaitingValueVAT = 0;
                    decimal lWaitingValueGross = 0;
                    decimal lCoreCosts = 0;

                    // With a null list, every total stays 0 and no transaction IDs are added, so
                    // the saved row carries zero costs and a fee chosen from zero core costs.
                    if (pSelectedTransactions != null)
                    {
                        foreach (Transaction lTran in pSelectedTransactions)
                        {
                            // The ID row is added before the values are summed, so a transaction
                            // whose values fail to read is still sent for update even though it
                            // adds nothing to the totals.
                            DataRow dr = lTransactionIDsToUpdate.NewRow();
                            dr["ID"] = lTran.ID;
                            lTransactionIDsToUpdate.Rows.Add(dr);

                            try
                            {
                                // Travel Disbursement, Disbursement and Mileage go to
                                // disbursements; Travel and Waiting get their own totals. Every
                                // other unit-of-work type counts as costs and also adds its net
                                // value to core costs. For example, a Travel item of 40 net and an
                                // Attendance item of 100 net give travel 40, costs 100 and core
                                // costs 100.
                                if (lTran.CodeUnitOfWorkType == "Travel Disbursement" |
                                    lTran.CodeUnitOfWorkType == "Disbursement" |
                                    lTran.CodeUnitOfWorkType == "Mileage")
                                {
                                    lDisbursementsValueNet += lTran.ValueNET;
                                    lDisbursementsValueVAT += lTran.ValueVAT;
                                    lDisbursementsValueGross += lTran.ValueGross;
                                }
                                else if (lTran.CodeUnitOfWorkType == "Travel")
                                {
                                    lTravelValueNet += lTran.ValueNET;
                                    lTravelValueVAT += lTran.ValueVAT;
                                    lTravelValueGross += lTran.ValueGross;
                                }
                                else if(lTran.CodeUnitOfWorkType == "Waiting")
                                {
                                    lWaitingValueNet += lTran.ValueNET;
                                    lWaitingValueVAT += lTran.ValueVAT;
                                    lWaitingValueGross += lTran.ValueGross;
                                }
                                else
                                {
                                    lCostsValueNet += lTran.ValueNET;
                                    lCostsValueVAT += lTran.ValueVAT;
                                    lCostsValueGross += lTran.ValueGross;

                                    lCoreCosts += lTran.ValueNET;
                                }
                            }
                            catch { }
                        }
                    }

                    CostsValueNet = lCostsValueNet;
                    // VAT is recalculated from the net total at the standard rate, a percentage,
                    // rounded to pence with halves away from zero. For example, net 12.34 at rate
                    // 20 gives 2.468, which rounds to 2.47. Each fee branch below replaces these
                    // three cost values again.
                    CostsValueVAT = Math.Round(lCostsValueNet * (pVATRates.Standard / 100), 2, MidpointRounding.AwayFromZero);
                    CostsValueGross = CostsValueNet + CostsValueVAT;

                    #region Set Key Claim properties

                    // FixedFee and ActualCosts claim costs plus travel plus waiting, capped at the
                    // limit, and never mark the threshold as exceeded. For example, costs 250,
                    // travel 40 and waiting 30 make 320. With a limit of 300, the claim becomes
                    // net 300, VAT 60 and gross 360.
                    if (laaClaimCodeLimit.Type == "FixedFee" | laaClaimCodeLimit.Type == "ActualCosts")
                    {
                        ThresholdExceeded = false;
                        ClaimedValueNet = lCostsValueNet + lTravelValueNet + lWaitingValueNet;
                        ClaimedValueVAT = Math.Round(ClaimedValueNet.Value * (pVATRates.Standard / 100), 2, MidpointRounding.AwayFromZero);
                        ClaimedValueGross = ClaimedValueNet + ClaimedValueVAT;

                        // When capped, VAT is taken from the limit itself so that net, VAT and
                        // gross stay consistent. If the total is at or below the limit, it passes
                        // through unchanged.
                        if (ClaimedValueNet > laaClaimCodeLimit.Limit)
                        {
                            ClaimedValueNet = laaClaimCodeLimit.Limit;
                            ClaimedValueVAT = Math.Round(laaClaimCodeLimit.Limit * (pVATRates.Standard / 100), 2, MidpointRounding.AwayFromZero);
                            ClaimedValueGross = ClaimedValueNet + ClaimedValueVAT;
                        }

                        // In these branches, costs keep the summed transaction VAT and gross
                        // rather than the recalculated VAT from above.
                        CostsValueNet = lCostsValueNet;
                        CostsValueVAT = lCostsValueVAT;
                        CostsValueGross = lCostsValueGross;

                    }
                    else if (laaClaimCodeLimit.Type == "PSFees")
                    {
                        // PSFees compares core costs, which exclude travel and waiting, against
                        // the scheme's escape threshold. At or below the threshold, the fixed fee
                        // is claimed. Above it, the full costs plus travel and waiting are
                        // claimed. For example, with a threshold of 650, core costs of 650 still
                        // get the fixed fee, while 651 switches to the summed costs.
                        ThresholdNet = pPoliceStationSchemeFees.EscapeFeeThresholdNet;
                        if (lCoreCosts <= ThresholdNet)
                        {
                            #region Below_PSFees_Escape_Threshold
                            ThresholdExceeded = false;
                            ClaimedValueNet = pPoliceStationSchemeFees.FixedFeeNet;
                            ClaimedValueVAT = Math.Round(ClaimedValueNet.Value * (pVATRates.Standard / 100), 2, MidpointRounding.AwayFromZero);
                            ClaimedValueGross = ClaimedValueNet + ClaimedValueVAT;
                            #endregion
                        }
                        else
                        {
                            #region Above_PSFees_Escape_Threshold
                            ThresholdExceeded = true;
                            ClaimedValueNet = lCostsValueNet + lTravelValueNet + lWaitingValueNet;
                            ClaimedValueVAT = Math.Round(ClaimedValueNet.Value * (pVATRates.Standard / 100), 2, MidpointRounding.AwayFromZero);
                            ClaimedValueGross = ClaimedValueNet + ClaimedValueVAT;
                            #endregion
                        }

                        CostsValueNet = lCostsValueNet;
                        CostsValueVAT = lCostsValueVAT;
                        CostsValueGross = lCostsValueGross;
                    }
                    else if (laaClaimCodeLimit.Type == "MagCourtFees")
                    {
                        // These locals are filled through the ref parameters of GetStandardFees.
                        // Only the standard fee and the capped standard fee are used below.
                        string lStandardFeeCategoryUsed = "";
                        decimal lStandardFee = 0;
                        decimal lEscapeFee = 0;
                        decimal lCaseUplift = 0;
                        decimal lVATReclaim = 0;
                        decimal lCappedStandardFee = 0;
                        decimal lCappedTravelWaiting = 0;

                        // now include calcs/reads to fetch basic standard fee details

                        Utilities.GetStandardFees(pConn, pDateRanges, Convert.ToDateTime(RepresentationOrderDate)
                            , pLAA_AreaCode, StandardFeeCategory, false, false, lCoreCosts
                            , ref lStandardFeeCategoryUsed, ref lStandardFee, ref lEscapeFee, ref lCaseUplift
                            , ref lCappedStandardFee, ref lCappedTravelWaiting, ref lVATReclaim);
                                                
                        // For MagCourtFees, the capped standard fee serves as the escape
                        // threshold. The same at-or-below rule as PSFees applies: at or below, the
                        // standard fee is claimed; above, costs plus travel plus waiting are
                        // claimed.
                        ThresholdNet = lCappedStandardFee;
                        if (lCoreCosts <= ThresholdNet)
                        {
                            ThresholdExceeded = false;
                            ClaimedValueNet = lStandardFee;
                            ClaimedValueVAT = Math.Round(ClaimedValueNet.Value * (pVATRates.Standard / 100), 2, MidpointRounding.AwayFromZero);
                            ClaimedValueGross = ClaimedValueNet + ClaimedValueVAT;

                        }
                        else
                        {
                            ThresholdExceeded = true;
                            ClaimedValueNet = lCostsValueNet + lTravelValueNet + lWaitingValueNet;
                            ClaimedValueVAT = Math.Round(ClaimedValueNet.Value * (pVATRates.Standard / 100), 2, MidpointRounding.AwayFromZero);
                            ClaimedValueGross = ClaimedValueNet + ClaimedValueVAT;
                        }

                        // Unlike the other fee types, MagCourtFees stores the claimed values as
                        // the costs, so for this type the costs fields no longer hold the summed
                        // transaction values.
                        CostsValueNet = ClaimedValueNet;
                        CostsValueVAT = ClaimedValueVAT;
                        CostsValueGross = ClaimedValueGross;

                    }
                    else
                    {
                        // Reached for a fee type other than the four handled above. Nothing is
                        // saved, and the exception reaches the caller.
                        throw new Exception("Unknown ClaimCodeRule Fee Type. Please contact Northwind Systems Support to resolve");
                    }

                    // Disbursements, travel and waiting are stored exactly as summed from the
                    // transactions, with their own VAT and gross and no recalculation or cap.
                    DisbursementsNet = lDisbursementsValueNet;
                    DisbursementsVAT = lDisbursementsValueVAT;
                    DisbursementsGross = lDisbursementsValueGross;
                    TravelNet = lTravelValueNet;
                    TravelVAT = lTravelValueVAT;
                    TravelGross = lTravelValueGross;
                    WaitingNet = lWaitingValueNet;
                    WaitingVAT = lWaitingValueVAT;
                    WaitingGross = lWaitingValueGross;

                    CoreCosts = lCoreCosts;
                    #endregion
                }
                else
                {
                    // An existing record still sends one row, because the table-valued parameter
                    // is always supplied. ID 0 is not a real transaction, and the string "0" is
                    // converted to the int column's type when the row is filled.
                    DataRow dr = lTransactionIDsToUpdate.NewRow();
                    dr["ID"] = "0";
                    lTransactionIDsToUpdate.Rows.Add(dr);
                }

                // The lock owner is cleared before the save, so the stored row goes out with a
                // null @Lockuser.
                LockUser = null;
                // The boolean result does not reflect this call's outcome. Failures surface only
                // as exceptions, and the new ID is left in the ID property.
                AddUpdate(pConn, pUserID, lTransactionIDsToUpdate);

            }
            catch { throw; }
            
            return true;
        }
        /// <summary>
        /// Add or Update LAACaseBillingStage record.
        /// </summary>
        /// <param name="pConn"></param>
        /// <returns>ID of added LAACaseBillingStage</returns>
        public int AddUpdate(string pConn, string pUserID, DataTable pTransactionIDsToUpdate)
        {
             SqlConnection sqlConn = new SqlConnection(pConn);
            SqlCommand sqlComm = sqlConn.CreateCommand();
            sqlComm.CommandType = CommandType.StoredProcedure;
            sqlComm.CommandText = "uspUpdateLAACaseBillingStage";

            sqlComm.Parameters.Add("@ID", SqlDbType.Int).Value= m_ID;
            sqlComm.Parameters.Add("@CaseID", SqlDbType.Int).Value = m_CaseID;
            sqlComm.Parameters.Add("@Type", SqlDbType.NVarChar, 20).Value = m_Type;
            sqlComm.Parameters.Add("@FeeEarner", SqlDbType.NVarChar, 20).Value = m_FeeEarner;
            sqlComm.Parameters.Add("@BillingStage", SqlDbType.NVarChar, 20).Value = m_BillingStage;
            // A batch number of 0 is saved as a database null. The read path never produces 0 from
            // a null column, because Read leaves the field unset for nulls.
            if((m_BilledBatchNumber == 0))
            {
                sqlComm.Parameters.Add("@BilledBatchNumber", SqlDbType.Int).Value = DBNull.Value;
            }
            else
            {
                sqlComm.Parameters.Add("@BilledBatchNumber", SqlDbType.Int).Value = m_BilledBatchNumber;
            }

            // Date parameters start as database null and only take the field's value when it
            // differs from DateTime.MinValue. The same pattern is repeated for the concluded,
            // submission and representation order dates.
            sqlComm.Parameters.Add("@BilledDate", SqlDbType.DateTime).Value = DBNull.Value;
            if (m_BilledDate != DateTime.MinValue) { sqlComm.Parameters["@BilledDate"].Value = m_BilledDate; }
            sqlComm.Parameters.Add("@ConcludedDate", SqlDbType.DateTime).Value = DBNull.Value;
            if (m_ConcludedDate != DateTime.MinValue) { sqlComm.Parameters["@ConcludedDate"].Value = m_ConcludedDate; }
            // An empty outcome code is stored as a database null rather than an empty string.
            if (string.IsNullOrEmpty(m_OutcomeCode))
            {
                sqlComm.Parameters.Add("@OutcomeCode", SqlDbType.NVarChar, 10).Value = DBNull.Value;
            }
            else
            {
                sqlComm.Parameters.Add("@OutcomeCode", SqlDbType.NVarChar, 10).Value = m_OutcomeCode;
            }           
            sqlComm.Parameters.Add("@SubmissionMonth", SqlDbType.DateTime).Value = DBNull.Value;
            if (m_SubmissionMonth != DateTime.MinValue) { sqlComm.Parameters["@SubmissionMonth"].Value = m_SubmissionMonth; }

            // Money values are passed straight from the nullable fields; the amounts calculated in
            // AddCaseBillingStage already carry two decimal places for VAT.
            sqlComm.Parameters.Add("@ClaimedValueNET", SqlDbType.Money).Value = m_ClaimedValueNet;
            sqlComm.Parameters.Add("@ClaimedValueVAT", SqlDbType.Money).Value = m_ClaimedValueVAT;
            sqlComm.Parameters.Add("@ClaimedValueGross", SqlDbType.Money).Value = m_ClaimedValueGross;
            sqlComm.Parameters.Add("@CostsValueNET", SqlDbType.Money).Value = m_CostsValueNet;
            sqlComm.Parameters.Add("@CostsValueVAT", SqlDbType.Money).Value = m_CostsValueVAT;
            sqlComm.Parameters.Add("@CostsValueGross", SqlDbType.Money).Value = m_CostsValueGross;

            sqlComm.Parameters.Add("@DisbursementsNet", SqlDbType.Money).Value = m_DisbursementsNet;
            sqlComm.Parameters.Add("@DisbursementsVAT", SqlDbType.Money).Value = m_DisbursementsVAT;
            sqlComm.Parameters.Add("@DisbursementsGross", SqlDbType.Money).Value = m_DisbursementsGross;

            sqlComm.Parameters.Add("@TravelNet", SqlDbType.Money).Value = m_TravelNet;
            sqlComm.Parameters.Add("@TravelVAT", SqlDbType.Money).Value = m_TravelVAT;
            sqlComm.Parameters.Add("@TravelGross", SqlDbType.Money).Value = m_TravelGross;

            sqlComm.Parameters.Add("@WaitingNet", SqlDbType.Money).Value = m_WaitingNet;
            sqlComm.Parameters.Add("@WaitingVAT", SqlDbType.Money).Value = m_WaitingVAT;
            sqlComm.Parameters.Add("@WaitingGross", SqlDbType.Money).Value = m_WaitingGross;

            sqlComm.Parameters.Add("@ClaimCode", SqlDbType.NVarChar, 10).Value = m_ClaimCode;
            sqlComm.Parameters.Add("@OffenceCode", SqlDbType.Int).Value = m_OffenceCode;
            sqlComm.Parameters.Add("@DutySolicitor", SqlDbType.Bit).Value = m_DutySolicitor;
            sqlComm.Parameters.Add("@YouthCourt", SqlDbType.Bit).Value = m_YouthCourt;
            sqlComm.Parameters.Add("@NoOfSuspectsOrDefendants", SqlDbType.Int).Value = m_NoOfSuspectsOrDefendants;

            sqlComm.Parameters.Add("@StandardFeeCategory", SqlDbType.NVarChar, 20).Value = m_StandardFeeCategory;
            sqlComm.Parameters.Add("@RepresentationOrderDate", SqlDbType.DateTime).Value = DBNull.Value;
            if (m_RepresentationOrderDate != DateTime.MinValue) { sqlComm.Parameters["@RepresentationOrderDate"].Value = m_RepresentationOrderDate; }
            sqlComm.Parameters.Add("@NoOfAttendances", SqlDbType.Int).Value = m_NoOfAttendances;
            sqlComm.Parameters.Add("@VATIndicator", SqlDbType.Bit).Value = m_VATIndicator;
            // The acting user goes in @UserID. LastUpdatedTime and LastUpdatedUser are not sent
            // from this object.
            sqlComm.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID;
            sqlComm.Parameters.Add("@Lockuser", SqlDbType.NVarChar, 50).Value = LockUser;

            sqlComm.Parameters.Add("@ThresholdNet", SqlDbType.Money).Value = m_ThresholdNet;
            sqlComm.Parameters.Add("@ThresholdExceeded", SqlDbType.Bit).Value = m_ThresholdExceeded;
            sqlComm.Parameters.Add("@CoreCosts", SqlDbType.Money).Value = m_CoreCosts;

            // Output parameter read back after execution; its value is only used to set ID for a
            // new record.
            var lIdentityParam = sqlComm.Parameters.Add("@Identity", SqlDbType.Int);            
            lIdentityParam.Direction = ParameterDirection.Output;

            var lTransParam = sqlComm.Parameters.Add("@TransactionIDsToUpdate", SqlDbType.Structured);
            lTransParam.Value = pTransactionIDsToUpdate;
            // The type name must match the table type defined in the database, and the DataTable's
            // single ID column must fit that type's shape.
            lTransParam.TypeName = "dbo.Array";

            try
            {
                sqlConn.Open();
                sqlComm.ExecuteNonQuery();                
                // For an existing record, ID is kept as it was and the output identity is ignored.
                if(ID == 0)
                {
                    this.ID = Convert.ToInt32(sqlComm.Parameters["@Identity"].Value);
                }
                
            }
            catch { throw; }
            finally
            {
                sqlConn.Close();
                sqlConn.Dispose();
                sqlConn = null;
                sqlComm.Dispose();
                sqlComm = null;
            }

            // Returns the new identity for an insert, or the unchanged ID for an update.
            return this.ID;
        }

        
        /// <summary>
        /// Reads a single LAACaseBillingStage record.
        /// </summary>
        /// <param name="pConn">DB connection string</param>
        public void Read(string pConn)
        {
            SqlConnection sqlConn = new SqlConnection(pConn);
            SqlCommand sqlComm = sqlConn.CreateCommand();
            // ID must be set before calling. If no row comes back, every field keeps its previous
            // value.
            sqlComm.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            sqlComm.CommandText = "uspReadLAACaseBillingStage";
            sqlComm.CommandType = CommandType.StoredProcedure;

            try
            {
                sqlConn.Open();
                SqlDataReader reader = sqlComm.ExecuteReader();

                // Columns are read by position, 0 through 43, so the procedure's column order must
                // match these indexes exactly. A null column leaves the matching field unchanged
                // rather than resetting it. If several rows came back, the last one's non-null
                // values would win.
                while (reader.Read())
                {
                    if (!reader.IsDBNull(0)) { m_ID = reader.GetInt32(0); }
                    if (!reader.IsDBNull(1)) { m_CaseID = reader.GetInt32(1); }
                    if (!reader.IsDBNull(2)) { m_Type = reader.GetString(2); }
                    if (!reader.IsDBNull(3)) { m_DateAdded = reader.GetDateTime(3); }
                    if (!reader.IsDBNull(4)) { m_FeeEarner = reader.GetString(4); }
                    if (!reader.IsDBNull(5)) { m_BillingStage = reader.GetString(5); }
                    if (!reader.IsDBNull(6)) { m_BilledBatchNumber = reader.GetInt32(6); }
                    if (!reader.IsDBNull(7)) { m_BilledDate = reader.GetDateTime(7); }
                    if (!reader.IsDBNull(8)) { m_ConcludedDate = reader.GetDateTime(8); }
                    if (!reader.IsDBNull(9)) { m_OutcomeCode = reader.GetString(9); }
                    if (!reader.IsDBNull(10)) { m_SubmissionMonth = reader.GetDateTime(10); }
                    if (!reader.IsDBNull(11)) { m_ClaimedValueNet = reader.GetDecimal(11); }
                    if (!reader.IsDBNull(12)) { m_ClaimedValueVAT = reader.GetDecimal(12); }
                    if (!reader.IsDBNull(13)) { m_ClaimedValueGross = reader.GetDecimal(13); }
                    if (!reader.IsDBNull(14)) { m_CostsValueNet = reader.GetDecimal(14); }
                    if (!reader.IsDBNull(15)) { m_CostsValueVAT = reader.GetDecimal(15); }
                    if (!reader.IsDBNull(16)) { m_CostsValueGross = reader.GetDecimal(16); }
                    if (!reader.IsDBNull(17)) { m_DisbursementsNet = reader.GetDecimal(17); }
                    if (!reader.IsDBNull(18)) { m_DisbursementsVAT = reader.GetDecimal(18); }
                    if (!reader.IsDBNull(19)) { m_DisbursementsGross = reader.GetDecimal(19); }
                    if (!reader.IsDBNull(20)) { m_TravelNet = reader.GetDecimal(20); }
                    if (!reader.IsDBNull(21)) { m_TravelVAT = reader.GetDecimal(21); }
                    if (!reader.IsDBNull(22)) { m_TravelGross = reader.GetDecimal(22); }
                    if (!reader.IsDBNull(23)) { m_WaitingNet = reader.GetDecimal(23); }
                    if (!reader.IsDBNull(24)) { m_WaitingVAT = reader.GetDecimal(24); }
                    if (!reader.IsDBNull(25)) { m_WaitingGross = reader.GetDecimal(25); }
                    if (!reader.IsDBNull(26)) { m_ClaimCode = reader.GetString(26); }
                    if (!reader.IsDBNull(27)) { m_OffenceCode = reader.GetInt32(27); }
                    if (!reader.IsDBNull(28)) { m_DutySolicitor = reader.GetBoolean(28); }
                    if (!reader.IsDBNull(29)) { m_YouthCourt = reader.GetBoolean(29); }
                    if (!reader.IsDBNull(30)) { m_NoOfSuspectsOrDefendants = reader.GetInt32(30); }
                    if (!reader.IsDBNull(31)) { m_StandardFeeCategory = reader.GetString(31); }
                    if (!reader.IsDBNull(32)) { m_RepresentationOrderDate = reader.GetDateTime(32); }
                    if (!reader.IsDBNull(33)) { m_NoOfAttendances = reader.GetInt32(33); }                    
                    if (!reader.IsDBNull(34)) { m_VATIndicator = reader.GetBoolean(34); }
                    if (!reader.IsDBNull(35)) { m_LastUpdatedTime = reader.GetDateTime(35); }
                    if (!reader.IsDBNull(36)) { m_LastUpdatedUser = reader.GetString(36); }
                    if (!reader.IsDBNull(37)) { m_LockUser = reader.GetString(37); }

                    // The ActualValue amounts come back at positions 38 to 40, after the lock
                    // user. This is the only place they are assigned.
                    if (!reader.IsDBNull(38)) { m_ActualValueNet = reader.GetDecimal(38); }
                    if (!reader.IsDBNull(39)) { m_ActualValueVAT = reader.GetDecimal(39); }
                    if (!reader.IsDBNull(40)) { m_ActualValueGross = reader.GetDecimal(40); }

                    if (!reader.IsDBNull(41)) { m_ThresholdExceeded = reader.GetBoolean(41); }
                    if (!reader.IsDBNull(42)) { m_ThresholdNet = reader.GetDecimal(42); }
                    if (!reader.IsDBNull(43)) { m_CoreCosts = reader.GetDecimal(43); }
                }
                // The reader is closed on success; on an exception, the finally block still closes
                // and disposes the connection and command.
                reader.Close();
            }
            catch { throw; }
            finally
            {
                sqlConn.Close();
                sqlConn.Dispose();
                sqlConn = null;
                sqlComm.Dispose();
                sqlComm = null;
            }
        }

        /// <summary>
        /// Deletes the stored row whose key is in ID; the in-memory fields, including ID, are left
        /// untouched.
        /// </summary>
        public void Delete(string pConn)
        {
            SqlConnection sqlConn = new SqlConnection(pConn);
            SqlCommand sqlComm = sqlConn.CreateCommand();
            sqlComm.CommandType = CommandType.StoredProcedure;
            sqlComm.CommandText = "uspDeleteLAACaseBillingStage";
            // With ID 0 the procedure is called with key 0, which matches no inserted record if
            // identities start above zero.
            sqlComm.Parameters.Add("@ID", SqlDbType.Int).Value = this.ID;
            
            try
            {
                sqlConn.Open();
                sqlComm.ExecuteNonQuery();
            }
            catch { throw; }
            finally
            {
                sqlConn.Close();
                sqlConn.Dispose();
                sqlConn = null;
                sqlComm.Dispose();
                sqlComm = null;
            }
        }

        /// <summary>
        /// Try to lock LAACaseBillingStage record.
        /// </summary>
        /// <returns>0 = Success</returns>
        public int TryLock(string pConn, string pUserID)
        {
            int lRetVal = 0;

            (int, string) lTryLockResult = Utilities.LockEntityRecord(pConn, pUserID, this.ID, "LAACaseBillingStage");

            // The first tuple item is the status code returned to the caller. The second is stored
            // in LockUser whatever the status, so the caller should check the return value before
            // trusting LockUser.
            lRetVal = lTryLockResult.Item1;
            this.LockUser = lTryLockResult.Item2;

            return lRetVal;
        }
        /// <summary>
        /// Unlock the LAACaseBillingStage record.
        /// </summary>
        /// <returns>0 = Success</returns>
        public int UnLock(string pConn)
        {
            int lRetVal = 0;

            lRetVal = Utilities.UnLockLockEntityRecord(pConn, this.ID, "LAACaseBillingStage");
            // LockUser is cleared even when the helper returns a non-zero status, so the object no
            // longer reports a lock owner after this call.
            this.LockUser = null;

            return lRetVal;
        }

        #endregion
    }
}
