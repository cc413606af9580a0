using System;
using System.Collections.Generic;
using System.Data.SqlClient;
using SOLMELIN;
using Xunit;

namespace CSharp.Tests.DatabaseTests
{
    // SOLMELIN's readers and writers through Mono's SqlClient, the SQL Server stand-in and MariaDB (started by stubs/start.sh).
    public class DatabaseTests
    {
        private static readonly string Conn = TestDb.Conn;
        // The form InsightBatch builds: packet size 4096, pooling and MARS.
        private static readonly string MarsConn = "packet size=4096;Trusted_Connection=no;" + Conn + ";Application Name=Insight;Pooling=True;MultipleActiveResultSets=true";

        [Fact]
        public void LoadVATRatesReadsCurrentThenPreviousRates()
        {
            VATRates rates = new VATRates();
            rates.LoadVATRates(Conn);
            Assert.Equal(new[] { 20m, 5m, 17.5m, 5m, 0m }, new[] { rates.Standard, rates.Reduced, rates.StandardOld, rates.ReducedOld, rates.Zero });
        }

        [Fact]
        public void AddUpdateReturnsTheNewIDAndReadReturnsWhatWasWrittenOverMars()
        {
            ClaimValues written = new ClaimValues { CaseID = TestDb.NewID(), TransactionDate = new DateTime(2024, 3, 1, 10, 30, 0), Type = "Général damages", ClaimValueUsedForCalcs = 12345.6789m };
            try
            {
                written.AddUpdate(MarsConn, "tester");
                ClaimValues read = new ClaimValues { CaseID = written.CaseID };
                read.Read(MarsConn, "tester", true);

                Assert.True(written.ID > 0);
                Assert.Equal(written.ID, read.ID);
                Assert.Equal(written.TransactionDate, read.TransactionDate);
                Assert.Equal(written.Type, read.Type);
                Assert.Equal(12345.6789m, read.ClaimValueUsedForCalcs);
                Assert.Equal("tester", read.LastUpdatedUser);
                Assert.NotNull(read.AddedTime);
                Assert.Empty(read.ClaimValuesTransactions);
            }
            finally
            {
                written.Delete(MarsConn);
            }
        }

        [Fact]
        public void ASecondHeaderForTheSameCaseReachesTheCallerAsSqlException()
        {
            ClaimValues first = new ClaimValues { CaseID = TestDb.NewID(), Type = "first" };
            try
            {
                first.AddUpdate(Conn, "tester");
                SqlException e = Assert.Throws<SqlException>(() => new ClaimValues { CaseID = first.CaseID, Type = "second" }.AddUpdate(Conn, "tester"));
                Assert.Contains("Duplicate entry", e.Message);
            }
            finally
            {
                first.Delete(Conn);
            }
        }

        [Fact]
        public void InjuriesAreSavedInOneTransactionAndAFailureRollsThemAllBack()
        {
            int caseID = TestDb.NewID();
            CaseInjury injuries = new CaseInjury();
            injuries.UpdateInjuryDetails(Conn, "tester", caseID, new List<CaseInjury> {
                new CaseInjury { added = true, InjuryType = "NK", WhipLash = true, InjuryDescription = "Neck" },
                new CaseInjury { added = true, InjuryType = "BK", Fracture = true, InjuryDescription = "Back" } });
            List<CaseInjury> saved = injuries.ReadCaseInjury(Conn, caseID);
            Assert.Equal(new[] { "NK", "BK" }, saved.ConvertAll(i => i.InjuryType));
            Assert.True(saved[0].WhipLash && saved[1].Fracture);

            saved[0].deleted = true;
            Assert.Throws<SqlException>(() => injuries.UpdateInjuryDetails(Conn, "tester", caseID, new List<CaseInjury> {
                saved[0], new CaseInjury { added = true, InjuryType = null, InjuryDescription = "no type" } }));
            Assert.Equal(2, injuries.ReadCaseInjury(Conn, caseID).Count);

            saved[0].deleted = false;
            saved[1].deleted = true;
            injuries.UpdateInjuryDetails(Conn, "tester", caseID, saved);
            Assert.Equal("NK", Assert.Single(injuries.ReadCaseInjury(Conn, caseID)).InjuryType);
        }
    }
}
