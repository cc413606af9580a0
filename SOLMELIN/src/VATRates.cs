/*
 * Holds VAT rate name strings, their fixed positions, and current and previous rates, and fills
 * the rates from the uspGetVatRates stored procedure. LoadVATRates takes the first returned row as
 * the current standard and reduced rates and any later row as the previous ones. It then sets the
 * zero, exempt and EC rates to zero. Rates keep their prior values, which are 0 for a new
 * instance, until LoadVATRates is called.
 */
using System.Data.SqlClient;
using System.Data;
using DevExpress.XtraPivotGrid;
using NorteVo;

namespace SOLMELIN
{
    public class VATRates
    {
        /// <summary>
        /// One name string per rate kind; LoadVATRates does not read them.
        /// </summary>
        public const string VAT_Standard = "Standard";
        public const string VAT_Reduced = "Reduced";
        public const string VAT_Zero = "Zero";
        public const string VAT_Exempt = "Exempt";
        public const string VAT_EC = "EC Zero Rated";
        public const string VAT_StandardOld = "Previous Standard Rate";
        public const string VAT_ReducedOld = "Previous Reduced Rate";

        /// <summary>
        /// Positions 0 to 6 in the same order as the name constants, so VAT_EC_Index 4 pairs with
        /// VAT_EC.
        /// </summary>
        public const int VAT_Standard_Index = 0;
        public const int VAT_Reduced_Index = 1;
        public const int VAT_Zero_Index = 2;
        public const int VAT_Exempt_Index = 3;
        public const int VAT_EC_Index = 4;
        public const int VAT_StandardOld_Index = 5;
        public const int VAT_ReducedOld_Index = 6;

        /// <summary>
        /// Rates are decimal to match the reader's GetDecimal calls, which require a decimal-typed
        /// column.
        /// </summary>
        public decimal Standard { set; get; }
        public decimal Exempt { set; get; }
        public decimal Reduced { set; get; }
        public decimal Zero { set; get; }
        public decimal EC { set; get; }
        public decimal StandardOld { set; get; }
        public decimal ReducedOld { set; get; }

        public void LoadVATRates(string pConn)
        {
            SqlConnection myConnection = new SqlConnection(pConn);
            SqlCommand cmd = myConnection.CreateCommand();
            cmd.CommandText = "uspGetVatRates";
            cmd.CommandType = CommandType.StoredProcedure;
            try
            {
                // Row counter starting at 1: row 1 fills the current rates, and rows 2 and above
                // fill the previous ones.
                int i = 1;
                myConnection.Open();
                SqlDataReader myReader = cmd.ExecuteReader();
                while (myReader.Read())
                {
                    if (i == 1)
                    {
                        // Only columns 2 and 3 are read, as the standard and reduced rate; columns
                        // 0 and 1 are skipped. A NULL in either becomes zero.
                        if (!myReader.IsDBNull(2))
                        {
                            this.Standard = myReader.GetDecimal(2);
                        }
                        else
                        {
                            this.Standard = decimal.Zero;
                        }
                        if (!myReader.IsDBNull(3))
                        {
                            this.Reduced = myReader.GetDecimal(3);
                        }
                        else
                        {
                            this.Reduced = decimal.Zero;
                        }
                    }
                    else
                    {
                        // Each later row overwrites the one before, so with three rows the third
                        // row's rates end up in StandardOld and ReducedOld. With only one row,
                        // these two keep their prior values.
                        if (!myReader.IsDBNull(2))
                        {
                            this.StandardOld = myReader.GetDecimal(2);
                        }
                        else
                        {
                            this.StandardOld = decimal.Zero;
                        }
                        if (!myReader.IsDBNull(3))
                        {
                            this.ReducedOld = myReader.GetDecimal(3);
                        }
                        else
                        {
                            this.ReducedOld = decimal.Zero;
                        }
                    }
                    i++;
                }
                myReader.Close();
                // Set after the loop, so these three are zero even when the procedure returns no
                // rows; Standard and Reduced are left unchanged in that case.
                this.Zero = decimal.Zero;
                this.Exempt = decimal.Zero;
                this.EC = decimal.Zero;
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
                cmd.Dispose();
                cmd = null;
            }
        }
    }
}
