Namespace Ledger

    ''' <summary>A branch's daily till summary (UpdateDailySalesSummaryData / GetDailySalesSummaryData) and the wages-import range check.</summary>
    Public Class DailySalesTests

        <Fact>
        Public Sub DailySummary_SavesEachFigureAndSplitsTheVATOutOfCashSales()
            LedgerDb.Connect()
            Dim day = New Date(1999, 1, 1).AddDays(New Random().Next(3000))
            Dim entry = Function(pGross As Decimal, pDescription As String) New MemoEntry With {.GrossAmount = pGross, .Description = pDescription}
            Dim data As New DailySalesSummaryData With {.BranchID = 2, .Date = day, .StartFloat = entry(100D, Nothing), .CashPayouts = entry(5D, Nothing),
                .CashSale = entry(120D, "20"), .CouponSale = entry(10D, "4711"), .CardSale = entry(55D, Nothing), .CashInHand = entry(215D, Nothing),
                .EndFloat = entry(100D, "Till short by 0")}
            Try
                Assert.True(CommonFormsubs.UpdateDailySalesSummaryData(data, "SYSTEM", "GBP", "GBP"))
                Dim read = CommonFormsubs.GetDailySalesSummaryData(2, day)
                Assert.Equal(100D, read.StartFloat.GrossAmount)
                Assert.Equal(5D, read.CashPayouts.GrossAmount)
                Assert.Equal(20D, read.CashSale.VATAmount)
                Assert.Equal(100D, read.CashSale.NetAmount)
                Assert.Equal("4711", read.CouponSale.Description)
                Assert.Equal(55D, read.CardSale.GrossAmount)
                Assert.Equal(215D, read.CashInHand.GrossAmount)
                Assert.Equal("Till short by 0", read.EndFloat.Description)
                Assert.Equal(day, read.EndFloat.EntryDate)
                Assert.Equal("SYSTEM", read.EndFloat.UserID)
            Finally
                Sql("DELETE FROM tblMemoEntry WHERE BranchID = 2 AND EntryDate = @p0", day)
            End Try
        End Sub

        <Fact>
        Public Sub WageImportsInDateRange_SeesOnlyTheBranchsLinesInTheRange()
            LedgerDb.Connect()
            Dim batch = 500000 + New Random().Next(99999)
            Sql("INSERT INTO tblWagesImport (BranchID, Date, EmployeeName, GrossValue, ImportBatchNumber) VALUES (2, '1998-05-31 18:00', 'Ledger Test', 100, @p0)", batch)
            Try
                Assert.True(CommonFormsubs.WageImportsInDateRange(2, New Date(1998, 5, 1), New Date(1998, 5, 31)))
                Assert.False(CommonFormsubs.WageImportsInDateRange(1, New Date(1998, 5, 1), New Date(1998, 5, 31)))
                Assert.False(CommonFormsubs.WageImportsInDateRange(2, New Date(1998, 6, 1), Nothing))
            Finally
                Sql("DELETE FROM tblWagesImport WHERE ImportBatchNumber = @p0", batch)
            End Try
        End Sub

    End Class

End Namespace
