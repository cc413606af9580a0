/*
 * Saves an exchange rate, meaning a rate from a base currency to another currency on an effective
 * date. It passes the object's properties, and the caller's user id, to a stored procedure over a
 * new connection built from the given connection string.
 */
using System;
using System.Data;
using System.Data.SqlClient;

namespace SOLMELIN
{
    public class ExchangeRate
    {
        public int ID { get; set; }
        public string BaseISOCurrencyCode { get; set; }
        public string ISOCurrencyCode { get; set; }
        public DateTime EffectiveDate { get; set; }
        public Decimal Rate { get; set; }
        public DateTime LastUpdatedTime { get; set; }
        public string LastUpdatedUser { get; set; }

		public void AddUpdate(string pConn, string pUserId)
		{
			// Save the current ExchangeRate.
			SqlConnection Conn = new SqlConnection(pConn);
			SqlCommand sqlCommand = Conn.CreateCommand();
			sqlCommand.CommandType = CommandType.StoredProcedure;

			sqlCommand.CommandText = "uspUpdateExchangeRate";
			// Both currency codes go as fixed three-character NChar values, the effective date as
			// DateTime and the rate as Money.
			sqlCommand.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = BaseISOCurrencyCode;
			sqlCommand.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = ISOCurrencyCode;
			sqlCommand.Parameters.Add("@EffectiveDate", SqlDbType.DateTime).Value = EffectiveDate;
			sqlCommand.Parameters.Add("@Rate", SqlDbType.Money).Value = Rate;
			sqlCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserId;

			// The catch rethrows unchanged, so any open or execution failure reaches the caller,
			// while finally still closes and disposes the connection and command.
			try
			{
				Conn.Open();
				sqlCommand.ExecuteNonQuery();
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
				sqlCommand.Dispose();
				sqlCommand = null;
			}
		}
	}

}
