/*
 * Looks up a fee for an amount and rate from fee rows stored per date range. The loaded rows are
 * kept in a list that the caller passes in and gets back. GetRVGFee picks the date range covering
 * the date, and loads rows for that range and rate from the database only when the list has none.
 * It then takes the first row whose limit reaches the amount, or the last row for that pair if
 * none does.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Linq;

namespace SOLMELIN
{
    public class RVGFee
    {
        public int ID { get; set; }
        public int DateRange { get; set; }
        public Decimal Limit { get; set; }
        public Decimal Rate { get; set; }
        public Decimal Fee { get; set; }



        public (List<RVGFee>, decimal) GetRVGFee(List<DateRange> pDateRanges, List<RVGFee> pRVGFeeCachedList, string pConn, decimal pAmount, decimal pRate, DateTime pDate)
        {
            decimal fee = 0;

            if (pRVGFeeCachedList == null) pRVGFeeCachedList = new List<RVGFee>();

            // Both range ends are inclusive. When no range of the RVG fee type covers pDate, 0 is
            // used as the range key.
            var DateRange = pDateRanges.Where(p => p.Type == MyEnums.Parm_DateRanges_RVGFees && p.StartDate <= pDate && p.EndDate >= pDate).FirstOrDefault()?.ID ?? 0;

            // Rows are cached only when the query returns some, so a range and rate with no rows
            // is queried again on every call.
            if (pRVGFeeCachedList.Where(r => r.DateRange == DateRange && r.Rate == pRate).Count() == 0)
            {
                var Conn = new SqlConnection(pConn);
                SqlCommand Cmd = Conn.CreateCommand();

                Cmd.CommandText = "uspGetRVGFeesForRate";
                Cmd.CommandType = CommandType.StoredProcedure;

                Cmd.Parameters.Add("@DateRange", SqlDbType.Int).Value = DateRange;
                Cmd.Parameters.Add("@Rate", SqlDbType.Decimal).Value = pRate;


                try
                {
                    Conn.Open();
                    SqlDataReader Reader = Cmd.ExecuteReader();

                    while (Reader.Read())
                    {
                        var tRVGFee = new RVGFee();

                        if (!Reader.IsDBNull(0)) { tRVGFee.ID = Reader.GetInt32(0); }
                        if (!Reader.IsDBNull(1)) { tRVGFee.DateRange = Reader.GetInt32(1); }
                        if (!Reader.IsDBNull(2)) { tRVGFee.Limit = Reader.GetDecimal(2); }
                        if (!Reader.IsDBNull(3)) { tRVGFee.Rate = Reader.GetDecimal(3); }
                        // Here fee tracks the last loaded row, and it is kept only if the lookup
                        // below finds no row with a positive ID.
                        if (!Reader.IsDBNull(4)) { tRVGFee.Fee = Reader.GetDecimal(4); fee = tRVGFee.Fee; }

                        pRVGFeeCachedList.Add(tRVGFee);
                    }

                    Reader.Close();
                }
                catch
                {
                    throw;
                }
                finally
                {
                    Conn.Close();
                    Conn.Dispose();
                    Conn = null;
                    Cmd.Dispose();
                    Cmd = null;

                }
            }

            // Example: rows loaded in the order limit 500 fee 49, then limit 1000 fee 88, give 49
            // for amount 300 and 88 for 700. Amount 5000 also gives 88, through the fallback to
            // the last row.
            var f = pRVGFeeCachedList.Where(r => r.DateRange == DateRange && r.Rate == pRate && r.Limit >= pAmount).FirstOrDefault() ?? pRVGFeeCachedList.LastOrDefault(r => r.DateRange == DateRange && r.Rate == pRate);
            if (f != null && f.ID > 0)
            {
                fee = f.Fee;
            }

            return (pRVGFeeCachedList, fee);
        }



    }
}
