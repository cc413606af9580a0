/*
 * Holds one invoice section and its detail lines, loads those details, and saves or deletes the
 * section through stored procedures. InvoiceHeader.GetInvoiceSections creates each section, fills
 * its columns and then calls GetInvoiceDetails with the section's ID; that is the path by which
 * details arrive. Each method opens, closes and disposes its own connection and rethrows any
 * exception. AddUpdate writes the returned key back into ID, which Delete then sends.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections.Generic;
using NorteVo;

namespace SOLMELIN
{
	/// <summary>
	/// Summary description for InvoiceSection.
	/// </summary>
	public class InvoiceSection
	{
        public int ID { get; set; }
        public int InvoiceHeaderID { get; set; }
        public string Description { get; set; }
        public string Notes { get; set; }
        public DateTime LastUpdatedTime { get; set; }
        public string LastUpdatedUser { get; set; }

        /// <summary>
        /// Null until set by a caller; InvoiceHeader.GetInvoiceSections fills it. AddUpdate and
        /// Delete leave it untouched and do not save these lines.
        /// </summary>
        public List<InvoiceDetail> InvoiceDetails { get; set; }

        // --------------------------------------------
        // Methods
        // --------------------------------------------
        public List<InvoiceDetail> GetInvoiceDetails(string pConn, int pInvoiceSectionID)
        {
            // Starts empty, so a section with no detail lines yields an empty list, not null.
            List<InvoiceDetail> oInvoiceDetails = new List<InvoiceDetail>();

            SqlConnection oConn = new System.Data.SqlClient.SqlConnection(pConn);
            SqlCommand oCmd = oConn.CreateCommand();
            // The pInvoiceSectionID argument, not this.ID, is bound to the parameter named
            // @InvoiceHeaderID, which is the name this procedure call uses.
            oCmd.Parameters.Add("@InvoiceHeaderID", System.Data.SqlDbType.Int).Value = pInvoiceSectionID;
            oCmd.CommandText = "uspGetInvoiceDetails";
            oCmd.CommandType = System.Data.CommandType.StoredProcedure;

            try
            {
                oConn.Open();
                SqlDataReader dataReader = oCmd.ExecuteReader();
                // Columns 0 to 16 are read by position and must keep this order. A NULL column
                // leaves that property at whatever a new InvoiceDetail starts with. A column of
                // the wrong type throws InvalidCastException and aborts the load.
                while (dataReader.Read())
                {
                    InvoiceDetail oInvoiceDetail = new InvoiceDetail();

                    if (!dataReader.IsDBNull(0)) oInvoiceDetail.ID = dataReader.GetInt32(0);
                    if (!dataReader.IsDBNull(1)) oInvoiceDetail.InvoiceSectionID = dataReader.GetInt32(1);
                    if (!dataReader.IsDBNull(2)) oInvoiceDetail.TransactionDate = dataReader.GetDateTime(2);
                    if (!dataReader.IsDBNull(3)) oInvoiceDetail.Description1 = dataReader.GetString(3);
                    if (!dataReader.IsDBNull(4)) oInvoiceDetail.Description2 = dataReader.GetString(4);
                    if (!dataReader.IsDBNull(5)) oInvoiceDetail.UnitPrice = dataReader.GetDecimal(5);
                    if (!dataReader.IsDBNull(6)) oInvoiceDetail.Quantity = dataReader.GetDecimal(6);
                    if (!dataReader.IsDBNull(7)) oInvoiceDetail.VATRate = dataReader.GetDecimal(7);
                    if (!dataReader.IsDBNull(8)) oInvoiceDetail.ValueNet = dataReader.GetDecimal(8);
                    if (!dataReader.IsDBNull(9)) oInvoiceDetail.ValueVAT = dataReader.GetDecimal(9);
                    if (!dataReader.IsDBNull(10)) oInvoiceDetail.ValueGross = dataReader.GetDecimal(10);
                    if (!dataReader.IsDBNull(11)) oInvoiceDetail.BaseCurrencyValueNet = dataReader.GetDecimal(11);
                    if (!dataReader.IsDBNull(12)) oInvoiceDetail.BaseCurrencyValueVAT = dataReader.GetDecimal(12);
                    if (!dataReader.IsDBNull(13)) oInvoiceDetail.BaseCurrencyValueGross = dataReader.GetDecimal(13);
                    if (!dataReader.IsDBNull(14)) oInvoiceDetail.TaxIncludedInUnitPrice = dataReader.GetBoolean(14);
                    if (!dataReader.IsDBNull(15)) oInvoiceDetail.LastUpdatedTime = dataReader.GetDateTime(15);
                    if (!dataReader.IsDBNull(16)) oInvoiceDetail.LastUpdatedUser = dataReader.GetString(16);

                    oInvoiceDetails.Add(oInvoiceDetail);
                }
                dataReader.Close();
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

            return oInvoiceDetails;
        }

        /// <summary>
        /// Sends only the key, the parent header ID, the description, the notes and the user. The
        /// LastUpdated values are not sent, and InvoiceDetails is not saved here.
        /// </summary>
        public bool AddUpdate(string pConn, string pUserID)
        {
            SqlConnection oConn = new System.Data.SqlClient.SqlConnection(pConn);
            SqlCommand oCmd = oConn.CreateCommand();
            oCmd.CommandType = System.Data.CommandType.StoredProcedure;
            oCmd.CommandText = "uspUpdateInvoiceSection";

            oCmd.Parameters.Add("@ID", SqlDbType.Int).Value = this.ID;
            // Sent as the parent key exactly as the caller set it. Nothing in this class fills it
            // except a read through InvoiceHeader.GetInvoiceSections.
            oCmd.Parameters.Add("@InvoiceHeaderID", SqlDbType.Int).Value = this.InvoiceHeaderID;
            oCmd.Parameters.Add("@Description", SqlDbType.NVarChar, 255).Value = this.Description;
            oCmd.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = this.Notes;
            oCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUserID;
            SqlParameter param = oCmd.Parameters.Add("@OutID", SqlDbType.Int);
            param.Direction = System.Data.ParameterDirection.Output;

            try
            {
                oConn.Open();
                oCmd.ExecuteNonQuery();
                // The key from @OutID replaces ID. A NULL output throws InvalidCastException after
                // the procedure has run.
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

            // True is the only return value; errors arrive as the rethrown exception.
            return true;
        }
        /// <summary>
        /// Runs uspDeleteInvoiceSection for the current ID and returns true unless an exception is
        /// thrown. InvoiceDetails on this object is left as it is.
        /// </summary>
        public bool Delete(string pConn)
        {
            SqlConnection oConn = new System.Data.SqlClient.SqlConnection(pConn);
            SqlCommand oCmd = oConn.CreateCommand();
            oCmd.Parameters.Add("@ID", System.Data.SqlDbType.Int).Value = this.ID;
            oCmd.CommandText = "uspDeleteInvoiceSection";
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
