/*
 * Saves or deletes one invoice line through stored procedures. AddUpdate sends every field, plus
 * the invoice number, invoice date and both currency codes supplied by the caller, and then stores
 * the ID returned in @OutID on the object. Delete removes the row by ID. A zero link or invoice
 * number, a default date and a null amount all go to the database as NULL. Each call opens and
 * disposes its own connection.
 */
using System;
using System.Data.SqlClient;
using System.Data;

namespace SOLMELIN
{
    public class InvoiceDetail
    {
        public int ID { get; set; }
        public int InvoiceSectionID { get; set; }
        public DateTime TransactionDate { get; set; }
        public string Description1 { get; set; }
        public string Description2 { get; set; }
        public decimal UnitPrice { get; set; }
        public decimal Quantity { get; set; }
        public decimal VATRate { get; set; }
        /// <summary>
        /// The nullable amounts are sent as NULL when unset rather than as zero.
        /// </summary>
        public decimal? ValueNet { get; set; }
        public decimal? ValueVAT { get; set; }
        public decimal? ValueGross { get; set; }
        public decimal? BaseCurrencyValueNet { get; set; }
        public decimal? BaseCurrencyValueVAT { get; set; }
        public decimal? BaseCurrencyValueGross { get; set; }
        public bool TaxIncludedInUnitPrice { get; set; }
        public DateTime LastUpdatedTime { get; set; }
        public string LastUpdatedUser { get; set; }
        /// <summary>
        /// 0 means "no linked transaction" and is stored as NULL.
        /// </summary>
        public int LinkedTransactionID { get; set; }

        public bool AddUpdate(string pConn, string pUserID, int pInvoiceNumber, DateTime pInvoiceDate, string pISOCurrencyCode, string pBaseISOCurrencyCode)
        {
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            myCommand.CommandType = CommandType.StoredProcedure;
            myCommand.CommandText = "uspUpdateInvoiceDetail";
            myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            myCommand.Parameters.Add("@InvoiceSectionID", SqlDbType.Int).Value = InvoiceSectionID;

            // default(DateTime) is below the SQL datetime range, so an unset date is sent as NULL.
            if (TransactionDate == default(DateTime))
                myCommand.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = DBNull.Value;
            else
                myCommand.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = TransactionDate;

            // Casting to object lets ?? combine a string with DBNull.Value. A null description
            // becomes NULL, while an empty string is stored as empty.
            myCommand.Parameters.Add("@Description1", SqlDbType.NVarChar, 255).Value = (object)Description1 ?? DBNull.Value;
            myCommand.Parameters.Add("@Description2", SqlDbType.NVarChar, 255).Value = (object)Description2 ?? DBNull.Value;
            myCommand.Parameters.Add("@UnitPrice", SqlDbType.Money).Value = UnitPrice;
            myCommand.Parameters.Add("@Quantity", SqlDbType.Decimal).Value = Quantity;
            myCommand.Parameters.Add("@VATRate", SqlDbType.Decimal).Value = VATRate;
            myCommand.Parameters.Add("@ValueNet", SqlDbType.Money).Value = (object)ValueNet ?? DBNull.Value;
            myCommand.Parameters.Add("@ValueVAT", SqlDbType.Money).Value = (object)ValueVAT ?? DBNull.Value;
            myCommand.Parameters.Add("@ValueGross", SqlDbType.Money).Value = (object)ValueGross ?? DBNull.Value;
            myCommand.Parameters.Add("@BaseCurrencyValueNet", SqlDbType.Money).Value = (object)BaseCurrencyValueNet ?? DBNull.Value;
            myCommand.Parameters.Add("@BaseCurrencyValueVAT", SqlDbType.Money).Value = (object)BaseCurrencyValueVAT ?? DBNull.Value;
            myCommand.Parameters.Add("@BaseCurrencyValueGross", SqlDbType.Money).Value = (object)BaseCurrencyValueGross ?? DBNull.Value;
            // The currency codes are passed without a null check.
            myCommand.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = pISOCurrencyCode;
            myCommand.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = pBaseISOCurrencyCode;
            myCommand.Parameters.Add("@TaxIncludedInUnitPrice", SqlDbType.Bit).Value = TaxIncludedInUnitPrice;
            if (LinkedTransactionID == 0)
                myCommand.Parameters.Add("@LinkedTransactionID", SqlDbType.Int).Value = DBNull.Value;
            else
                myCommand.Parameters.Add("@LinkedTransactionID", SqlDbType.Int).Value = LinkedTransactionID;
            myCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUserID;

            if (pInvoiceNumber == 0)
                myCommand.Parameters.Add("@InvoiceNumber", SqlDbType.Int).Value = DBNull.Value;
            else
                myCommand.Parameters.Add("@InvoiceNumber", SqlDbType.Int).Value = pInvoiceNumber;

            if (pInvoiceDate == default(DateTime))
                myCommand.Parameters.Add("@InvoiceDate", SqlDbType.DateTime).Value = DBNull.Value;
            else
                myCommand.Parameters.Add("@InvoiceDate", SqlDbType.DateTime).Value = pInvoiceDate;

            SqlParameter myParam = myCommand.Parameters.Add("@OutID", SqlDbType.Int);
            myParam.Direction = ParameterDirection.Output;

            try
            {
                myConnection.Open();
                myCommand.ExecuteNonQuery();
                // Overwrites ID with the procedure's output, so later calls such as Delete address
                // the stored row.
                ID = Convert.ToInt32(myCommand.Parameters["@OutID"].Value);
            }
            catch
            {
                throw;
            }
            finally
            {
                myConnection.Close();
                myConnection.Dispose();
                myConnection = null;
                myCommand.Dispose();
                myCommand = null;
            }
            return true;
        }
        /// <summary>
        /// Sends only ID and returns true when no exception is thrown.
        /// </summary>
        public bool Delete(string pConn)
        {
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand myCommand = myConnection.CreateCommand();
            // The parameter is added before CommandText and CommandType are set. This works
            // because everything is in place before ExecuteNonQuery runs.
            myCommand.Parameters.Add("@ID", SqlDbType.Int).Value = this.ID;
            myCommand.CommandText = "uspDeleteInvoiceDetail";
            myCommand.CommandType = CommandType.StoredProcedure;

            try
            {
                myConnection.Open();
                myCommand.ExecuteNonQuery();
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                myConnection.Close();
                myConnection.Dispose();
                myConnection = null;
                myCommand.Dispose();
                myCommand = null;
            }
            return true;
        }
    }
}
