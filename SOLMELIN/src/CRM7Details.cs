/*
 * Holds one CRM7 details record in memory as private fields behind plain get/set properties, and
 * moves it to and from SQL Server through four stored procedures. AddUpdate sends most fields as
 * typed parameters and writes the procedure's output key back into ID. Read fills the fields from
 * the rows returned for the current ID, Delete passes the current ID, and GetCRM7List returns the
 * rows listed for one case ID as a DataTable. ID is the only state these calls share. Each method
 * builds, opens and closes its own connection from the string it is given, so no call depends on
 * another apart from ID being set first.
 */
using System;
using System.Data;
using System.Data.SqlClient;


namespace SOLMELIN
{

    /// <summary>
    /// Instances are mutable and keep no connection between calls. Read and Delete rely only on ID
    /// being set beforehand. AddUpdate sends the whole field set at once, so any field the caller
    /// has not set goes to the database at its C# default (0, false, null or DateTime.MinValue
    /// turned into NULL).
    /// </summary>
    public class CRM7Details
    {
        private int m_ID;
        /// <summary>
        /// Sent as an Int parameter by AddUpdate and filled from column 1 by Read. It is 0 until
        /// set. Nothing in this class checks that it refers to an existing case.
        /// </summary>
        private int m_CaseID;
        private int m_CaseBillingStageID;
        /// <summary>
        /// Filled only by Read from column 3. AddUpdate never sends it, so changing it through the
        /// property has no effect on the stored row.
        /// </summary>
        private DateTime m_DateCreated;
        /// <summary>
        /// Every bool field starts false and is sent as a Bit parameter. Read assigns a bool field
        /// only when its column is not NULL, so a NULL column keeps whatever value the field
        /// already held.
        /// </summary>
        private bool m_CounselInstructed_Assigned;
        private bool m_CounselInstructed_Unassigned;
        private bool m_MorethanOneDefendant;
        private bool m_IndictableOnlyOffence;
        /// <summary>
        /// DateTime.MinValue, the default for an unset DateTime, works as "no date". AddUpdate
        /// turns it into a database NULL instead of sending the value itself.
        /// </summary>
        private DateTime m_DateChargeLaid;
        private bool m_WastedCostOrders;
        /// <summary>
        /// Sent as NVarChar with a declared size of 5, so the parameter is typed for at most five
        /// characters.
        /// </summary>
        private string m_Category;
        private bool m_Cat1_GuiltyPlea;
        private bool m_Cat1_UncontestedBreach;
        private bool m_Cat1_Discontinuance;
        private bool m_Cat1_BindOver;
        private bool m_Cat1_DeferredSentenceHearing;
        private bool m_Cat1_ChangeOfSolicitor;
        private bool m_Cat1_WarrantOfArrest;
        /// <summary>
        /// Uses the same MinValue-means-NULL rule on save as the other optional dates.
        /// </summary>
        private DateTime m_Cat1_WarrantIssueDate;
        private bool m_Cat2_NotGuiltyPlea;
        private bool m_Cat2_CrackedTrial;
        /// <summary>
        /// Sent as NULL while it holds DateTime.MinValue. Otherwise the stored date is sent.
        /// </summary>
        private DateTime m_Cat2_DateGuiltyPleaIndicated;
        private bool m_Cat2_ContestedBreach;
        private bool m_Cat2_Discontinuance;
        private bool m_Cat2_MixedPleas;
        private bool m_Cat3_TransferS4;
        private bool m_Cat3_TransferS53;
        private bool m_Cat3_S62Committal;
        private bool m_Cat3_S61CommittalDiscontinued;
        private bool m_Cat3_S61Committal;
        private bool m_Cat3_Other;
        /// <summary>
        /// Sent with a declared NVarChar size of 100, the same size used for Reason_OtherDetails.
        /// </summary>
        private string m_Cat3_OtherDetails;
        private bool m_Reason_CoreCostsExceeded;
        private bool m_Reason_EnhancedRates;
        private bool m_Reason_CounselAssigned;
        private bool m_Reason_ROWithdrawn;
        /// <summary>
        /// Optional date: it is saved as NULL while it equals DateTime.MinValue.
        /// </summary>
        private DateTime m_Reason_ROWithdrawnDate;
        private bool m_Reason_Extradaition;
        private bool m_Reason_S61Committal;
        private bool m_Reason_Other;
        private string m_Reason_OtherDetails;
        /// <summary>
        /// The int counts (PPECount, PDSCount, DefenceWitnessCount, TapeRunningTimeMins) are sent
        /// as Int with no range check in this class, so negative values pass through to the
        /// procedure unchanged.
        /// </summary>
        private int m_PPECount;
        private int m_PDSCount;
        private int m_DefenceWitnessCount;
        private bool m_SupplementClaim;
        private bool m_PreparationTapedEvidence;
        private int m_TapeRunningTimeMins;
        private bool m_RemittedBacktoMC;
        private bool m_PreOrderWork;
        /// <summary>
        /// Saved as NULL while it holds DateTime.MinValue, as with the other optional dates.
        /// </summary>
        private DateTime m_DateApplicationReceived;
        private bool m_DesignatedArea;
        /// <summary>
        /// The three free-text fields RelevantCaseInfo, LateSubmissionCircumstances and
        /// ReviewAssessmentReason are each sent as NVarChar with a declared size of 4000.
        /// </summary>
        private string m_RelevantCaseInfo;
        private string m_LateSubmissionCircumstances;
        private bool m_ReviewAssessmentCosts;
        private string m_ReviewAssessmentReason;
        /// <summary>
        /// Sent as NVarChar with a declared size of 10.
        /// </summary>
        private string m_Status;
        private int m_UpliftPercentage;
        private DateTime m_LastUpdatedTime;
        private string m_LastUpdatedUser;

        /// <summary>
        /// ID property (Int32).
        /// </summary>
        public int ID
        {
            // Set this before calling Read or Delete, because both send ID as their only
            // parameter. A successful AddUpdate overwrites it with the procedure's output value.
            set { m_ID = value; }
            get { return m_ID; }
        }

        /// <summary>
        /// CaseID property (Int32).
        /// </summary>
        public int CaseID
        {
            set { m_CaseID = value; }
            get { return m_CaseID; }
        }

        /// <summary>
        /// CaseBillingStageID property (Int32).
        /// </summary>
        public int CaseBillingStageID
        {
            set { m_CaseBillingStageID = value; }
            get { return m_CaseBillingStageID; }
        }

        /// <summary>
        /// DateCreated property (DateTime).
        /// </summary>
        public DateTime DateCreated
        {
            // Writable, but AddUpdate ignores this value, so only Read gives it a meaning taken
            // from the database.
            set { m_DateCreated = value; }
            get { return m_DateCreated; }
        }

        /// <summary>
        /// CounselInstructed_Assigned property (Boolean).
        /// </summary>
        public bool CounselInstructed_Assigned
        {
            set { m_CounselInstructed_Assigned = value; }
            get { return m_CounselInstructed_Assigned; }
        }

        /// <summary>
        /// CounselInstructed_Unassigned property (Boolean).
        /// </summary>
        public bool CounselInstructed_Unassigned
        {
            set { m_CounselInstructed_Unassigned = value; }
            get { return m_CounselInstructed_Unassigned; }
        }

        /// <summary>
        /// MorethanOneDefendant property (Boolean).
        /// </summary>
        public bool MorethanOneDefendant
        {
            set { m_MorethanOneDefendant = value; }
            get { return m_MorethanOneDefendant; }
        }

        /// <summary>
        /// IndictableOnlyOffence property (Boolean).
        /// </summary>
        public bool IndictableOnlyOffence
        {
            set { m_IndictableOnlyOffence = value; }
            get { return m_IndictableOnlyOffence; }
        }

        /// <summary>
        /// DateChargeLaid property (DateTime).
        /// </summary>
        public DateTime DateChargeLaid
        {
            // Leaving this at its default (DateTime.MinValue) makes AddUpdate send NULL for
            // @DateChargeLaid.
            set { m_DateChargeLaid = value; }
            get { return m_DateChargeLaid; }
        }

        /// <summary>
        /// WastedCostOrders property (Boolean).
        /// </summary>
        public bool WastedCostOrders
        {
            set { m_WastedCostOrders = value; }
            get { return m_WastedCostOrders; }
        }

        /// <summary>
        /// Category property (String).
        /// </summary>
        public string Category
        {
            // AddUpdate sends this with a parameter size of 5. Read assigns it only when column 10
            // is not NULL.
            set { m_Category = value; }
            get { return m_Category; }
        }

        /// <summary>
        /// Cat1_GuiltyPlea property (Boolean).
        /// </summary>
        public bool Cat1_GuiltyPlea
        {
            set { m_Cat1_GuiltyPlea = value; }
            get { return m_Cat1_GuiltyPlea; }
        }

        /// <summary>
        /// Cat1_UncontestedBreach property (Boolean).
        /// </summary>
        public bool Cat1_UncontestedBreach
        {
            set { m_Cat1_UncontestedBreach = value; }
            get { return m_Cat1_UncontestedBreach; }
        }

        /// <summary>
        /// Cat1_Discontinuance property (Boolean).
        /// </summary>
        public bool Cat1_Discontinuance
        {
            set { m_Cat1_Discontinuance = value; }
            get { return m_Cat1_Discontinuance; }
        }

        /// <summary>
        /// Cat1_BindOver property (Boolean).
        /// </summary>
        public bool Cat1_BindOver
        {
            set { m_Cat1_BindOver = value; }
            get { return m_Cat1_BindOver; }
        }

        /// <summary>
        /// Cat1_DeferredSentenceHearing property (Boolean).
        /// </summary>
        public bool Cat1_DeferredSentenceHearing
        {
            set { m_Cat1_DeferredSentenceHearing = value; }
            get { return m_Cat1_DeferredSentenceHearing; }
        }

        /// <summary>
        /// Cat1_ChangeOfSolicitor property (Boolean).
        /// </summary>
        public bool Cat1_ChangeOfSolicitor
        {
            set { m_Cat1_ChangeOfSolicitor = value; }
            get { return m_Cat1_ChangeOfSolicitor; }
        }

        /// <summary>
        /// Cat1_WarrantOfArrest property (Boolean).
        /// </summary>
        public bool Cat1_WarrantOfArrest
        {
            set { m_Cat1_WarrantOfArrest = value; }
            get { return m_Cat1_WarrantOfArrest; }
        }

        /// <summary>
        /// Cat1_WarrantIssueDate property (DateTime).
        /// </summary>
        public DateTime Cat1_WarrantIssueDate
        {
            // At DateTime.MinValue this is saved as NULL. Any other value is sent as it is.
            set { m_Cat1_WarrantIssueDate = value; }
            get { return m_Cat1_WarrantIssueDate; }
        }

        /// <summary>
        /// Cat2_NotGuiltyPlea property (Boolean).
        /// </summary>
        public bool Cat2_NotGuiltyPlea
        {
            set { m_Cat2_NotGuiltyPlea = value; }
            get { return m_Cat2_NotGuiltyPlea; }
        }

        /// <summary>
        /// Cat2_CrackedTrial property (Boolean).
        /// </summary>
        public bool Cat2_CrackedTrial
        {
            set { m_Cat2_CrackedTrial = value; }
            get { return m_Cat2_CrackedTrial; }
        }

        /// <summary>
        /// Cat2_DateGuiltyPleaIndicated property (DateTime).
        /// </summary>
        public DateTime Cat2_DateGuiltyPleaIndicated
        {
            set { m_Cat2_DateGuiltyPleaIndicated = value; }
            get { return m_Cat2_DateGuiltyPleaIndicated; }
        }

        /// <summary>
        /// Cat2_ContestedBreach property (Boolean).
        /// </summary>
        public bool Cat2_ContestedBreach
        {
            set { m_Cat2_ContestedBreach = value; }
            get { return m_Cat2_ContestedBreach; }
        }

        /// <summary>
        /// Cat2_Discontinuance property (Boolean).
        /// </summary>
        public bool Cat2_Discontinuance
        {
            set { m_Cat2_Discontinuance = value; }
            get { return m_Cat2_Discontinuance; }
        }

        /// <summary>
        /// Cat2_MixedPleas property (Boolean).
        /// </summary>
        public bool Cat2_MixedPleas
        {
            set { m_Cat2_MixedPleas = value; }
            get { return m_Cat2_MixedPleas; }
        }

        /// <summary>
        /// Cat3_TransferS4 property (Boolean).
        /// </summary>
        public bool Cat3_TransferS4
        {
            set { m_Cat3_TransferS4 = value; }
            get { return m_Cat3_TransferS4; }
        }

        /// <summary>
        /// Cat3_TransferS53 property (Boolean).
        /// </summary>
        public bool Cat3_TransferS53
        {
            set { m_Cat3_TransferS53 = value; }
            get { return m_Cat3_TransferS53; }
        }

        /// <summary>
        /// Cat3_S62Committal property (Boolean).
        /// </summary>
        public bool Cat3_S62Committal
        {
            set { m_Cat3_S62Committal = value; }
            get { return m_Cat3_S62Committal; }
        }

        /// <summary>
        /// Cat3_S61CommittalDiscontinued property (Boolean).
        /// </summary>
        public bool Cat3_S61CommittalDiscontinued
        {
            set { m_Cat3_S61CommittalDiscontinued = value; }
            get { return m_Cat3_S61CommittalDiscontinued; }
        }

        /// <summary>
        /// Cat3_S61Committal property (Boolean).
        /// </summary>
        public bool Cat3_S61Committal
        {
            set { m_Cat3_S61Committal = value; }
            get { return m_Cat3_S61Committal; }
        }

        /// <summary>
        /// Cat3_Other property (Boolean).
        /// </summary>
        public bool Cat3_Other
        {
            set { m_Cat3_Other = value; }
            get { return m_Cat3_Other; }
        }

        /// <summary>
        /// Cat3_OtherDetails property (String).
        /// </summary>
        public string Cat3_OtherDetails
        {
            set { m_Cat3_OtherDetails = value; }
            get { return m_Cat3_OtherDetails; }
        }

        /// <summary>
        /// Reason_CoreCostsExceeded property (Boolean).
        /// </summary>
        public bool Reason_CoreCostsExceeded
        {
            set { m_Reason_CoreCostsExceeded = value; }
            get { return m_Reason_CoreCostsExceeded; }
        }

        /// <summary>
        /// Reason_EnhancedRates property (Boolean).
        /// </summary>
        public bool Reason_EnhancedRates
        {
            set { m_Reason_EnhancedRates = value; }
            get { return m_Reason_EnhancedRates; }
        }

        /// <summary>
        /// Reason_CounselAssigned property (Boolean).
        /// </summary>
        public bool Reason_CounselAssigned
        {
            set { m_Reason_CounselAssigned = value; }
            get { return m_Reason_CounselAssigned; }
        }

        /// <summary>
        /// Reason_ROWithdrawn property (Boolean).
        /// </summary>
        public bool Reason_ROWithdrawn
        {
            set { m_Reason_ROWithdrawn = value; }
            get { return m_Reason_ROWithdrawn; }
        }

        /// <summary>
        /// Reason_ROWithdrawnDate property (DateTime).
        /// </summary>
        public DateTime Reason_ROWithdrawnDate
        {
            set { m_Reason_ROWithdrawnDate = value; }
            get { return m_Reason_ROWithdrawnDate; }
        }

        /// <summary>
        /// Reason_Extradaition property (Boolean).
        /// </summary>
        public bool Reason_Extradaition
        {
            set { m_Reason_Extradaition = value; }
            get { return m_Reason_Extradaition; }
        }

        /// <summary>
        /// Reason_S61Committal property (Boolean).
        /// </summary>
        public bool Reason_S61Committal
        {
            set { m_Reason_S61Committal = value; }
            get { return m_Reason_S61Committal; }
        }

        /// <summary>
        /// Reason_Other property (Boolean).
        /// </summary>
        public bool Reason_Other
        {
            set { m_Reason_Other = value; }
            get { return m_Reason_Other; }
        }

        /// <summary>
        /// Reason_OtherDetails property (String).
        /// </summary>
        public string Reason_OtherDetails
        {
            set { m_Reason_OtherDetails = value; }
            get { return m_Reason_OtherDetails; }
        }

        /// <summary>
        /// PPECount property (Int32).
        /// </summary>
        public int PPECount
        {
            set { m_PPECount = value; }
            get { return m_PPECount; }
        }

        /// <summary>
        /// PDSCount property (Int32).
        /// </summary>
        public int PDSCount
        {
            set { m_PDSCount = value; }
            get { return m_PDSCount; }
        }

        /// <summary>
        /// DefenceWitnessCount property (Int32).
        /// </summary>
        public int DefenceWitnessCount
        {
            set { m_DefenceWitnessCount = value; }
            get { return m_DefenceWitnessCount; }
        }

        /// <summary>
        /// SupplementClaim property (Boolean).
        /// </summary>
        public bool SupplementClaim
        {
            set { m_SupplementClaim = value; }
            get { return m_SupplementClaim; }
        }

        /// <summary>
        /// PreparationTapedEvidence property (Boolean).
        /// </summary>
        public bool PreparationTapedEvidence
        {
            set { m_PreparationTapedEvidence = value; }
            get { return m_PreparationTapedEvidence; }
        }

        /// <summary>
        /// TapeRunningTimeMins property (Int32).
        /// </summary>
        public int TapeRunningTimeMins
        {
            set { m_TapeRunningTimeMins = value; }
            get { return m_TapeRunningTimeMins; }
        }

        /// <summary>
        /// RemittedBacktoMC property (Boolean).
        /// </summary>
        public bool RemittedBacktoMC
        {
            set { m_RemittedBacktoMC = value; }
            get { return m_RemittedBacktoMC; }
        }

        /// <summary>
        /// PreOrderWork property (Boolean).
        /// </summary>
        public bool PreOrderWork
        {
            set { m_PreOrderWork = value; }
            get { return m_PreOrderWork; }
        }

        /// <summary>
        /// DateApplicationReceived property (DateTime).
        /// </summary>
        public DateTime DateApplicationReceived
        {
            set { m_DateApplicationReceived = value; }
            get { return m_DateApplicationReceived; }
        }

        /// <summary>
        /// DesignatedArea property (Boolean).
        /// </summary>
        public bool DesignatedArea
        {
            set { m_DesignatedArea = value; }
            get { return m_DesignatedArea; }
        }

        /// <summary>
        /// RelevantCaseInfo property (String).
        /// </summary>
        public string RelevantCaseInfo
        {
            set { m_RelevantCaseInfo = value; }
            get { return m_RelevantCaseInfo; }
        }

        /// <summary>
        /// LateSubmissionCircumstances property (String).
        /// </summary>
        public string LateSubmissionCircumstances
        {
            set { m_LateSubmissionCircumstances = value; }
            get { return m_LateSubmissionCircumstances; }
        }

        /// <summary>
        /// ReviewAssessmentCosts property (Boolean).
        /// </summary>
        public bool ReviewAssessmentCosts
        {
            set { m_ReviewAssessmentCosts = value; }
            get { return m_ReviewAssessmentCosts; }
        }

        /// <summary>
        /// ReviewAssessmentReason property (String).
        /// </summary>
        public string ReviewAssessmentReason
        {
            set { m_ReviewAssessmentReason = value; }
            get { return m_ReviewAssessmentReason; }
        }

        /// <summary>
        /// Status property (String).
        /// </summary>
        public string Status
        {
            set { m_Status = value; }
            get { return m_Status; }
        }

        /// <summary>
        /// UpliftPercentage property (Int32).
        /// </summary>
        public int UpliftPercentage
        {
            // No range is enforced here. Whatever int is set is sent to the update procedure.
            set { m_UpliftPercentage = value; }
            get { return m_UpliftPercentage; }
        }

        /// <summary>
        /// LastUpdatedTime property (DateTime).
        /// </summary>
        public DateTime LastUpdatedTime
        {
            // Setting this only changes the in-memory copy, because AddUpdate never sends it.
            set { m_LastUpdatedTime = value; }
            get { return m_LastUpdatedTime; }
        }

        /// <summary>
        /// LastUpdatedUser property (String).
        /// </summary>
        public string LastUpdatedUser
        {
            // As with LastUpdatedTime, this changes only the in-memory copy. The user passed to
            // AddUpdate is the value the procedure receives.
            set { m_LastUpdatedUser = value; }
            get { return m_LastUpdatedUser; }
        }

        /// <summary>
        /// AddUpdate method.
        /// </summary>
        /// <param name="pConn">ADO Connection string.</param>
        /// <param name="pUserID">logged in userName.</param>
        /// <returns>Bool.</returns>
        public bool AddUpdate(string pConn, string pUserID)
        {
            // The connection is created per call from the caller's string and is opened only
            // inside the try, so building the parameters cannot leave an open connection behind.
            SqlConnection dbConn = new SqlConnection(pConn);
            SqlCommand sqlComm = dbConn.CreateCommand();
            // With StoredProcedure set, CommandText is taken as a procedure name and each
            // parameter below is bound by its name. The names must match the procedure's parameter
            // names, and the order in which they are added does not matter.
            sqlComm.CommandType = CommandType.StoredProcedure;
            sqlComm.CommandText = "uspUpdateCRM7Details";
            // The current ID is sent unchanged, whether it is 0 for a new instance or a value
            // loaded earlier. The procedure decides what to do with it and reports a key back
            // through @OutID.
            sqlComm.Parameters.Add("@ID", SqlDbType.Int).Value = m_ID;
            sqlComm.Parameters.Add("@CaseID", SqlDbType.Int).Value = m_CaseID;
            sqlComm.Parameters.Add("@CaseBillingStageID", SqlDbType.Int).Value = m_CaseBillingStageID;
            // Bool fields map directly to Bit parameters: false is sent as 0 and true as 1.
            sqlComm.Parameters.Add("@CounselInstructed_Assigned", SqlDbType.Bit).Value = m_CounselInstructed_Assigned;
            sqlComm.Parameters.Add("@CounselInstructed_Unassigned", SqlDbType.Bit).Value = m_CounselInstructed_Unassigned;
            sqlComm.Parameters.Add("@MorethanOneDefendant", SqlDbType.Bit).Value = m_MorethanOneDefendant;
            sqlComm.Parameters.Add("@IndictableOnlyOffence", SqlDbType.Bit).Value = m_IndictableOnlyOffence;
            // Each optional date is added as DBNull first and then overwritten on the next line
            // only when the field holds a real date. Example: on a fresh instance DateChargeLaid
            // equals DateTime.MinValue, so the parameter stays DBNull and the column gets NULL.
            sqlComm.Parameters.Add("@DateChargeLaid", SqlDbType.DateTime).Value = System.DBNull.Value;
            // Replaces the DBNull only when a date was actually set. Without this check,
            // DateTime.MinValue would be sent, and it lies outside the range of the SQL Server
            // datetime type.
            if (m_DateChargeLaid != System.DateTime.MinValue) sqlComm.Parameters["@DateChargeLaid"].Value = m_DateChargeLaid;
            sqlComm.Parameters.Add("@WastedCostOrders", SqlDbType.Bit).Value = m_WastedCostOrders;
            // The size argument (5) fixes the declared NVarChar length of this parameter.
            sqlComm.Parameters.Add("@Category", SqlDbType.NVarChar, 5).Value = m_Category;
            sqlComm.Parameters.Add("@Cat1_GuiltyPlea", SqlDbType.Bit).Value = m_Cat1_GuiltyPlea;
            sqlComm.Parameters.Add("@Cat1_UncontestedBreach", SqlDbType.Bit).Value = m_Cat1_UncontestedBreach;
            sqlComm.Parameters.Add("@Cat1_Discontinuance", SqlDbType.Bit).Value = m_Cat1_Discontinuance;
            sqlComm.Parameters.Add("@Cat1_BindOver", SqlDbType.Bit).Value = m_Cat1_BindOver;
            sqlComm.Parameters.Add("@Cat1_DeferredSentenceHearing", SqlDbType.Bit).Value = m_Cat1_DeferredSentenceHearing;
            sqlComm.Parameters.Add("@Cat1_ChangeOfSolicitor", SqlDbType.Bit).Value = m_Cat1_ChangeOfSolicitor;
            sqlComm.Parameters.Add("@Cat1_WarrantOfArrest", SqlDbType.Bit).Value = m_Cat1_WarrantOfArrest;
            sqlComm.Parameters.Add("@Cat1_WarrantIssueDate", SqlDbType.DateTime).Value = System.DBNull.Value;
            // Same two-step DBNull-then-value pattern as @DateChargeLaid, keyed on
            // DateTime.MinValue.
            if (m_Cat1_WarrantIssueDate != System.DateTime.MinValue) sqlComm.Parameters["@Cat1_WarrantIssueDate"].Value = m_Cat1_WarrantIssueDate;
            sqlComm.Parameters.Add("@Cat2_NotGuiltyPlea", SqlDbType.Bit).Value = m_Cat2_NotGuiltyPlea;
            sqlComm.Parameters.Add("@Cat2_CrackedTrial", SqlDbType.Bit).Value = m_Cat2_CrackedTrial;
            sqlComm.Parameters.Add("@Cat2_DateGuiltyPleaIndicated", SqlDbType.DateTime).Value = System.DBNull.Value;
            // An unset plea-indicated date reaches the procedure as NULL through the same MinValue
            // check.
            if (m_Cat2_DateGuiltyPleaIndicated != System.DateTime.MinValue) sqlComm.Parameters["@Cat2_DateGuiltyPleaIndicated"].Value = m_Cat2_DateGuiltyPleaIndicated;
            sqlComm.Parameters.Add("@Cat2_ContestedBreach", SqlDbType.Bit).Value = m_Cat2_ContestedBreach;
            sqlComm.Parameters.Add("@Cat2_Discontinuance", SqlDbType.Bit).Value = m_Cat2_Discontinuance;
            sqlComm.Parameters.Add("@Cat2_MixedPleas", SqlDbType.Bit).Value = m_Cat2_MixedPleas;
            sqlComm.Parameters.Add("@Cat3_TransferS4", SqlDbType.Bit).Value = m_Cat3_TransferS4;
            sqlComm.Parameters.Add("@Cat3_TransferS53", SqlDbType.Bit).Value = m_Cat3_TransferS53;
            sqlComm.Parameters.Add("@Cat3_S62Committal", SqlDbType.Bit).Value = m_Cat3_S62Committal;
            sqlComm.Parameters.Add("@Cat3_S61CommittalDiscontinued", SqlDbType.Bit).Value = m_Cat3_S61CommittalDiscontinued;
            sqlComm.Parameters.Add("@Cat3_S61Committal", SqlDbType.Bit).Value = m_Cat3_S61Committal;
            sqlComm.Parameters.Add("@Cat3_Other", SqlDbType.Bit).Value = m_Cat3_Other;
            // Size 100 matches the declared length of the Cat3 free-text detail parameter.
            sqlComm.Parameters.Add("@Cat3_OtherDetails", SqlDbType.NVarChar, 100).Value = m_Cat3_OtherDetails;
            sqlComm.Parameters.Add("@Reason_CoreCostsExceeded", SqlDbType.Bit).Value = m_Reason_CoreCostsExceeded;
            sqlComm.Parameters.Add("@Reason_EnhancedRates", SqlDbType.Bit).Value = m_Reason_EnhancedRates;
            sqlComm.Parameters.Add("@Reason_CounselAssigned", SqlDbType.Bit).Value = m_Reason_CounselAssigned;
            sqlComm.Parameters.Add("@Reason_ROWithdrawn", SqlDbType.Bit).Value = m_Reason_ROWithdrawn;
            sqlComm.Parameters.Add("@Reason_ROWithdrawnDate", SqlDbType.DateTime).Value = System.DBNull.Value;
            // The withdrawn date is sent only when it differs from DateTime.MinValue. Otherwise
            // the parameter stays DBNull.
            if (m_Reason_ROWithdrawnDate != System.DateTime.MinValue) sqlComm.Parameters["@Reason_ROWithdrawnDate"].Value = m_Reason_ROWithdrawnDate;
            sqlComm.Parameters.Add("@Reason_Extradaition", SqlDbType.Bit).Value = m_Reason_Extradaition;
            sqlComm.Parameters.Add("@Reason_S61Committal", SqlDbType.Bit).Value = m_Reason_S61Committal;
            sqlComm.Parameters.Add("@Reason_Other", SqlDbType.Bit).Value = m_Reason_Other;
            // Size 100, as for @Cat3_OtherDetails.
            sqlComm.Parameters.Add("@Reason_OtherDetails", SqlDbType.NVarChar, 100).Value = m_Reason_OtherDetails;
            sqlComm.Parameters.Add("@PPECount", SqlDbType.Int).Value = m_PPECount;
            sqlComm.Parameters.Add("@PDSCount", SqlDbType.Int).Value = m_PDSCount;
            sqlComm.Parameters.Add("@DefenceWitnessCount", SqlDbType.Int).Value = m_DefenceWitnessCount;
            sqlComm.Parameters.Add("@SupplementClaim", SqlDbType.Bit).Value = m_SupplementClaim;
            sqlComm.Parameters.Add("@PreparationTapedEvidence", SqlDbType.Bit).Value = m_PreparationTapedEvidence;
            sqlComm.Parameters.Add("@TapeRunningTimeMins", SqlDbType.Int).Value = m_TapeRunningTimeMins;
            sqlComm.Parameters.Add("@RemittedBacktoMC", SqlDbType.Bit).Value = m_RemittedBacktoMC;
            sqlComm.Parameters.Add("@PreOrderWork", SqlDbType.Bit).Value = m_PreOrderWork;
            sqlComm.Parameters.Add("@DateApplicationReceived", SqlDbType.DateTime).Value = System.DBNull.Value;
            // The application-received date follows the same MinValue-to-NULL rule as the other
            // four optional dates.
            if (m_DateApplicationReceived != System.DateTime.MinValue) sqlComm.Parameters["@DateApplicationReceived"].Value = m_DateApplicationReceived;
            sqlComm.Parameters.Add("@DesignatedArea", SqlDbType.Bit).Value = m_DesignatedArea;
            // The three long text parameters are declared as NVarChar(4000).
            sqlComm.Parameters.Add("@RelevantCaseInfo", SqlDbType.NVarChar, 4000).Value = m_RelevantCaseInfo;
            sqlComm.Parameters.Add("@LateSubmissionCircumstances", SqlDbType.NVarChar, 4000).Value = m_LateSubmissionCircumstances;
            sqlComm.Parameters.Add("@ReviewAssessmentCosts", SqlDbType.Bit).Value = m_ReviewAssessmentCosts;
            sqlComm.Parameters.Add("@ReviewAssessmentReason", SqlDbType.NVarChar, 4000).Value = m_ReviewAssessmentReason;
            // Status is declared as NVarChar(10).
            sqlComm.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = m_Status;
            sqlComm.Parameters.Add("@UpliftPercentage", SqlDbType.Int).Value = m_UpliftPercentage;
            // The caller-supplied user name is passed as NVarChar(10). This is the only place
            // pUserID is used in AddUpdate.
            sqlComm.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID;
            // Output-only parameter. After ExecuteNonQuery it holds the key the procedure assigns
            // or keeps, and nothing is sent in for it.
            SqlParameter ret = sqlComm.Parameters.Add("@OutID", SqlDbType.Int);
            ret.Direction = ParameterDirection.Output;
            try
            {
                // The connection is opened only once every parameter is in place, which keeps the
                // open time to the single execute.
                dbConn.Open();
                sqlComm.ExecuteNonQuery();
                // Copies the output key into ID through the property, so a later Read or Delete
                // targets this row. If the procedure leaves @OutID NULL, Convert.ToInt32 throws
                // InvalidCastException even though the command has already run.
                ID = Convert.ToInt32(sqlComm.Parameters["@OutID"].Value);
            }
            catch
            {
                // Rethrows the original exception unchanged, so callers see the SQL or conversion
                // error after the finally block has run.
                throw;
            }
            finally
            {
                // Runs on success and on failure, so the connection is always closed and disposed
                // before the method returns or the exception propagates.
                dbConn.Close();
                dbConn.Dispose();
                dbConn = null;
                sqlComm.Dispose();
                sqlComm = null;
            }
            // Reached only when no exception occurred. The method therefore never returns false,
            // and failures are reported only by exceptions.
            return true;
        }

        /// <summary>
        /// Read method.
        /// </summary>
        /// <param name="pConn">ADO Connection string.</param>
        /// <param name="pUserID">logged in userName.</param>
        /// <returns>none.</returns>
        public void Read(string pConn, string pUserID)
        {
            // Read keeps the same per-call connection lifecycle as AddUpdate.
            SqlConnection dbConn = new SqlConnection(pConn);
            SqlCommand sqlComm = dbConn.CreateCommand();
            // Only the current ID is sent, so ID must be set before calling. pUserID is not sent
            // to the procedure.
            sqlComm.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            sqlComm.CommandText = "uspGetCRM7Details";
            sqlComm.CommandType = CommandType.StoredProcedure;
            try
            {
                dbConn.Open();
                // The reader borrows the open connection and is closed before the finally block
                // closes the connection itself.
                SqlDataReader sqlReader = sqlComm.ExecuteReader();
                // Each returned row overwrites the fields in turn, so if the procedure returns
                // several rows the last one wins. If it returns none, every field keeps its
                // previous value and no error is raised.
                while (sqlReader.Read())
                {
                    // Columns are read by position 0 to 58, so the procedure must return them in
                    // exactly this order. A column of a different SQL type makes the typed Get
                    // call throw InvalidCastException.
                    if (!sqlReader.IsDBNull(0)) m_ID = sqlReader.GetInt32(0);
                    if (!sqlReader.IsDBNull(1)) m_CaseID = sqlReader.GetInt32(1);
                    if (!sqlReader.IsDBNull(2)) m_CaseBillingStageID = sqlReader.GetInt32(2);
                    // DateCreated has no property setter path into the database, so this is where
                    // it gets its value.
                    if (!sqlReader.IsDBNull(3)) m_DateCreated = sqlReader.GetDateTime(3);
                    if (!sqlReader.IsDBNull(4)) m_CounselInstructed_Assigned = sqlReader.GetBoolean(4);
                    if (!sqlReader.IsDBNull(5)) m_CounselInstructed_Unassigned = sqlReader.GetBoolean(5);
                    if (!sqlReader.IsDBNull(6)) m_MorethanOneDefendant = sqlReader.GetBoolean(6);
                    if (!sqlReader.IsDBNull(7)) m_IndictableOnlyOffence = sqlReader.GetBoolean(7);
                    // A NULL date column leaves the field unchanged rather than resetting it to
                    // DateTime.MinValue. On a fresh instance it stays MinValue, which a later
                    // AddUpdate sends back as NULL.
                    if (!sqlReader.IsDBNull(8)) m_DateChargeLaid = sqlReader.GetDateTime(8);
                    if (!sqlReader.IsDBNull(9)) m_WastedCostOrders = sqlReader.GetBoolean(9);
                    // String columns are read with GetString only when they are not NULL.
                    // Otherwise the field keeps its earlier value, which is null on a fresh
                    // instance.
                    if (!sqlReader.IsDBNull(10)) m_Category = sqlReader.GetString(10);
                    if (!sqlReader.IsDBNull(11)) m_Cat1_GuiltyPlea = sqlReader.GetBoolean(11);
                    if (!sqlReader.IsDBNull(12)) m_Cat1_UncontestedBreach = sqlReader.GetBoolean(12);
                    if (!sqlReader.IsDBNull(13)) m_Cat1_Discontinuance = sqlReader.GetBoolean(13);
                    if (!sqlReader.IsDBNull(14)) m_Cat1_BindOver = sqlReader.GetBoolean(14);
                    if (!sqlReader.IsDBNull(15)) m_Cat1_DeferredSentenceHearing = sqlReader.GetBoolean(15);
                    if (!sqlReader.IsDBNull(16)) m_Cat1_ChangeOfSolicitor = sqlReader.GetBoolean(16);
                    if (!sqlReader.IsDBNull(17)) m_Cat1_WarrantOfArrest = sqlReader.GetBoolean(17);
                    if (!sqlReader.IsDBNull(18)) m_Cat1_WarrantIssueDate = sqlReader.GetDateTime(18);
                    if (!sqlReader.IsDBNull(19)) m_Cat2_NotGuiltyPlea = sqlReader.GetBoolean(19);
                    if (!sqlReader.IsDBNull(20)) m_Cat2_CrackedTrial = sqlReader.GetBoolean(20);
                    if (!sqlReader.IsDBNull(21)) m_Cat2_DateGuiltyPleaIndicated = sqlReader.GetDateTime(21);
                    if (!sqlReader.IsDBNull(22)) m_Cat2_ContestedBreach = sqlReader.GetBoolean(22);
                    if (!sqlReader.IsDBNull(23)) m_Cat2_Discontinuance = sqlReader.GetBoolean(23);
                    if (!sqlReader.IsDBNull(24)) m_Cat2_MixedPleas = sqlReader.GetBoolean(24);
                    if (!sqlReader.IsDBNull(25)) m_Cat3_TransferS4 = sqlReader.GetBoolean(25);
                    if (!sqlReader.IsDBNull(26)) m_Cat3_TransferS53 = sqlReader.GetBoolean(26);
                    if (!sqlReader.IsDBNull(27)) m_Cat3_S62Committal = sqlReader.GetBoolean(27);
                    if (!sqlReader.IsDBNull(28)) m_Cat3_S61CommittalDiscontinued = sqlReader.GetBoolean(28);
                    if (!sqlReader.IsDBNull(29)) m_Cat3_S61Committal = sqlReader.GetBoolean(29);
                    if (!sqlReader.IsDBNull(30)) m_Cat3_Other = sqlReader.GetBoolean(30);
                    if (!sqlReader.IsDBNull(31)) m_Cat3_OtherDetails = sqlReader.GetString(31);
                    if (!sqlReader.IsDBNull(32)) m_Reason_CoreCostsExceeded = sqlReader.GetBoolean(32);
                    if (!sqlReader.IsDBNull(33)) m_Reason_EnhancedRates = sqlReader.GetBoolean(33);
                    if (!sqlReader.IsDBNull(34)) m_Reason_CounselAssigned = sqlReader.GetBoolean(34);
                    if (!sqlReader.IsDBNull(35)) m_Reason_ROWithdrawn = sqlReader.GetBoolean(35);
                    if (!sqlReader.IsDBNull(36)) m_Reason_ROWithdrawnDate = sqlReader.GetDateTime(36);
                    if (!sqlReader.IsDBNull(37)) m_Reason_Extradaition = sqlReader.GetBoolean(37);
                    if (!sqlReader.IsDBNull(38)) m_Reason_S61Committal = sqlReader.GetBoolean(38);
                    if (!sqlReader.IsDBNull(39)) m_Reason_Other = sqlReader.GetBoolean(39);
                    if (!sqlReader.IsDBNull(40)) m_Reason_OtherDetails = sqlReader.GetString(40);
                    // The counts come back as int columns. A NULL count keeps the field's existing
                    // value, which is 0 on a fresh instance.
                    if (!sqlReader.IsDBNull(41)) m_PPECount = sqlReader.GetInt32(41);
                    if (!sqlReader.IsDBNull(42)) m_PDSCount = sqlReader.GetInt32(42);
                    if (!sqlReader.IsDBNull(43)) m_DefenceWitnessCount = sqlReader.GetInt32(43);
                    if (!sqlReader.IsDBNull(44)) m_SupplementClaim = sqlReader.GetBoolean(44);
                    if (!sqlReader.IsDBNull(45)) m_PreparationTapedEvidence = sqlReader.GetBoolean(45);
                    if (!sqlReader.IsDBNull(46)) m_TapeRunningTimeMins = sqlReader.GetInt32(46);
                    if (!sqlReader.IsDBNull(47)) m_RemittedBacktoMC = sqlReader.GetBoolean(47);
                    if (!sqlReader.IsDBNull(48)) m_PreOrderWork = sqlReader.GetBoolean(48);
                    if (!sqlReader.IsDBNull(49)) m_DateApplicationReceived = sqlReader.GetDateTime(49);
                    if (!sqlReader.IsDBNull(50)) m_DesignatedArea = sqlReader.GetBoolean(50);
                    if (!sqlReader.IsDBNull(51)) m_RelevantCaseInfo = sqlReader.GetString(51);
                    if (!sqlReader.IsDBNull(52)) m_LateSubmissionCircumstances = sqlReader.GetString(52);
                    if (!sqlReader.IsDBNull(53)) m_ReviewAssessmentCosts = sqlReader.GetBoolean(53);
                    if (!sqlReader.IsDBNull(54)) m_ReviewAssessmentReason = sqlReader.GetString(54);
                    if (!sqlReader.IsDBNull(55)) m_Status = sqlReader.GetString(55);
                    if (!sqlReader.IsDBNull(56)) m_UpliftPercentage = sqlReader.GetInt32(56);
                    // The last-updated pair is available only through Read, because AddUpdate
                    // never sends it.
                    if (!sqlReader.IsDBNull(57)) m_LastUpdatedTime = sqlReader.GetDateTime(57);
                    if (!sqlReader.IsDBNull(58)) m_LastUpdatedUser = sqlReader.GetString(58);
                }
                // Closes the reader on the normal path. On an exception, control goes straight to
                // the finally block, which closes the connection.
                sqlReader.Close();
            }
            catch
            {
                // Rethrows unchanged, so a failing procedure call or a bad column cast reaches the
                // caller with its original stack.
                throw;
            }
            finally
            {
                // Always closes and disposes the connection, whether the read finished or threw.
                dbConn.Close();
                dbConn.Dispose();
                dbConn = null;
                sqlComm.Dispose();
                sqlComm = null;
            }
        }

        /// <summary>
        /// Delete method.
        /// </summary>
        /// <param name="pConn">ADO Connection string.</param>
        /// <returns>bool.</returns>
        public bool Delete(string pConn)
        {
            // The outer try only rethrows. The inner try/finally handles the cleanup once the
            // connection is open.
            try
            {
                SqlConnection dbConn = new SqlConnection(pConn);
                // Delete opens the connection before creating the command, unlike the other
                // methods, which open it just before executing.
                dbConn.Open();
                SqlCommand sqlComm = dbConn.CreateCommand();
                // The row to remove is identified only by the current ID. If no row matches, the
                // outcome depends on the procedure, and this method still returns true unless an
                // exception is raised.
                sqlComm.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
                sqlComm.CommandText = "uspDeleteCRM7Details";
                sqlComm.CommandType = CommandType.StoredProcedure;
                try
                {
                    // ExecuteNonQuery returns the number of affected rows, but the count is
                    // ignored here.
                    sqlComm.ExecuteNonQuery();
                }
                catch
                {
                    // Rethrows the execution error unchanged after the inner finally has cleaned
                    // up.
                    throw;
                }
                finally
                {
                    // Closes and disposes the connection and command whether or not the delete
                    // succeeded.
                    dbConn.Close();
                    dbConn.Dispose();
                    dbConn = null;
                    sqlComm.Dispose();
                    sqlComm = null;
                }
            }
            catch
            {
                // Passes on any exception from opening the connection or from the inner block
                // without changing it.
                throw;
            }
            // Returning true only means no exception occurred. It does not confirm that a row was
            // removed.
            return true;
        }

        /// <summary>
        /// Gets the CRM7 entries of a case returning a data table
        /// </summary>
        /// <param name="pConn">Connection string.</param>
        /// <param name="pCaseID">Case ID.</param>
        /// <returns>DataTable.</returns>
        public DataTable GetCRM7List(string pConn, int pCaseID)
        {
            // The table is created before the query runs, so the caller always gets a DataTable
            // object when no exception occurs. If the procedure returns no rows, it has the
            // result's columns and no rows.
            DataTable dt = new DataTable();
            SqlConnection dbConn = new SqlConnection(pConn);
            SqlCommand sqlComm = dbConn.CreateCommand();
            sqlComm.CommandText = "uspGetCRM7List";
            // Only the pCaseID argument is sent. None of this instance's fields are read or
            // changed, so the method works on any instance regardless of its state.
            sqlComm.Parameters.Add("@CaseID", SqlDbType.Int).Value = pCaseID;
            sqlComm.CommandType = CommandType.StoredProcedure;
            // The adapter wraps the command and fills the table with every row the procedure
            // returns.
            SqlDataAdapter sqlMyAdapter = new SqlDataAdapter(sqlComm);
            try
            {
                // Because the connection is opened here, Fill does not open and close it. The
                // finally block closes it instead.
                dbConn.Open();
                // Fill builds the columns from the result's schema and adds one DataRow for each
                // row returned.
                sqlMyAdapter.Fill(dt);
            }
            catch
            {
                // Rethrows unchanged. A failure discards the partly filled table, because dt is
                // not returned on that path.
                throw;
            }
            finally
            {
                // Closes the connection and disposes the connection, adapter and command on every
                // path.
                dbConn.Close();
                dbConn.Dispose();
                dbConn = null;
                sqlMyAdapter.Dispose();
                sqlMyAdapter = null;
                sqlComm.Dispose();
                sqlComm = null;
            }
            // The returned DataTable does not hold the connection, so callers can keep using it
            // after this method has closed and disposed everything.
            return dt;
        }
    }
}
