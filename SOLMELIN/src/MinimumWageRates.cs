/*
 * Loads minimum wage bands from uspGetMinimumWageRates into a list and looks up rates against that
 * list. Read must run first, because until then the list is null and GetMinimumWage throws
 * NullReferenceException. A lookup takes the first band, in the order the rows were returned,
 * whose effective date is not after the given date and that fits the apprentice flag or the age.
 * It returns 0 when no band fits.
 */
namespace SOLMELIN
{
    using System;
    using System.Data.SqlClient;
    using System.Data;
    using System.Collections.Generic;
    using System.Windows.Forms;

    public struct MinimumWageRates
    {
        #region Properties

        public List<MinimumWageRate> _MinimumWageRates;

        #endregion Properties

        #region Methods

        public void Read(string pConn)
        {
            SqlConnection conn = new SqlConnection(pConn);
            SqlCommand cmd = conn.CreateCommand();
            cmd.CommandText = "uspGetMinimumWageRates";
            cmd.CommandType = CommandType.StoredProcedure;
            // Each call builds a fresh list, so reading again replaces the bands rather than
            // adding to them.
            this._MinimumWageRates = new List<MinimumWageRate>();

            try
            {
                conn.Open();
                SqlDataReader reader = cmd.ExecuteReader();

                while (reader.Read())
                {
                    MinimumWageRate rate = new MinimumWageRate();
                    if (!reader.IsDBNull(1)) rate.EffectiveDate = reader.GetDateTime(1);
                    if (!reader.IsDBNull(2)) rate.AgeUpTo = Convert.ToInt32(reader.GetValue(2));
                    if (!reader.IsDBNull(3)) rate.PayRate = reader.GetSqlMoney(3).Value;
                    if (!reader.IsDBNull(4)) rate.Apprentice = reader.GetBoolean(4); else rate.Apprentice = false;
                    this._MinimumWageRates.Add(rate);
                }

                reader.Close();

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
        }

        /// <summary>
        /// Gets Minimum Wage for the specified date and Age.
        /// </summary>
        public decimal GetMinimumWage(DateTime pDate, decimal pAge, bool pApprentice)
        {
            decimal MinimumWage = 0M;
            // Example: two bands are already in effect and listed in this order, (AgeUpTo 20, rate
            // 8.60) then (AgeUpTo 99, rate 11.44). Age 19 gives 8.60. Age 20.5 fails 20.5 <= 20
            // and gives 11.44. For apprentices the age is ignored; for everyone else the band's
            // Apprentice flag is not checked, so only the age decides.
            foreach (MinimumWageRate MWR in _MinimumWageRates)
            {
                if (MWR.EffectiveDate <= pDate)
                {
                    if (pApprentice)
                    {
                        if (MWR.Apprentice)
                        {
                            MinimumWage = MWR.PayRate;
                            break;
                        }
                    }
                    else
                    {
                        if (pAge <= MWR.AgeUpTo)
                        {
                            MinimumWage = MWR.PayRate;
                            break;
                        }
                    }
                }
            }

            return MinimumWage;
        }

        #endregion Methods
    }
}
