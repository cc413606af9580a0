Namespace Finance

    ''' <summary>I9: profit and loss, balance sheet and the locked date over the ledger's entries.</summary>
    Public Class ReportTests

        Private Shared Sub LoadScheme()
            gParameters = CommonFormsubs.LoadParameters()
        End Sub

        <Fact>
        Public Sub I9_ProfitAndLoss_GroupsCostCentresAndKeepsTaxation()
            Dim branch = FinanceDb.Connect()
            Dim rent = "Rent" & branch, fees = "Fees" & branch, manual = "M" & branch
            Sql("INSERT INTO tblParameters (Code, ID, SubID, CharValue) VALUES (16, @p0, @p1, 'OtherIncome'), (45, @p2, @p1, 'OtherIncome')", rent, manual, "Grant " & manual)
            Try
                FinanceDb.NewIncome(branch, "Sales", New Date(2001, 5, 1), 1000D, True)
                FinanceDb.NewIncome(branch, rent, New Date(2001, 5, 2), 300D, True)
                FinanceDb.NewExpense(branch, fees, New Date(2001, 5, 3), 200D, True)
                FinanceDb.NewIncome(branch, "Sales", New Date(2002, 5, 1), 999D, True)
                LoadScheme()
                Dim pl As New ProfitAndLoss With {.BranchID = branch, .StartDate = New Date(2001, 4, 1), .EndDate = New Date(2002, 3, 31), .Taxation = 50D, .Dividends = 10D,
                    .UserUpdatedEntries = New List(Of ProfitAndLossCostCentreInfo) From {New ProfitAndLossCostCentreInfo With {.Code = manual, .CostCentre = "Grant " & manual, .Net = 25D, .Gross = 25D}}}
                pl.Update()
                pl.Read(False, False, False)
                Assert.Equal(1000D, Assert.Single(pl.Turnover).Net)
                Assert.Equal(fees, Assert.Single(pl.AdministrativeExpenses).CostCentre)
                Assert.Equal(300D, Assert.Single(pl.OtherIncome).Net)
                Assert.Equal(25D, Assert.Single(pl.UserOtherIncome).Net)
                Assert.Equal(50D, pl.Taxation)
                Assert.Equal(10D, pl.Dividends)
            Finally
                Sql("DELETE FROM tblParameters WHERE (Code = 16 AND ID = @p0) OR (Code = 45 AND SubID = @p1)", rent, manual)
                FinanceDb.Clean(branch)
            End Try
        End Sub

        <Fact>
        Public Sub I9_ProfitAndLoss_ClosingStockReducesCostOfSales()
            Dim branch = FinanceDb.Connect()
            Try
                Dim stock As New MemoEntry With {.BranchID = branch, .TypeOfEntry = "CloseStock", .EntryDate = New Date(2001, 3, 31), .NetAmount = 40D, .GrossAmount = 40D}
                stock.Update("SYSTEM", "GBP")
                stock.EntryDate = New Date(2002, 3, 31) : stock.NetAmount = 70D : stock.GrossAmount = 70D
                stock.Update("SYSTEM", "GBP")
                LoadScheme()
                Dim pl As New ProfitAndLoss With {.BranchID = branch, .StartDate = New Date(2001, 4, 1), .EndDate = New Date(2002, 3, 31)}
                pl.Read(False, True, False)
                Assert.Equal(40D, pl.CostOfSales.Single(Function(c) c.Code = "OPENSTOCK").Net)
                Assert.Equal(-70D, pl.CostOfSales.Single(Function(c) c.Code = "CLOSESTOCK").Net)
            Finally
                FinanceDb.Clean(branch)
            End Try
        End Sub

        <Fact>
        Public Sub I9_BalanceSheet_DebtorsCreditorsAndRetainedProfit()
            Dim branch = FinanceDb.Connect()
            Try
                FinanceDb.NewIncome(branch, "Sales", New Date(2001, 5, 1), 500D, False)
                FinanceDb.NewIncome(branch, "Sales", New Date(2001, 6, 1), 100D, True)
                FinanceDb.NewExpense(branch, "Stationery", New Date(2001, 5, 3), 200D, False)
                LoadScheme()
                Dim bs As New BalanceSheet With {.BranchID = branch, .StartDate = New Date(2001, 4, 1), .EndDate = New Date(2002, 3, 31)}
                bs.Read(False)
                Assert.Equal(600D, bs.CurrentAssets.Single(Function(c) c.Code = "DEBTORS").Gross)
                Assert.Equal(120D, bs.CurrentAssets.Single(Function(c) c.Code = "BANK").Gross)
                Assert.Equal(240D, bs.CurrentLiabilities.Single(Function(c) c.Code = "CREDITORS").Gross)
                Assert.Equal(80D, bs.CurrentLiabilities.Single(Function(c) c.CostCentre = "VAT Due").VAT)
                Assert.Equal(400D, Assert.Single(bs.CapitalAndReservces).Net)
            Finally
                FinanceDb.Clean(branch)
            End Try
        End Sub

        <Fact>
        Public Sub I9_LockedDate_ClosesEntriesUpToTheLockedReturn()
            Dim branch = FinanceDb.Connect()
            Try
                Dim memo As New MemoEntry With {.BranchID = branch, .TypeOfEntry = "Banked", .EntryDate = New Date(1995, 2, 1), .NetAmount = 5D, .GrossAmount = 5D}
                memo.Update("SYSTEM", "GBP")
                Dim id = CommonFormsubs.GenerateVATReturn("SYSTEM", branch, "Test", New Date(1995, 1, 1), New Date(1995, 3, 31), "Standard")
                CommonFormsubs.LockVATReturn("SYSTEM", id)
                Assert.True(CommonFormsubs.GetLockedDate() >= New Date(1995, 3, 31))
                Dim locked As New MemoEntry With {.BranchID = branch, .TypeOfEntry = "Banked", .EntryDate = New Date(1995, 2, 1)}
                Assert.True(locked.GetDetails())
                Assert.False(locked.Delete())
                Assert.Throws(Of SqlClient.SqlException)(Function() locked.Update("SYSTEM", "GBP"))
                CommonFormsubs.UnLockVATReturn("SYSTEM", id)
                Assert.True(locked.Delete())
            Finally
                FinanceDb.Clean(branch)
            End Try
        End Sub

    End Class

End Namespace
