/*
 * Saves or deletes one invoice payment through stored procedures. Each call opens and disposes its
 * own connection and rethrows any exception. AddUpdate sends the payment's own amounts and codes
 * together with branch, case, client, invoice, account, transaction type and category values
 * supplied by the caller; those caller values are not kept on the object. Several inputs are sent
 * as SQL NULL when they hold zero or blank values. The ID returned by the procedure is stored back
 * in ID for later calls such as Delete.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
	/// <summary>
	/// Summary description for InvoicePayment.
	/// </summary>
	public class InvoicePayment
	{
        public int ID { get; set; }
        public int InvoiceHeaderID { get; set; }
        /// <summary>
        /// Zero stands for no transaction: AddUpdate sends DBNull in that case.
        /// </summary>
        public int TransactionID { get; set; }
        /// <summary>
        /// AddUpdate sends DBNull when this is null or equals default(DateTime).
        /// </summary>
        public DateTime? PaymentDate { get; set; }
        /// <summary>
        /// Single-character codes, which InvoiceHeader.GetInvoicePayments fills from one-character
        /// strings. An unset value is '\0', and AddUpdate sends it as is.
        /// </summary>
        public Char PaymentStatus { get; set; }
        public Char PaymentMethod { get; set; }
        public string PaymentRef { get; set; }
        public decimal? ValueNet { get; set; }
        public decimal? ValueVAT { get; set; }
        public decimal? ValueGross { get; set; }
        public string ISOCurrencyCode { get; set; }
        public string BaseISOCurrencyCode { get; set; }
        public decimal? BaseCurrencyPaymentValue { get; set; }
        public decimal? BaseCurrencyValueNet { get; set; }
        public decimal? BaseCurrencyValueVAT { get; set; }
        public decimal? BaseCurrencyValueGross { get; set; }
        public DateTime LastUpdatedTime { get; set; }
        public string LastUpdatedUser { get; set; }
        
        // --------------------------------------------
        // Methods
        // --------------------------------------------
        public bool AddUpdate(string pConn, string pUserID, int pBranchID, int pCaseID, string pClientID,
            int pInvoiceNumber, int pAccountNumber, int pTransactionTypeID, string pPaymentTransactionCategory1Code, string pPaymentTransactionCategory2Code)
        {
            SqlConnection oConn = new SqlConnection(pConn);
            SqlCommand oCmd = oConn.CreateCommand();
            oCmd.CommandType = System.Data.CommandType.StoredProcedure;
            oCmd.CommandText = "uspUpdateInvoicePayment";

            oCmd.Parameters.Add("@ID", SqlDbType.Int).Value = this.ID;
            oCmd.Parameters.Add("@InvoiceHeaderID", SqlDbType.Int).Value = this.InvoiceHeaderID;
            // A TransactionID of 0 is sent as DBNull. For example, 0 gives NULL, while 42 is sent
            // as 42.
            if (this.TransactionID == 0)
                oCmd.Parameters.Add("@TransactionID", SqlDbType.Int).Value = DBNull.Value;
            else
                oCmd.Parameters.Add("@TransactionID", SqlDbType.Int).Value = this.TransactionID;
            if (this.PaymentDate.HasValue && this.PaymentDate.Value != default(DateTime))
                oCmd.Parameters.Add("@PaymentDate", SqlDbType.DateTime).Value = this.PaymentDate;
            else
                oCmd.Parameters.Add("@PaymentDate", SqlDbType.DateTime).Value = DBNull.Value;
            // Both chars go out as one-character NChar values with no check for '\0'.
            oCmd.Parameters.Add("@PaymentStatus", SqlDbType.NChar, 1).Value = this.PaymentStatus;
            oCmd.Parameters.Add("@PaymentMethod", SqlDbType.NChar, 1).Value = this.PaymentMethod;
            oCmd.Parameters.Add("@PaymentRef", SqlDbType.NVarChar, 255).Value = this.PaymentRef;
            oCmd.Parameters.Add("@ValueNet", SqlDbType.Money).Value = this.ValueNet;
            oCmd.Parameters.Add("@ValueVAT", SqlDbType.Money).Value = this.ValueVAT;
            oCmd.Parameters.Add("@ValueGross", SqlDbType.Money).Value = this.ValueGross;
            oCmd.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = this.ISOCurrencyCode;
            oCmd.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = this.BaseISOCurrencyCode;
            oCmd.Parameters.Add("@BaseCurrencyPaymentValue", SqlDbType.Money).Value = this.BaseCurrencyPaymentValue;
            oCmd.Parameters.Add("@BaseCurrencyValueNet", SqlDbType.Money).Value = this.BaseCurrencyValueNet;
            oCmd.Parameters.Add("@BaseCurrencyValueVAT", SqlDbType.Money).Value = this.BaseCurrencyValueVAT;
            oCmd.Parameters.Add("@BaseCurrencyValueGross", SqlDbType.Money).Value = this.BaseCurrencyValueGross;
            // From here on the values come from the method's arguments rather than from this
            // payment. They are sent but never stored on the object.
            oCmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID;
            oCmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = pCaseID;
            oCmd.Parameters.Add("@ClientID", SqlDbType.VarChar, 10).Value = pClientID;
            oCmd.Parameters.Add("@InvoiceNumber", SqlDbType.Int, 10).Value = pInvoiceNumber;
            // AccountNumber and TransactionTypeID follow the same rule as TransactionID: 0 becomes
            // DBNull and any other number is sent unchanged.
            if(pAccountNumber == 0)
                oCmd.Parameters.Add("@AccountNumber", SqlDbType.Int).Value = DBNull.Value;
            else
                oCmd.Parameters.Add("@AccountNumber", SqlDbType.Int).Value = pAccountNumber;
            if (pTransactionTypeID == 0)
                oCmd.Parameters.Add("@TransactionTypeID", SqlDbType.Int).Value = DBNull.Value;
            else
                oCmd.Parameters.Add("@TransactionTypeID", SqlDbType.Int).Value = pTransactionTypeID;
            // A category code that is null, empty or only whitespace, such as "  ", is sent as
            // DBNull. Any other string is sent untrimmed.
            if (string.IsNullOrWhiteSpace(pPaymentTransactionCategory1Code))
                oCmd.Parameters.Add("@PaymentTransactionCategory1Code", SqlDbType.VarChar, 10).Value = DBNull.Value;
            else
                oCmd.Parameters.Add("@PaymentTransactionCategory1Code", SqlDbType.VarChar, 10).Value = pPaymentTransactionCategory1Code;
            if (string.IsNullOrWhiteSpace(pPaymentTransactionCategory2Code))
                oCmd.Parameters.Add("@PaymentTransactionCategory2Code", SqlDbType.VarChar, 10).Value = DBNull.Value;
            else
                oCmd.Parameters.Add("@PaymentTransactionCategory2Code", SqlDbType.VarChar, 10).Value = pPaymentTransactionCategory2Code;
            oCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUserID;
            SqlParameter param = oCmd.Parameters.Add("@OutID", SqlDbType.Int);
            param.Direction = System.Data.ParameterDirection.Output;

            try
            {
                oConn.Open();
                oCmd.ExecuteNonQuery();
                // Stores the key from @OutID. A NULL output makes Convert.ToInt32 throw
                // InvalidCastException after the procedure has already run.
                this.ID = Convert.ToInt32(oCmd.Parameters["@OutID"].Value);
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                oConn.Close();
                oConn.Dispose();
                oConn = null;
                oCmd.Dispose();
                oCmd = null;
            }

            // Always true when reached; failure surfaces only as the rethrown exception.
            return true;
        }
        /// <summary>
        /// Runs uspDeleteInvoicePayment for the current ID and returns true unless an exception is
        /// thrown. No property of the object changes.
        /// </summary>
        public bool Delete(string pConn)
        {
            SqlConnection oConn = new System.Data.SqlClient.SqlConnection(pConn);
            SqlCommand oCmd = oConn.CreateCommand();
            oCmd.Parameters.Add("@ID", System.Data.SqlDbType.Int).Value = this.ID;
            oCmd.CommandText = "uspDeleteInvoicePayment";
            oCmd.CommandType = System.Data.CommandType.StoredProcedure;

            try
            {
                oConn.Open();
                oCmd.ExecuteNonQuery();
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                oConn.Close();
                oConn.Dispose();
                oConn = null;
                oCmd.Dispose();
                oCmd = null;
            }
            return true;
        }
    }
}
