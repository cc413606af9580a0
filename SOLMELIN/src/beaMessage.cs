/*
 * Reads and writes one message record in SQL Server through stored procedures. Every method opens
 * its own connection from the given connection string and closes it in a finally block. AddUpdate
 * saves the header, takes the key the procedure returns, and then saves the recipients and
 * attachments against that key. Read and ReadByStatus rebuild messages from result sets, reading
 * columns by position. The Mark methods change the stored state and, when BillingID is positive,
 * rewrite a bracketed tag in the linked Billing narrative. Most methods act on the instance's ID,
 * so set it before calling them.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics.Contracts;
using System.Data;
using System.Data.SqlClient;
using System.Text;

namespace SOLMELIN
{
    /// <summary>
    /// Holds one message's columns as settable properties, plus its attachment and recipient lists.
    /// The same object is both the data carrier and its own data access, so callers set properties
    /// first and then call a method that sends them.
    /// </summary>
    public class beaMessage
    {
        public int ID { get; set; }
        public bool OutgoingMessage { get; set; }
        public int CaseID { get; set; }
        public string Status { get; set; }
        public string StatusMessage { get; set; }
        public string SenderID { get; set; }
        public string UserID { get; set; }
        /// <summary>
        /// default(DateTime) stands for "no time": AddUpdate sends it as NULL, and Read leaves it
        /// at default when the column is NULL.
        /// </summary>
        public DateTime MessageTime { get; set; }
        public DateTime SendDateTime { get; set; }
        public bool SaveToDrafts { get; set; }
        public string MessageType { get; set; }
        public string Subject { get; set; }
        public string OurRef { get; set; }
        public string YourRef { get; set; }
        public string MessageBody { get; set; }
        public bool Urgent { get; set; }
        /// <summary>
        /// Three states: null is written as a database NULL, distinct from false.
        /// </summary>
        public bool? EEBRequired { get; set; }
        public bool Is_EEB { get; set; }
        public string EEBID { get; set; }
        public bool? EEBAccept { get; set; }
        public string EEBRejectCode { get; set; }
        public string EEBRejectReason { get; set; }
        public bool xj { get; set; }
        public string beAMessageID { get; set; }
        public string DeliveryConfirmation { get; set; }
        /// <summary>
        /// Zero means no linked billing record. AddUpdate sends 0 as NULL, and the Mark methods
        /// touch billing only when this is greater than 0.
        /// </summary>
        public int BillingID { get; set; }
        public int RetryCount { get; set; }
        /// <summary>
        /// Filled by TryLock from the procedure's output parameter, and sent back by AddUpdate.
        /// </summary>
        public string LockUser { get; set; }
        public DateTime LastUpdatedTime { get; set; }
        public string LastUpdatedUser { get; set; }
        /// <summary>
        /// AddUpdate skips a null list. Read replaces it with a new list on every call, even when
        /// there are no attachment rows.
        /// </summary>
        public List<beAMessageAttachment> Attachments { get; set; }
        public List<beAMessageRecipient> Recipients { get; set; }
        /// <summary>
        /// Zero means no original message and is sent as NULL by AddUpdate.
        /// </summary>
        public int OriginalID { get; set; }

        public bool AddUpdate(string pConn, string pUserID)
        {
            SqlConnection c = new SqlConnection(pConn);
            SqlCommand cmd = c.CreateCommand();
            cmd.CommandType = CommandType.StoredProcedure;
            cmd.CommandText = "uspUpdatebeaMessage";

            cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            cmd.Parameters.Add("@OutgoingMessage", SqlDbType.Bit).Value = OutgoingMessage;
            cmd.Parameters.Add("@CaseID", SqlDbType.Int).Value = CaseID;
            cmd.Parameters.Add("@Status", SqlDbType.NVarChar,10).Value = Status;
            cmd.Parameters.Add("@StatusMessage", SqlDbType.NVarChar,500).Value = StatusMessage;
            cmd.Parameters.Add("@SenderID", SqlDbType.NVarChar,100).Value = SenderID;
            // default(DateTime) is year 1; it is sent as NULL rather than as a date, and SQL
            // datetime cannot hold it (its range begins in 1753).
            if(MessageTime == default(DateTime))cmd.Parameters.Add("@MessageTime", SqlDbType.DateTime).Value = DBNull.Value;
            else cmd.Parameters.Add("@MessageTime", SqlDbType.DateTime).Value = MessageTime;
            // Same rule as MessageTime: an unset send time goes to the database as NULL.
            if(SendDateTime == default(DateTime))cmd.Parameters.Add("@SendDateTime", SqlDbType.DateTime).Value = DBNull.Value;
            else cmd.Parameters.Add("@SendDateTime", SqlDbType.DateTime).Value = SendDateTime;
            cmd.Parameters.Add("@SaveToDrafts", SqlDbType.Bit).Value = SaveToDrafts;
            cmd.Parameters.Add("@MessageType", SqlDbType.NVarChar,50).Value = MessageType;
            cmd.Parameters.Add("@Subject", SqlDbType.NVarChar,255).Value = Subject;
            cmd.Parameters.Add("@OurRef", SqlDbType.NVarChar,150).Value = OurRef;
            cmd.Parameters.Add("@YourRef", SqlDbType.NVarChar,150).Value = YourRef;
            // Size -1 declares nvarchar(max), so the body has no length cap at the parameter.
            cmd.Parameters.Add("@MessageBody", SqlDbType.NVarChar,-1).Value = MessageBody;
            cmd.Parameters.Add("@Urgent", SqlDbType.Bit).Value = Urgent;
            // A nullable bool with no value becomes DBNull; otherwise the bool itself is sent.
            if (EEBRequired == null) cmd.Parameters.Add("@EEBRequired", SqlDbType.Bit).Value = DBNull.Value;
            else cmd.Parameters.Add("@EEBRequired", SqlDbType.Bit).Value = EEBRequired;
            cmd.Parameters.Add("@Is_EEB", SqlDbType.Bit).Value = Is_EEB;
            cmd.Parameters.Add("@EEBID", SqlDbType.NVarChar,100).Value = EEBID;
            if (EEBAccept == null) cmd.Parameters.Add("@EEBAccept", SqlDbType.Bit).Value = DBNull.Value;
            else cmd.Parameters.Add("@EEBAccept", SqlDbType.Bit).Value = EEBAccept;
            cmd.Parameters.Add("@EEBRejectCode", SqlDbType.NVarChar,10).Value = EEBRejectCode;
            cmd.Parameters.Add("@EEBRejectReason", SqlDbType.NVarChar,255).Value = EEBRejectReason;
            cmd.Parameters.Add("@xj", SqlDbType.Bit).Value = xj;
            cmd.Parameters.Add("@beAMessageID", SqlDbType.NVarChar,20).Value = beAMessageID;
            // Unlike the other strings, a null, empty or whitespace-only confirmation is
            // normalised to NULL instead of being passed through.
            if (string.IsNullOrWhiteSpace(DeliveryConfirmation)) cmd.Parameters.Add("@DeliveryConfirmation", SqlDbType.NVarChar,-1).Value = DBNull.Value;
            else cmd.Parameters.Add("@DeliveryConfirmation", SqlDbType.NVarChar,-1).Value = DeliveryConfirmation;
            // BillingID 0 is sent as NULL. UpdateBillingID, by contrast, sends 0 as 0.
            if(BillingID == 0)cmd.Parameters.Add("@BillingID", SqlDbType.Int).Value = DBNull.Value;
            else cmd.Parameters.Add("@BillingID", SqlDbType.Int).Value = BillingID;
            cmd.Parameters.Add("@RetryCount", SqlDbType.Int).Value = RetryCount;
            cmd.Parameters.Add("@LockUser", SqlDbType.NVarChar,50).Value = LockUser;
            // @UserID comes from the pUserID argument, not from the UserID property, which this
            // method never sends.
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar,50).Value = pUserID;
            if (OriginalID == 0) cmd.Parameters.Add("@OriginalID", SqlDbType.Int).Value = DBNull.Value;
            else cmd.Parameters.Add("@OriginalID", SqlDbType.Int).Value = OriginalID;

            // The procedure reports the row's key here; it is read back after execution.
            SqlParameter p = cmd.Parameters.Add("@OutID", SqlDbType.Int);
            p.Direction = ParameterDirection.Output;

            try
            {
                c.Open();
                cmd.ExecuteNonQuery();
                // ID is overwritten before the child loops below use this.ID. For example, a new
                // message returned as 57 gives each recipient and attachment MessageID 57.
                ID = Convert.ToInt32(cmd.Parameters["@OutID"].Value);
                
            }
            catch (Exception)
            {

                // A bare throw keeps the original stack trace, and the finally block still
                // releases the connection and command.
                throw;
            }
            finally
            {
                // Runs on both success and failure, so no connection stays open whatever the
                // procedure does.
                c.Close();
                c.Dispose();
                c = null;
                cmd.Dispose();
                cmd = null;
            }

            // Children are saved after the header connection has closed, outside the try block. A
            // failure here surfaces after the header is already stored. Each recipient's AddUpdate
            // is given this.ID.
            if (Recipients != null)
            {
                foreach (SOLMELIN.beAMessageRecipient rec in Recipients)
                {
                    rec.AddUpdate(pConn, this.ID);
                }
            }
            // Attachments follow the same pattern as recipients, saved one by one with the message
            // key.
            if (Attachments != null)
            {
                foreach (var att in Attachments)
                {
                    att.AddUpdate(pConn, this.ID);
                }
            }
            

            // Returns true on every non-throwing path; callers learn of failure only through
            // exceptions.
            return true;
        }

        /// <summary>
        /// Loads the message with the current ID from uspGetbeaMessage. It expects three result
        /// sets in a fixed order: the header row, then the attachment rows, then the recipient
        /// rows.
        /// </summary>
        public void Read(string pConn)
        {
            SqlConnection c = new SqlConnection(pConn);
            SqlCommand cmd = c.CreateCommand();
            cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            cmd.CommandText = "uspGetbeaMessage";
            cmd.CommandType = CommandType.StoredProcedure;

            try
            {
                c.Open();
                SqlDataReader reader = cmd.ExecuteReader();
                // Every scalar property except ID is reset before reading. A NULL column or a
                // missing row then yields defaults rather than values left over from an earlier
                // load. If no row comes back, ID keeps the requested value.
                OutgoingMessage = false;
                CaseID = 0;
                Status = null;
                StatusMessage = null;
                SenderID = null;
                UserID = null;
                MessageTime = default(DateTime);
                SendDateTime = default(DateTime);
                SaveToDrafts = false;
                MessageType = null;
                Subject = null;
                OurRef = null;
                YourRef = null;
                MessageBody = null;
                Urgent = false;
                EEBRequired = default(Nullable<Boolean>);
                Is_EEB = false;
                EEBID = null;
                EEBAccept = default(Nullable<Boolean>);
                EEBRejectCode = null;
                EEBRejectReason = null;
                xj = false;
                beAMessageID = null;
                DeliveryConfirmation = null;
                BillingID = 0;
                RetryCount = 0;
                LockUser = null;
                LastUpdatedTime = default(DateTime);
                LastUpdatedUser = null;
                OriginalID = 0;

                // Columns are read by ordinal 0 to 30, so the procedure's select order must match
                // these indexes. If several rows are returned, the last one's values win.
                while (reader.Read())
                {
                    if (!reader.IsDBNull(0)) ID = reader.GetInt32(0);
                    if (!reader.IsDBNull(1)) OutgoingMessage = reader.GetBoolean(1);
                    if (!reader.IsDBNull(2)) CaseID = reader.GetInt32(2);
                    if (!reader.IsDBNull(3)) Status = reader.GetString(3);
                    if (!reader.IsDBNull(4)) StatusMessage = reader.GetString(4);
                    if (!reader.IsDBNull(5)) SenderID = reader.GetString(5);
                    if (!reader.IsDBNull(6)) UserID = reader.GetString(6);
                    if (!reader.IsDBNull(7)) MessageTime = reader.GetDateTime(7);
                    if (!reader.IsDBNull(8)) SendDateTime = reader.GetDateTime(8);
                    if (!reader.IsDBNull(9)) SaveToDrafts = reader.GetBoolean(9);
                    if (!reader.IsDBNull(10)) MessageType = reader.GetString(10);
                    if (!reader.IsDBNull(11)) Subject = reader.GetString(11);
                    if (!reader.IsDBNull(12)) OurRef = reader.GetString(12);
                    if (!reader.IsDBNull(13)) YourRef = reader.GetString(13);
                    if (!reader.IsDBNull(14)) MessageBody = reader.GetString(14);
                    if (!reader.IsDBNull(15)) Urgent = reader.GetBoolean(15);
                    if (!reader.IsDBNull(16)) EEBRequired = reader.GetBoolean(16);
                    if (!reader.IsDBNull(17)) Is_EEB = reader.GetBoolean(17);
                    if (!reader.IsDBNull(18)) EEBID = reader.GetString(18);
                    if (!reader.IsDBNull(19)) EEBAccept = reader.GetBoolean(19);
                    if (!reader.IsDBNull(20)) EEBRejectCode = reader.GetString(20);
                    if (!reader.IsDBNull(21)) EEBRejectReason = reader.GetString(21);
                    if (!reader.IsDBNull(22)) xj = reader.GetBoolean(22);
                    if (!reader.IsDBNull(23)) beAMessageID = reader.GetString(23);
                    if (!reader.IsDBNull(24)) DeliveryConfirmation = reader.GetString(24);
                    if (!reader.IsDBNull(25)) BillingID = reader.GetInt32(25);
                    if (!reader.IsDBNull(26)) RetryCount = reader.GetInt32(26);
                    if (!reader.IsDBNull(27)) LockUser = reader.GetString(27);
                    if (!reader.IsDBNull(28)) LastUpdatedTime = reader.GetDateTime(28);
                    if (!reader.IsDBNull(29)) LastUpdatedUser = reader.GetString(29);
                    if (!reader.IsDBNull(30)) OriginalID = reader.GetInt32(30);
                }
                // Moves to the second result set; the attachment loop below depends on this step.
                reader.NextResult();
                // listing attachments
                Attachments = new List<beAMessageAttachment>();
                while (reader.Read())
                {
                    // Each row becomes a new attachment object whose fields are set only for
                    // non-NULL columns, so a NULL ID stays 0.
                    SOLMELIN.beAMessageAttachment messAttachment = new SOLMELIN.beAMessageAttachment();

                    if (!reader.IsDBNull(0))
                    {
                        messAttachment.ID = reader.GetInt32(0);
                    }
                    if (!reader.IsDBNull(1))
                    {
                        messAttachment.MessageID = reader.GetInt32(1);
                    }
                    if (!reader.IsDBNull(2))
                    {
                        messAttachment.AttachmentType = reader.GetString(2);
                    }
                    if (!reader.IsDBNull(3))
                    {
                        messAttachment.AttachmentFileName = reader.GetString(3);
                    }
                    Attachments.Add(messAttachment);
                }
                // Moves to the third result set. Swapping the order of the two child sets in the
                // procedure would fill the wrong types from the wrong columns.
                reader.NextResult();
                // listing recipients
                Recipients = new List<beAMessageRecipient>();
                while (reader.Read())
                {
                    // Recipient rows map ordinals 0 to 4 to ID, MessageID, RecipientName,
                    // RecipientID and RecipientType.
                    SOLMELIN.beAMessageRecipient messRec = new SOLMELIN.beAMessageRecipient();

                    if (!reader.IsDBNull(0))
                    {
                        messRec.ID = reader.GetInt32(0);
                    }
                    if (!reader.IsDBNull(1))
                    {
                        messRec.MessageID = reader.GetInt32(1);
                    }
                    if (!reader.IsDBNull(2))
                    {
                        messRec.RecipientName = reader.GetString(2);
                    }
                    if (!reader.IsDBNull(3))
                    {
                        messRec.RecipientID = reader.GetString(3);
                    }
                    if (!reader.IsDBNull(4))
                    {
                        messRec.RecipientType = reader.GetString(4);
                    }
                    Recipients.Add(messRec);
                }
                // The reader is closed before the finally block closes its connection.
                reader.Close();
            }
            catch (Exception)
            {

                throw;
            }
            finally
            {
                c.Close();
                c.Dispose();
                c = null;
                cmd.Dispose();
                cmd = null;
            }            
        }

        /// <summary>
        /// Uses no state from the instance it is called on and returns newly built messages whose
        /// Status equals pStatus in the procedure's filter. Headers come from one query; each
        /// message's children are then loaded by separate calls.
        /// </summary>
        public List<beaMessage> ReadByStatus(string pConn, string pStatus)
        {
            List<beaMessage> MessColl = new List<beaMessage>();
            SqlConnection c = new SqlConnection(pConn);
            SqlCommand cmd = c.CreateCommand();

            cmd.Parameters.Add("@Status", SqlDbType.NVarChar,10).Value = pStatus;
            cmd.CommandText = "uspGetbeaMessageByStatus";
            cmd.CommandType = CommandType.StoredProcedure;

            try
            {
                c.Open();
                SqlDataReader reader = cmd.ExecuteReader();
                // Uses the same 0 to 30 column mapping as Read, so both must change together if
                // the procedure's columns change. Properties start at their type defaults because
                // each row gets a fresh object.
                while (reader.Read())
            {
                    beaMessage m = new beaMessage();

                    if (!reader.IsDBNull(0)) m.ID = reader.GetInt32(0);
                    if (!reader.IsDBNull(1)) m.OutgoingMessage = reader.GetBoolean(1);
                    if (!reader.IsDBNull(2)) m.CaseID = reader.GetInt32(2);
                    if (!reader.IsDBNull(3)) m.Status = reader.GetString(3);
                    if (!reader.IsDBNull(4)) m.StatusMessage = reader.GetString(4);
                    if (!reader.IsDBNull(5)) m.SenderID = reader.GetString(5);
                    if (!reader.IsDBNull(6)) m.UserID = reader.GetString(6);
                    if (!reader.IsDBNull(7)) m.MessageTime = reader.GetDateTime(7);
                    if (!reader.IsDBNull(8)) m.SendDateTime = reader.GetDateTime(8);
                    if (!reader.IsDBNull(9)) m.SaveToDrafts = reader.GetBoolean(9);
                    if (!reader.IsDBNull(10)) m.MessageType = reader.GetString(10);
                    if (!reader.IsDBNull(11)) m.Subject = reader.GetString(11);
                    if (!reader.IsDBNull(12)) m.OurRef = reader.GetString(12);
                    if (!reader.IsDBNull(13)) m.YourRef = reader.GetString(13);
                    if (!reader.IsDBNull(14)) m.MessageBody = reader.GetString(14);
                    if (!reader.IsDBNull(15)) m.Urgent = reader.GetBoolean(15);
                    if (!reader.IsDBNull(16)) m.EEBRequired = reader.GetBoolean(16);
                    if (!reader.IsDBNull(17)) m.Is_EEB = reader.GetBoolean(17);
                    if (!reader.IsDBNull(18)) m.EEBID = reader.GetString(18);
                    if (!reader.IsDBNull(19)) m.EEBAccept = reader.GetBoolean(19);
                    if (!reader.IsDBNull(20)) m.EEBRejectCode = reader.GetString(20);
                    if (!reader.IsDBNull(21)) m.EEBRejectReason = reader.GetString(21);
                    if (!reader.IsDBNull(22)) m.xj = reader.GetBoolean(22);
                    if (!reader.IsDBNull(23)) m.beAMessageID = reader.GetString(23);
                    if (!reader.IsDBNull(24)) m.DeliveryConfirmation = reader.GetString(24);
                    if (!reader.IsDBNull(25)) m.BillingID = reader.GetInt32(25);
                    if (!reader.IsDBNull(26)) m.RetryCount = reader.GetInt32(26);
                    if (!reader.IsDBNull(27)) m.LockUser = reader.GetString(27);
                    if (!reader.IsDBNull(28)) m.LastUpdatedTime = reader.GetDateTime(28);
                    if (!reader.IsDBNull(29)) m.LastUpdatedUser = reader.GetString(29);
                    if (!reader.IsDBNull(30)) m.OriginalID = reader.GetInt32(30);
                    MessColl.Add(m);
            }
                reader.Close();
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                c.Close();
                c.Dispose();
                c = null;
                cmd.Dispose();
                cmd = null;
            }

            // Children are fetched only after the header reader and connection are closed. For
            // three matching messages, this makes three attachment and three recipient
            // ReadByMessageID calls.
            foreach (SOLMELIN.beaMessage r in MessColl)
            {
                SOLMELIN.beAMessageAttachment a = new SOLMELIN.beAMessageAttachment();
                r.Attachments = a.ReadByMessageID(pConn, r.ID);
                SOLMELIN.beAMessageRecipient s = new SOLMELIN.beAMessageRecipient();
                r.Recipients = s.ReadByMessageID(pConn, r.ID);
            }

            return MessColl;
        }

        /// <summary>
        /// Removes the message identified by the current ID through uspDeletebeaMessage. Recipients
        /// and attachments are not touched here in code, and the method returns true unless an
        /// exception is thrown.
        /// </summary>
        public bool Delete(string pConn)
        {
            SqlConnection c = new SqlConnection(pConn);
            SqlCommand cmd = c.CreateCommand();
            cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            cmd.CommandText = "uspDeletebeaMessage";
            cmd.CommandType = CommandType.StoredProcedure;

            try
            {
                c.Open();
                cmd.ExecuteNonQuery();
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                c.Close();
                c.Dispose();
                c = null;
                cmd.Dispose();
                cmd = null;
            }

            return true;
        }

        /// <summary>
        /// Calls uspMarkbeaMessageAsSent with the given pbeAMessageID without storing it in the
        /// beAMessageID property. It then retags the linked billing narrative.
        /// </summary>
        public bool MarkAsSending(string pConn, string pUserID, string pbeAMessageID, int pMinutesPerUnit)
        {
            SqlConnection c = new SqlConnection(pConn);
            SqlCommand cmd = c.CreateCommand();
            cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar,50).Value = pUserID;
            cmd.Parameters.Add("@beAMessageID", SqlDbType.NVarChar,20).Value = pbeAMessageID;
            cmd.CommandText = "uspMarkbeaMessageAsSent";
            cmd.CommandType = CommandType.StoredProcedure;
            try
            {
                c.Open();
                cmd.ExecuteNonQuery();
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                c.Close();
                c.Dispose();
                c = null;
                cmd.Dispose();
                cmd = null;
            }
            
            //-- ADD BILLING AMEND WHICH CONFIRMS THAT THE MESSAGE HAS BEEN SENT SUCCESSFULLY
            if (this.BillingID > 0)
            {
                SOLMELIN.Billing B = new Billing();
                B.ID = this.BillingID;
                B.Read(pConn, pUserID);
                // Both the outbox tag and the failed tag become the confirming tag. For example,
                // "[IN OUTBOX] Letter" and "[SEND FAILED] Letter" both become "[CONFIRMING]
                // Letter". The trailing space is part of each match, so a tag without it is left
                // alone.
                B.Narrative = B.Narrative.Replace("[IN OUTBOX] ", "[CONFIRMING] ").Replace("[SEND FAILED] ", "[CONFIRMING] ");
                // pMinutesPerUnit is passed through unchanged to Billing.AddUpdate.
                B.AddUpdate(pConn, pUserID, 0, pMinutesPerUnit);
            }
            return true;

        }

        /// <summary>
        /// Sends the current DeliveryConfirmation property as it stands, so set it before calling.
        /// It is not blank-to-NULL normalised as in AddUpdate.
        /// </summary>
        public bool MarkAsConfirmed(string pConn, string pUserID, int pMinutesPerUnit)
        {
            SqlConnection c = new SqlConnection(pConn);
            SqlCommand cmd = c.CreateCommand();
            cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            cmd.Parameters.Add("@DeliveryConfirmation", SqlDbType.NVarChar,-1).Value = DeliveryConfirmation;
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar,50).Value = pUserID;
            cmd.CommandText = "uspMarkbeaMessageAsConfirmed";
            cmd.CommandType = CommandType.StoredProcedure;
            try
            {
                c.Open();
                cmd.ExecuteNonQuery();
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                c.Close();
                c.Dispose();
                c = null;
                cmd.Dispose();
                cmd = null;
            }

            //-- ADD BILLING AMEND WHICH CONFIRMS THAT THE MESSAGE HAS BEEN SENT SUCCESSFULLY
            if (this.BillingID > 0)
            {
                SOLMELIN.Billing B = new Billing();
                B.ID = this.BillingID;
                B.Read(pConn, pUserID);
                // The narrative is only cleaned when the billing record has a positive CaseID.
                // Otherwise the billing record is read but not saved.
                if (B.CaseID > 0)
                {
                    // Removes the confirming tag entirely: "[CONFIRMING] Letter" becomes "Letter".
                    B.Narrative = B.Narrative.Replace("[CONFIRMING] ", "");
                    B.AddUpdate(pConn, pUserID, 0, pMinutesPerUnit);
                }
            }
            return true;

        }

        /// <summary>
        /// Sends the instance's StatusMessage and RetryCount, so the caller sets both before
        /// calling. It then tags the billing narrative as failed.
        /// </summary>
        public bool MarkAsFailed(string pConn, string pUserID, int pMinutesPerUnit)
        {
            SqlConnection c = new SqlConnection(pConn);
            SqlCommand cmd = c.CreateCommand();
            cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            cmd.Parameters.Add("@StatusMessage", SqlDbType.NVarChar,500).Value = StatusMessage;
            cmd.Parameters.Add("@RetryCount", SqlDbType.Int).Value = RetryCount;
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar,50).Value = pUserID;
            cmd.CommandText = "uspMarkbeaMessageAsFailed";
            cmd.CommandType = CommandType.StoredProcedure;
            try
            {
                c.Open();
                cmd.ExecuteNonQuery();
            }
            catch (Exception)
            {
                throw;
            }
            finally
            {
                c.Close();
                c.Dispose();
                c = null;
                cmd.Dispose();
                cmd = null;
            }

            //-- ADD BILLING AMEND SHOWING FAILURE
            if (this.BillingID > 0)
            {
                SOLMELIN.Billing B = new Billing();
                B.ID = this.BillingID;
                B.Read(pConn, pUserID);
                // Only the outbox tag is replaced. A narrative already showing "[CONFIRMING] " is
                // saved with that tag unchanged.
                B.Narrative = B.Narrative.Replace("[IN OUTBOX] ", "[SEND FAILED] ");
                B.AddUpdate(pConn, pUserID, 0, pMinutesPerUnit);
            }

            return true;
        }

        /// <summary>
        /// Stores any status string the caller passes. The billing narrative is retagged as
        /// cancelled whatever pStatus is, whenever BillingID is positive.
        /// </summary>
        public bool MarkAsStatus(string pConn, string pStatus, string pUserID, int pMinutesPerUnit)
        {
            SqlConnection c = new SqlConnection(pConn);
            SqlCommand cmd = c.CreateCommand();
            cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            cmd.Parameters.Add("@Status", SqlDbType.NVarChar,10).Value = pStatus;
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar,50).Value = pUserID;
            cmd.CommandText = "uspMarkbeaMessageStatus";
            cmd.CommandType = CommandType.StoredProcedure;
            try
            {
                c.Open();
        cmd.ExecuteNonQuery();
            }
            catch(Exception)
            {
                throw;
            }
            finally
            {
                c.Close();
                c.Dispose();
                c = null;
                cmd.Dispose();
                cmd = null;
            }
            //-- ADD BILLING AMEND SHOWING CANCELLATION
            if (this.BillingID > 0)
            {
                SOLMELIN.Billing B = new Billing();
                B.ID = this.BillingID;
                B.Read(pConn, pUserID);
                // Example: "[IN OUTBOX] Letter" becomes "[SEND CANCELLED] Letter"; other tags are
                // left as they are.
                B.Narrative = B.Narrative.Replace("[IN OUTBOX] ", "[SEND CANCELLED] ");
                B.AddUpdate(pConn, pUserID, 0, pMinutesPerUnit);
            }

            return true;
        }

        /// <summary>
        /// Writes only the current BillingID for this message ID. A BillingID of 0 is sent as the
        /// integer 0, not as NULL.
        /// </summary>
        public bool UpdateBillingID(string pConn, string pUserID)
        {
            SqlConnection c = new SqlConnection(pConn);
            SqlCommand cmd = c.CreateCommand();
            cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
            cmd.Parameters.Add("@BillingID", SqlDbType.Int).Value = BillingID;
            cmd.Parameters.Add("@UserID", SqlDbType.NVarChar,50).Value = pUserID;
            cmd.CommandText = "uspUpdatebeaMessageWithBillingID";
            cmd.CommandType = CommandType.StoredProcedure;
            try
            {
            c.Open();
            cmd.ExecuteNonQuery();
        }
            catch(Exception)
            {
                throw;
            }
            finally
            {
                c.Close();
                c.Dispose();
                c = null;
                cmd.Dispose();
                cmd = null;
            }

            return true;
        }

        public int TryLock(string pConn, string pUserID)
        {
          int PositionInQueue = -1;

          SqlConnection c = new SqlConnection(pConn);
          SqlCommand cmd = c.CreateCommand();
          cmd.CommandText = "uspLockbeaMessage";
          cmd.CommandType = CommandType.StoredProcedure;
          cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID;
          // No size is given, so SqlClient infers the parameter length from the supplied string.
          cmd.Parameters.Add("@UserID", SqlDbType.NVarChar).Value = pUserID;

          SqlParameter prmOut = cmd.Parameters.Add("@LockUser", SqlDbType.NVarChar,50);
          prmOut.Direction = ParameterDirection.Output;
          prmOut = cmd.Parameters.Add("@Status", SqlDbType.NVarChar,10);
          prmOut.Direction = ParameterDirection.Output;
          prmOut = cmd.Parameters.Add("@ReturnValue", SqlDbType.Int);
          prmOut.Direction = ParameterDirection.Output;


          try
          {

            c.Open();
            cmd.ExecuteNonQuery();
            // Convert.ToString turns a NULL output into an empty string, so LockUser becomes ""
            // rather than null when no user is reported.
            LockUser = Convert.ToString(cmd.Parameters["@LockUser"].Value);
            Status = Convert.ToString(cmd.Parameters["@Status"].Value);
            // The returned number comes straight from the procedure's @ReturnValue output
            // parameter, not from the command's return code.
            PositionInQueue = Convert.ToInt32(cmd.Parameters["@ReturnValue"].Value);
          }
          catch
          {
            PositionInQueue = -1;
            throw;
          }
          finally
          {
            c.Close();
            c.Dispose(); c = null;
            cmd.Dispose(); cmd = null;
          }

          return PositionInQueue;
        }

        /// <summary>
        /// Clears the lock for the current ID. It returns ExecuteNonQuery's row count, for example
        /// 1 when one row was updated, or -1 if the procedure turns row counting off.
        /// </summary>
        public int UnLock(string pConn)
        {
          int result = -1;

          SqlConnection c = new SqlConnection(pConn);
          SqlCommand cmd = c.CreateCommand();
          cmd.CommandText = "uspUnlockbeAMessage";
          cmd.CommandType = CommandType.StoredProcedure;
          cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID;

          try
          {
            c.Open();
            // The count covers rows changed by the statements in uspUnlockbeAMessage, so its value
            // depends on how the procedure is written.
            result = cmd.ExecuteNonQuery();
          }
          catch
          {
            result = -1;
            throw; //-- some other error
          }
          finally
          {
            c.Close();
            c.Dispose(); c = null;
            cmd.Dispose(); cmd = null;
          }

          return result;
        }


      }
}
