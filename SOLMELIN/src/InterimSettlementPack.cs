/*
 * Holds one interim payment request and its response for a case, keyed by CaseID and PackID, and
 * moves it to and from SQL Server through three stored procedures. Update writes the scalar fields
 * first, then saves the claimed and offered loss lists through Utilities.UpdateLossDetails. Read
 * fills the fields from the retrieve procedure, then reloads both lists through
 * Utilities.ReadLossDetails. Delete sends only the two keys. Each method opens and closes its own
 * connection from the string it is given. Because the type is a struct, Read changes only the
 * variable it is called on, never a copy taken from a list or property.
 */
using System.Data.SqlClient;
using System;

namespace SOLMELIN
{

    public struct InterimSettlementPack
    {

        public int CaseID { get; set; }

        public int PackID { get; set; }

        public string ReasonsForInterimPaymentRequest { get; set; }

        public string ResponseToInterimPaymentRequest { get; set; }

        public DateTime DateOfRequest { get; set; }

        public Decimal ValueOfInterimRequest { get; set; }

        public string PaymentDecision { get; set; }

        public DateTime DateOfResponse { get; set; }

        public Decimal LossesOffered { get; set; }

        public decimal ValueOfInterimPaymentAgreed { get; set; }

        public decimal CRUDeductions { get; set; }

        public decimal LossesOfferedToDate { get; set; }

        public decimal NetValueOfOfferToDate { get; set; }

        public decimal TotalHeadsOfNetDamages { get; set; }

        public string CRUReference { get; set; }

        public string CRUComments { get; set; }

        /// <summary>
        /// Saved and loaded under the Interim_Claimed loss record type, apart from InterimOffer,
        /// which uses Interim_Offered.
        /// </summary>
        public System.Collections.Generic.List<LossDetails> InterimLosses { get; set; }

        public System.Collections.Generic.List<LossDetails> InterimOffer { get; set; }


        /// <summary>
        /// Returns 0 whenever it completes; any database error propagates as an exception. The
        /// header row is written and its connection closed before either loss list is saved, so a
        /// failure while saving a list leaves the header already stored.
        /// </summary>
        public int Update(string pConn, User pUser)
        {
            SqlConnection conn = new SqlConnection(pConn);

            SqlCommand cmd = conn.CreateCommand();
            cmd.CommandText = "uspAddCaseInterimSettlementPack";
            cmd.CommandType = System.Data.CommandType.StoredProcedure;

            cmd.Parameters.Add("@CaseID", System.Data.SqlDbType.Int).Value = this.CaseID;
            cmd.Parameters.Add("@PackID", System.Data.SqlDbType.Int).Value = this.PackID;
            // A null string is sent as DBNull so the column receives NULL; because the parameter
            // size is 500, a longer string is cut to 500 characters when sent.
            cmd.Parameters.Add("@ReasonsForInterimPaymentRequest", System.Data.SqlDbType.VarChar, 500).Value = (object)this.ReasonsForInterimPaymentRequest ?? DBNull.Value;
            cmd.Parameters.Add("@ResponseToInterimPaymentRequest", System.Data.SqlDbType.VarChar, 500).Value = (object)this.ResponseToInterimPaymentRequest ?? DBNull.Value;
            // A DateTime left at its default (1 January of year 1) is treated as unset and sent as
            // NULL; that default also lies below the earliest value the SQL datetime type can
            // hold, so passing it through would fail.
            if (this.DateOfRequest == new DateTime())
            {
                cmd.Parameters.Add("@DateOfRequest", System.Data.SqlDbType.DateTime).Value = DBNull.Value;
            }
            else
            {
                cmd.Parameters.Add("@DateOfRequest", System.Data.SqlDbType.DateTime).Value = this.DateOfRequest;
            }
            // Money amounts have no unset marker: an amount never assigned is 0 and is stored as
            // 0, not NULL.
            cmd.Parameters.Add("@ValueOfInterimRequest", System.Data.SqlDbType.Money).Value = this.ValueOfInterimRequest;
            cmd.Parameters.Add("@PaymentDecision", System.Data.SqlDbType.VarChar, 10).Value = (object)this.PaymentDecision ?? DBNull.Value;
            if (this.DateOfResponse == new DateTime())
            {
                cmd.Parameters.Add("@DateOfResponse", System.Data.SqlDbType.DateTime).Value = DBNull.Value;
            }
            else
            {
                cmd.Parameters.Add("@DateOfResponse", System.Data.SqlDbType.DateTime).Value = this.DateOfResponse;
            }
            cmd.Parameters.Add("@ValueOfInterimPaymentAgreed", System.Data.SqlDbType.Money).Value = this.ValueOfInterimPaymentAgreed;
            cmd.Parameters.Add("@CRUDeductions", System.Data.SqlDbType.Money).Value = this.CRUDeductions;
            cmd.Parameters.Add("@LossesOfferedToDate", System.Data.SqlDbType.Money).Value = this.LossesOfferedToDate;
            cmd.Parameters.Add("@NetValueOfOfferToDate", System.Data.SqlDbType.Money).Value = this.NetValueOfOfferToDate;
            cmd.Parameters.Add("@TotalHeadsOfNetDamages", System.Data.SqlDbType.Money).Value = this.TotalHeadsOfNetDamages;
            cmd.Parameters.Add("@CRUReference", System.Data.SqlDbType.VarChar, 20).Value = (object)this.CRUReference ?? DBNull.Value;
            cmd.Parameters.Add("@CRUComments", System.Data.SqlDbType.VarChar, 500).Value = (object)this.CRUComments ?? DBNull.Value;

          
            // The bare throw rethrows without altering the exception, and the finally block closes
            // the connection and disposes the command whether or not the call succeeded.
            try
            {
                conn.Open();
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

            // pUser must not be null, since its ID is read here; both lists are saved with the
            // same case and pack keys and differ only in the record type.
            Utilities.UpdateLossDetails(pConn, pUser.ID, this.CaseID, this.PackID, MyEnums.LossesRecType_Interim_Claimed, this.InterimLosses);
            Utilities.UpdateLossDetails(pConn, pUser.ID, this.CaseID, this.PackID, MyEnums.LossesRecType_Interim_Offered, this.InterimOffer);

            return 0;
        }

        /// <summary>
        /// Removes the stored pack identified by CaseID and PackID and returns 0; the fields and
        /// loss lists of this instance are left as they are.
        /// </summary>
        public int Delete(string pConn)
        {
            SqlConnection conn = new SqlConnection(pConn);

            SqlCommand cmd = conn.CreateCommand();
            cmd.CommandText = "uspDeleteCaseInterimSettlementPack";
            cmd.CommandType = System.Data.CommandType.StoredProcedure;

            cmd.Parameters.Add("@CaseID", System.Data.SqlDbType.Int).Value = this.CaseID;
            cmd.Parameters.Add("@PackID", System.Data.SqlDbType.Int).Value = this.PackID;


            try
            {
                conn.Open();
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

            return 0;
        }

        // Read into struct
        public bool Read(string pConn)
        {
            bool bReturn;

            bReturn = false;

            SqlConnection conn = new SqlConnection(pConn);

            SqlCommand cmd = conn.CreateCommand();
            cmd.CommandText = "uspRetrieveInterimSettlementPack";
            cmd.CommandType = System.Data.CommandType.StoredProcedure;

            cmd.Parameters.Add("@CaseID", System.Data.SqlDbType.Int).Value = this.CaseID;
            cmd.Parameters.Add("@PackID", System.Data.SqlDbType.Int).Value = this.PackID;

            try
            {
                conn.Open();
                SqlDataReader rdr = cmd.ExecuteReader();
                while (rdr.Read())
                {
                    bReturn = true;

                    if (rdr.IsDBNull(2) == false)
                    {
                       this.ReasonsForInterimPaymentRequest = rdr.GetString(2);
                    }

                    if (rdr.IsDBNull(3) == false)
                    {
                        this.ResponseToInterimPaymentRequest = rdr.GetString(3);
                    }

                    if (rdr.IsDBNull(4) == false)
                    {
                        this.DateOfRequest = rdr.GetDateTime(4);
                    }

                    if (rdr.IsDBNull(5) == false)
                    {
                        // GetSqlMoney expects a money column; its Value gives the decimal stored
                        // in the property.
                        this.ValueOfInterimRequest = rdr.GetSqlMoney(5).Value;
                    }

                    if (rdr.IsDBNull(6) == false)
                    {
                        this.PaymentDecision = rdr.GetString(6);
                    }

                    if (rdr.IsDBNull(7) == false)
                    {
                        this.DateOfResponse = rdr.GetDateTime(7);
                    }

                    if (rdr.IsDBNull(8) == false)
                    {
                        this.ValueOfInterimPaymentAgreed = rdr.GetSqlMoney(8).Value;
                    }

                    if (rdr.IsDBNull(9) == false)
                    {
                        this.CRUDeductions = rdr.GetSqlMoney(9).Value;
                    }

                    if (rdr.IsDBNull(10) == false)
                    {
                        this.LossesOfferedToDate = rdr.GetSqlMoney(10).Value;
                    }

                    if (rdr.IsDBNull(11) == false)
                    {
                        this.NetValueOfOfferToDate = rdr.GetSqlMoney(11).Value;
                    }

                    if (rdr.IsDBNull(12) == false)
                    {
                        this.TotalHeadsOfNetDamages = rdr.GetSqlMoney(12).Value;
                    }

                    if (rdr.IsDBNull(13) == false)
                    {
                        this.CRUReference = rdr.GetString(13);
                    }

                    if (rdr.IsDBNull(14) == false)
                    {
                        this.CRUComments = rdr.GetString(14);
                    }

                }
                rdr.Close();
            }
            catch (Exception e)
            {
                throw e;
            }
            finally
            {
                conn.Close();
                conn.Dispose();
                conn = null;
                cmd.Dispose();
                cmd = null;
            }

            // Both lists are replaced even when no header row was found, so they reflect whatever
            // the loss tables hold for these keys.
            this.InterimLosses = Utilities.ReadLossDetails(pConn, this.CaseID, this.PackID, MyEnums.LossesRecType_Interim_Claimed);
            this.InterimOffer = Utilities.ReadLossDetails(pConn, this.CaseID, this.PackID, MyEnums.LossesRecType_Interim_Offered);

            return bReturn;
        }
    }
}
