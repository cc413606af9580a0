Namespace Finance

    ''' <summary>I11: exchange rates and the base-currency values worked out from them.</summary>
    Public Class CurrencyTests

        <Fact>
        Public Sub I11_ExchangeRates_RateInForceAndBaseValues()
            Dim branch = FinanceDb.Connect()
            Try
                For Each r In {(New Date(2004, 1, 1), 1.25D), (New Date(2004, 2, 1), 1.6D)}
                    Dim rate As New SOLMELIN.ExchangeRate With {.BaseISOCurrencyCode = "GBP", .ISOCurrencyCode = "XTS", .EffectiveDate = r.Item1, .Rate = r.Item2}
                    rate.AddUpdate(gConn, "SYSTEM")
                Next
                Dim rates = CommonFormsubs.ReadExchangeRates().Where(Function(x) x.ISOCurrencyCode = "XTS").ToList()
                Assert.Equal({1.25D, 1.6D}, rates.Select(Function(x) x.Rate))
                Assert.Equal(1.25D, CommonFormsubs.GetExchangeRate("GBP", "XTS", New Date(2004, 1, 31)))
                Assert.Equal(1D, CommonFormsubs.GetExchangeRate("XTS", "XTS", New Date(2004, 1, 31)))
                Assert.Equal(1.6D, CommonFormsubs.GetExchangeRateFromCache(rates, "GBP", "XTS", New Date(2004, 2, 1)))
                Assert.Equal(1D, CommonFormsubs.GetExchangeRateFromCache(rates, "GBP", "XTS", New Date(2004, 2, 2)))

                Dim i As New Income With {.BranchID = branch, .TypeOfIncome = "V"c, .IncomeType = "Sales", .InvoiceDate = New Date(2004, 2, 10), .ClientName = "Abroad",
                    .ValueNet = 160D, .ValueGross = 160D, .PaymentStatus = "O"c, .PaymentMethod = "B"c, .AdjustmentType = " "c, .ISOCurrencyCode = "XTS"}
                Dim id = i.Add("SYSTEM", Nothing, "Single", "GBP", "Client")
                Sql("UPDATE tblIncome SET BaseCurrencyValueGross = NULL WHERE ID = @p0", id)
                CommonFormsubs.UpdateBaseCurrencyValues("SYSTEM")
                Assert.Equal(100D, CDec(Sql("SELECT BaseCurrencyValueGross FROM tblIncome WHERE ID = @p0", id)))
            Finally
                Sql("DELETE FROM tblExchangeRate WHERE ISOCurrencyCode = 'XTS'")
                FinanceDb.Clean(branch)
            End Try
        End Sub

    End Class

End Namespace
