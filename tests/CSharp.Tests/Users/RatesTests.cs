using System;
using SOLMELIN;
using Xunit;

namespace CSharp.Tests.Users
{
    // S8: exchange rates and minimum wage rates (VAT rates: Database/DatabaseTests).
    public class RatesTests
    {
        private static readonly string Conn = TestDb.Conn;

        [Fact]
        public void AnExchangeRateSavedAgainForTheSameMonthReplacesTheFirst()
        {
            string code = "X" + (char)('A' + TestDb.NewID() % 26) + (char)('A' + TestDb.NewID() % 26);
            try
            {
                ExchangeRate rate = new ExchangeRate { BaseISOCurrencyCode = "GBP", ISOCurrencyCode = code, EffectiveDate = new DateTime(2024, 5, 1), Rate = 1.1682m };
                rate.AddUpdate(Conn, "tester");
                rate.Rate = 1.1712m;
                rate.AddUpdate(Conn, "tester");
                new ExchangeRate { BaseISOCurrencyCode = "GBP", ISOCurrencyCode = code, EffectiveDate = new DateTime(2024, 6, 1), Rate = 1.2m }.AddUpdate(Conn, "tester");

                Assert.Equal(2L, Convert.ToInt64(TestDb.Exec("SELECT COUNT(*) FROM tblExchangeRate WHERE ISOCurrencyCode = @p0", code)));
                Assert.Equal(1.1712m, TestDb.Exec("SELECT Rate FROM tblExchangeRate WHERE ISOCurrencyCode = @p0 AND EffectiveDate = '2024-05-01'", code));
            }
            finally { TestDb.Exec("DELETE FROM tblExchangeRate WHERE ISOCurrencyCode = @p0", code); }
        }

        [Fact]
        public void MinimumWageIsTheNewestRateInForceForTheAgeBandOrApprentices()
        {
            MinimumWageRates rates = new MinimumWageRates();
            rates.Read(Conn);

            Assert.Equal(8.60m, rates.GetMinimumWage(new DateTime(2024, 6, 1), 19m, false));
            Assert.Equal(11.44m, rates.GetMinimumWage(new DateTime(2024, 6, 1), 22m, false));
            Assert.Equal(10.18m, rates.GetMinimumWage(new DateTime(2024, 3, 31), 22m, false));
            Assert.Equal(6.40m, rates.GetMinimumWage(new DateTime(2024, 6, 1), 30m, true));
            Assert.Equal(12.21m, rates.GetMinimumWage(new DateTime(2025, 4, 1), 40m, false));
            Assert.Equal(0m, rates.GetMinimumWage(new DateTime(2020, 1, 1), 40m, false));
        }
    }
}
