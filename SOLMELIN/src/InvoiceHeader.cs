/*
 * Reads and writes one invoice header through stored procedures. When reading, it builds the whole
 * invoice: the header columns first, then its sections (each section loads its own detail lines),
 * then its payments. Every database method makes its own SqlConnection from the pConn string, runs
 * one procedure, and closes and disposes the connection in a finally block. Any exception is
 * rethrown unchanged. AddUpdate copies the ID reported by the procedure back into ID. Read,
 * Delete, UpdateStatus and the two list loaders all key on that value, so ID must be set before
 * any of them is called.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Collections.Generic;
using NorteVo;

namespace SOLMELIN
{
	/// <summary>
	/// Summary description for InvoiceHeader.
	/// </summary>
	public class InvoiceHeader
	{
        public int ID { get; set;}
        public int BranchID { get; set; }
        public string Type { get; set; }
        public string Status { get; set; }
        public string Ref { get; set; }
        public string ClientRef { get; set; }
        public int? CaseID { get; set; }
        public string BillingContactID { get; set; }
        /// <summary>
        /// Nullable. AddUpdate treats both null and default(DateTime) as no date and sends DBNull.
        /// Read leaves the property untouched when the column is NULL.
        /// </summary>
        public DateTime? InvoiceDate { get; set; }
        public int? InvoiceNumber { get; set; }
        public string InvoiceFileName { get; set; }
        public int PaymentTerms { get; set; }
        public string VATNumber { get; set; }
        public int? QuotationValidDays { get; set; }
        public string Notes { get; set; }
        public bool? Flag { get; set; }
        public string ISOCurrencyCode { get; set; }
        public string BaseISOCurrencyCode { get; set; }
        /// <summary>
        /// This property and every one below it, up to LastUpdatedUser, are filled only by Read.
        /// AddUpdate sends none of them, so setting them on the object does not change the stored
        /// row through AddUpdate.
        /// </summary>
        public DateTime AddedTime { get; set; }
        public string AddedUserID { get; set; }
        public bool Reconciled { get; set; }
        public DateTime? ReconciledTime { get; set; }
        public string ReconciledUser { get; set; }
        public bool Deleted { get; set; }
        public string DeletedReason { get; set; }
        public string DeletedUserID { get; set; }
        public DateTime? DeletedTime { get; set; }
        public string LockUser { get; set; }
        public DateTime LastUpdatedTime { get; set; }
        public string LastUpdatedUser { get; set; }

        /// <summary>
        /// Null until Read runs. Read then replaces it with a new list from GetInvoiceSections,
        /// which is empty when the header has no sections. AddUpdate does not save this list.
        /// </summary>
        public List<InvoiceSection> InvoiceSections { get; set; }
        /// <summary>
        /// Filled by Read through GetInvoicePayments in the same way as the sections. Payments are
        /// written one at a time through InvoicePayment.AddUpdate, not through this header.
        /// </summary>
        public List<InvoicePayment> InvoicePayments { get; set; }

        
        // --------------------------------------------
        // Methods
        // --------------------------------------------
        public bool AddUpdate(string pConn, string pUserID)
        {
            // A new connection for each call. It is opened only inside the try, so the finally
            // block closes and disposes it whether the procedure succeeds or throws.
            SqlConnection oConn = new System.Data.SqlClient.SqlConnection(pConn);
            SqlCommand oCmd = oConn.CreateCommand();
            oCmd.CommandType = System.Data.CommandType.StoredProcedure;
            oCmd.CommandText = "uspUpdateInvoiceHeader";

            oCmd.Parameters.Add("@ID", SqlDbType.Int).Value = this.ID;
            oCmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = this.BranchID;
            oCmd.Parameters.Add("@Type", SqlDbType.Char, 1).Value = this.Type;
            oCmd.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = this.Status;
            oCmd.Parameters.Add("@Ref", SqlDbType.NVarChar, 1024).Value = this.Ref;
            oCmd.Parameters.Add("@ClientRef", SqlDbType.NVarChar, 1024).Value = this.ClientRef;
            oCmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = this.CaseID;
            oCmd.Parameters.Add("@BillingContactID", SqlDbType.VarChar, 10).Value = this.BillingContactID;
            // An unset date is either null or default(DateTime), that is 1 January 0001. Both send
            // DBNull, so the column gets NULL rather than a year that SQL Server's datetime type
            // cannot hold.
            if (this.InvoiceDate.HasValue && this.InvoiceDate != default(DateTime))
                oCmd.Parameters.Add("@InvoiceDate", SqlDbType.DateTime).Value = this.InvoiceDate;
            else
                oCmd.Parameters.Add("@InvoiceDate", SqlDbType.DateTime).Value = DBNull.Value;
            oCmd.Parameters.Add("@InvoiceNumber", SqlDbType.Int).Value = this.InvoiceNumber;
            oCmd.Parameters.Add("@InvoiceFileName", SqlDbType.NVarChar, 255).Value = this.InvoiceFileName;
            oCmd.Parameters.Add("@PaymentTerms", SqlDbType.Int).Value = this.PaymentTerms;
            oCmd.Parameters.Add("@VATNumber", SqlDbType.NVarChar, 15).Value = this.VATNumber;
            oCmd.Parameters.Add("@QuotationValidDays", SqlDbType.Int).Value = this.QuotationValidDays;
            oCmd.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = this.Notes;
            oCmd.Parameters.Add("@Flag", SqlDbType.Bit).Value = this.Flag;
            oCmd.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = this.ISOCurrencyCode;
            oCmd.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = this.BaseISOCurrencyCode;
            oCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUserID;
            // Output parameter. After ExecuteNonQuery it holds whatever ID the procedure sets, and
            // the line after the call reads it back.
            SqlParameter param = oCmd.Parameters.Add("@OutID", SqlDbType.Int);
            param.Direction = System.Data.ParameterDirection.Output;

            try
            {
                oConn.Open();
                oCmd.ExecuteNonQuery();
                // Copies the returned key into ID. For example, if the procedure sets @OutID to
                // 57, ID becomes 57 for later calls. If @OutID comes back NULL, Convert.ToInt32
                // throws InvalidCastException and ID keeps its old value.
                this.ID = Convert.ToInt32(oCmd.Parameters["@OutID"].Value);
            }
            catch (Exception)
            {
                // A bare throw passes the same exception on with its stack trace. The finally
                // block still runs while it propagates, so the connection is released either way.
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

            // Always true when reached. Failure shows only as the rethrown exception, never as
            // false.
            return true;
        }
        /// <summary>
        /// Loads the header for the current ID, then reloads both child lists. Because ID is the
        /// only value sent, it has to be set before the call.
        /// </summary>
        public void Read(string pConn, string pUserID)
        {
            SqlConnection oConn = new System.Data.SqlClient.SqlConnection(pConn);
            SqlCommand oCmd = oConn.CreateCommand();

            oCmd.Parameters.Add("@ID", System.Data.SqlDbType.Int).Value = this.ID;
            
            oCmd.CommandText = "uspGetInvoiceHeaderV2";
            oCmd.CommandType = CommandType.StoredProcedure;

            try
            {
                oConn.Open();
                SqlDataReader reader = oCmd.ExecuteReader();
                // Columns are read by ordinal 0 to 29, so the procedure's column order must match
                // these assignments exactly. A type mismatch at any ordinal throws
                // InvalidCastException. If more than one row comes back, later rows overwrite
                // earlier ones. If none comes back, every property keeps its prior value.
                while (reader.Read())
                {
                    // A NULL column skips the assignment, so the property keeps whatever it held
                    // before Read rather than being reset to null or its default.
                    if (!reader.IsDBNull(0)) this.ID = reader.GetInt32(0);
                    if (!reader.IsDBNull(1)) this.BranchID = reader.GetInt32(1);
                    if (!reader.IsDBNull(2)) this.Type = reader.GetString(2);
                    if (!reader.IsDBNull(3)) this.Status = reader.GetString(3);
                    if (!reader.IsDBNull(4)) this.Ref = reader.GetString(4);
                    if (!reader.IsDBNull(5)) this.ClientRef = reader.GetString(5);
                    if (!reader.IsDBNull(6)) this.CaseID = reader.GetInt32(6);
                    if (!reader.IsDBNull(7)) this.BillingContactID = reader.GetString(7);
                    if (!reader.IsDBNull(8)) this.InvoiceDate = reader.GetDateTime(8);
                    if (!reader.IsDBNull(9)) this.InvoiceNumber = reader.GetInt32(9);
                    if (!reader.IsDBNull(10)) this.InvoiceFileName = reader.GetString(10);
                    if (!reader.IsDBNull(11)) this.PaymentTerms = reader.GetInt32(11);
                    if (!reader.IsDBNull(12)) this.VATNumber = reader.GetString(12);
                    if (!reader.IsDBNull(13)) this.QuotationValidDays = reader.GetInt32(13);
                    if (!reader.IsDBNull(14)) this.Notes = reader.GetString(14);
                    if (!reader.IsDBNull(15)) this.Flag = reader.GetBoolean(15);
                    if (!reader.IsDBNull(16)) this.ISOCurrencyCode = reader.GetString(16);
                    if (!reader.IsDBNull(17)) this.BaseISOCurrencyCode = reader.GetString(17);
                    if (!reader.IsDBNull(18)) this.AddedTime = reader.GetDateTime(18);
                    if (!reader.IsDBNull(19)) this.AddedUserID = reader.GetString(19);
                    if (!reader.IsDBNull(20)) this.Reconciled = reader.GetBoolean(20);
                    if (!reader.IsDBNull(21)) this.ReconciledTime = reader.GetDateTime(21);
                    if (!reader.IsDBNull(22)) this.ReconciledUser = reader.GetString(22);
                    if (!reader.IsDBNull(23)) this.Deleted = reader.GetBoolean(23);
                    if (!reader.IsDBNull(24)) this.DeletedReason = reader.GetString(24);
                    if (!reader.IsDBNull(25)) this.DeletedUserID = reader.GetString(25);
                    if (!reader.IsDBNull(26)) this.DeletedTime = reader.GetDateTime(26);
                    if (!reader.IsDBNull(27)) this.LockUser = reader.GetString(27);
                    if (!reader.IsDBNull(28)) this.LastUpdatedTime = reader.GetDateTime(28);
                    if (!reader.IsDBNull(29)) this.LastUpdatedUser = reader.GetString(29);
                }
                reader.Close();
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

            // The child lists are loaded after the header connection is closed, each over its own
            // connection. They always use this.ID, so when no header row matched, they are looked
            // up with the ID the caller set.
            this.InvoiceSections = GetInvoiceSections(pConn, this.ID);
            this.InvoicePayments = GetInvoicePayments(pConn, this.ID);
        }

        /// <summary>
        /// Builds the section list for a header. For each row it calls GetInvoiceDetails on the new
        /// section while this reader is still open, which works because that call opens a separate
        /// connection. A header with n sections therefore costs n + 1 procedure calls; for example,
        /// 3 sections make 4 calls.
        /// </summary>
        public List<InvoiceSection> GetInvoiceSections(string pConn, int pInvoiceHeaderID)
        {
            List<InvoiceSection> oList = new List<InvoiceSection>();

            SqlConnection oConn = new System.Data.SqlClient.SqlConnection(pConn);
            SqlCommand oCmd = oConn.CreateCommand();
            oCmd.Parameters.Add("@InvoiceHeaderID", System.Data.SqlDbType.Int).Value = pInvoiceHeaderID;
            oCmd.CommandText = "uspGetInvoiceSections";
            oCmd.CommandType = System.Data.CommandType.StoredProcedure;

            try
            {
                oConn.Open();
                SqlDataReader dataReader = oCmd.ExecuteReader();
                while (dataReader.Read())
                {
                    InvoiceSection oInvoiceSection = new InvoiceSection();

                    // Columns 0 to 5 must come back in this order. Since the section object is
                    // new, a NULL column leaves the property at its type default.
                    if (!dataReader.IsDBNull(0)) oInvoiceSection.ID = dataReader.GetInt32(0);
                    if (!dataReader.IsDBNull(1)) oInvoiceSection.InvoiceHeaderID = dataReader.GetInt32(1);
                    if (!dataReader.IsDBNull(2)) oInvoiceSection.Description = dataReader.GetString(2);
                    if (!dataReader.IsDBNull(3)) oInvoiceSection.Notes = dataReader.GetString(3);
                    if (!dataReader.IsDBNull(4)) oInvoiceSection.LastUpdatedTime = dataReader.GetDateTime(4);
                    if (!dataReader.IsDBNull(5)) oInvoiceSection.LastUpdatedUser = dataReader.GetString(5);

                    // Details are fetched with the ID just read. If column 0 was NULL, ID is still
                    // 0 and details are requested for section 0.
                    oInvoiceSection.InvoiceDetails = oInvoiceSection.GetInvoiceDetails(pConn, oInvoiceSection.ID);
                    
                    oList.Add(oInvoiceSection);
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

            // Returns an empty list, not null, when the header has no sections.
            return oList;
        }
        /// <summary>
        /// Reads every payment row for the given header into new InvoicePayment objects: a single
        /// procedure call with no further queries per row.
        /// </summary>
        public List<InvoicePayment> GetInvoicePayments(string pConn, int pInvoiceHeaderID)
        {
            List<InvoicePayment> oList = new List<InvoicePayment>();

            SqlConnection oConn = new System.Data.SqlClient.SqlConnection(pConn);
            SqlCommand oCmd = oConn.CreateCommand();
            oCmd.Parameters.Add("@InvoiceHeaderID", System.Data.SqlDbType.Int).Value = pInvoiceHeaderID;
            oCmd.CommandText = "uspGetInvoicePayments";
            oCmd.CommandType = System.Data.CommandType.StoredProcedure;

            try
            {
                oConn.Open();
                SqlDataReader dataReader = oCmd.ExecuteReader();
                while (dataReader.Read())
                {
                    InvoicePayment oInvoicePayment = new InvoicePayment();

                    if (!dataReader.IsDBNull(0)) oInvoicePayment.ID = dataReader.GetInt32(0);                    
                    if (!dataReader.IsDBNull(1)) oInvoicePayment.InvoiceHeaderID = dataReader.GetInt32(1);
                    if (!dataReader.IsDBNull(2)) oInvoicePayment.TransactionID = dataReader.GetInt32(2);
                    if (!dataReader.IsDBNull(3)) oInvoicePayment.PaymentDate = dataReader.GetDateTime(3);
                    // PaymentStatus and PaymentMethod are single chars, and Convert.ToChar accepts
                    // only a one-character string. For example, "A" gives 'A', while an empty or
                    // two-character value throws FormatException and aborts the whole payment
                    // load.
                    if (!dataReader.IsDBNull(4)) oInvoicePayment.PaymentStatus = Convert.ToChar(dataReader.GetString(4));
                    if (!dataReader.IsDBNull(5)) oInvoicePayment.PaymentMethod = Convert.ToChar(dataReader.GetString(5));
                    if (!dataReader.IsDBNull(6)) oInvoicePayment.PaymentRef = dataReader.GetString(6);
                    // The amounts are nullable decimals, so a NULL column leaves them null on the
                    // new object.
                    if (!dataReader.IsDBNull(7)) oInvoicePayment.ValueNet = dataReader.GetDecimal(7);
                    if (!dataReader.IsDBNull(8)) oInvoicePayment.ValueVAT = dataReader.GetDecimal(8);
                    if (!dataReader.IsDBNull(9)) oInvoicePayment.ValueGross = dataReader.GetDecimal(9);
                    if (!dataReader.IsDBNull(10)) oInvoicePayment.ISOCurrencyCode = dataReader.GetString(10);
                    if (!dataReader.IsDBNull(11)) oInvoicePayment.BaseISOCurrencyCode = dataReader.GetString(11);
                    if (!dataReader.IsDBNull(12)) oInvoicePayment.BaseCurrencyPaymentValue = dataReader.GetDecimal(12);
                    if (!dataReader.IsDBNull(13)) oInvoicePayment.BaseCurrencyValueNet = dataReader.GetDecimal(13);
                    if (!dataReader.IsDBNull(14)) oInvoicePayment.BaseCurrencyValueVAT = dataReader.GetDecimal(14);
                    if (!dataReader.IsDBNull(15)) oInvoicePayment.BaseCurrencyValueGross = dataReader.GetDecimal(15);
                    if (!dataReader.IsDBNull(16)) oInvoicePayment.LastUpdatedTime = dataReader.GetDateTime(16);
                    if (!dataReader.IsDBNull(17)) oInvoicePayment.LastUpdatedUser = dataReader.GetString(17);

                    oList.Add(oInvoicePayment);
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

            // Returns an empty list, not null, when the header has no payments.
            return oList;
        }

        /// <summary>
        /// Runs uspDeleteInvoiceHeader for the current ID and returns true unless it throws. The
        /// object's own properties, including Deleted and InvoiceSections, are not changed here.
        /// </summary>
        public bool Delete(string pConn)
        {
            SqlConnection oConn = new System.Data.SqlClient.SqlConnection(pConn);
            SqlCommand oCmd = oConn.CreateCommand();
            oCmd.Parameters.Add("@ID", System.Data.SqlDbType.Int).Value = this.ID;
            oCmd.CommandText = "uspDeleteInvoiceHeader";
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
        /// <summary>
        /// Sends only ID, Status and the user ID, so the status can be changed without resending
        /// the other header fields that AddUpdate writes. Nothing is read back.
        /// </summary>
        public bool UpdateStatus(string pConn, string pUserID)
        {
            SqlConnection oConn = new SqlConnection(pConn);
            SqlCommand oCmd = oConn.CreateCommand();
            oCmd.Parameters.Add("@ID", SqlDbType.Int).Value = this.ID;
            oCmd.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = this.Status;
            oCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = pUserID;
            oCmd.CommandText = "uspUpdateInvoiceStatus";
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
            // True is the only return value; any failure arrives as the rethrown exception.
            return true;
        }
        
    }
}
