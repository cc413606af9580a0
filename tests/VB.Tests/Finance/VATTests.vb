Namespace Finance

    ''' <summary>I10: VAT returns generated from the ledger, locked, paid and deleted.</summary>
    Public Class VATTests

        Private Shared Function Boxes(pID As Integer) As String
            Return Sql("SELECT CONCAT_WS('/', VATDueSales, VATDueAcquisitions, VATReclaimedCurrPeriod, NetVATDue, TotalValueSalesExVAT, TotalValuePurchasesExVAT, TotalAcquisitionsExVAT) FROM tblVATReturn WHERE ID = @p0", pID)
        End Function

        <Fact>
        Public Sub I10_VATReturn_GenerateLockPayAndDelete()
            Dim branch = FinanceDb.Connect()
            Try
                FinanceDb.NewIncome(branch, "Sales", New Date(2003, 1, 10), 1000D, False)
                FinanceDb.NewExpense(branch, "Stock", New Date(2003, 2, 10), 300D, False)
                Dim ec = New Expense With {.BranchID = branch, .BankAccountID = 1, .TypeOfExpense = "V"c, .PurchaseType = "Stock", .InvoiceDate = New Date(2003, 3, 1), .SupplierName = "EU",
                    .VATRate = 20, .ValueNet = 100D, .ValueGross = 100D, .ECSupply = True, .PaymentStatus = "O"c, .PaymentMethod = "B"c, .AdjustmentType = " "c, .ISOCurrencyCode = "GBP"}
                ec.AddUpdate("SYSTEM", Nothing, "Single", "Supplier", "GBP", Nothing)
                FinanceDb.NewIncome(branch, "Sales", New Date(2003, 4, 1), 5000D, False)
                Dim id = CommonFormsubs.GenerateVATReturn("SYSTEM", branch, "Test", New Date(2003, 1, 1), New Date(2003, 3, 31), "Standard")
                Assert.True(id > 0)
                Assert.Equal("200.0000/20.0000/80.0000/140.0000/1000.0000/400.0000/100.0000", Boxes(id))
                Assert.Equal(3L, Sql("SELECT COUNT(*) FROM tblVATReturnEntry WHERE VATReturnID = @p0", id))

                Dim again = CommonFormsubs.GenerateVATReturn("SYSTEM", branch, "Test", New Date(2003, 1, 1), New Date(2003, 3, 31), "Standard")
                Assert.Equal(1L, Sql("SELECT COUNT(*) FROM tblVATReturn WHERE BranchID = @p0", branch))
                CommonFormsubs.LockVATReturn("SYSTEM", again)
                Assert.Equal(1, CommonFormsubs.UpdateVATReturnPaid("SYSTEM", branch, New Date(2003, 1, 1), New Date(2003, 3, 31), New Date(2003, 5, 7)))
                CommonFormsubs.UpdateVATReturnNotes("SYSTEM", again, "Checked")
                CommonFormsubs.DeleteVATReturn(New Date(2003, 1, 1), New Date(2003, 3, 31))
                Assert.Equal("Checked", Sql("SELECT Notes FROM tblVATReturn WHERE ID = @p0 AND Locked = 1 AND PaidDate = '2003-05-07'", again))
                Dim ex = Assert.Throws(Of SqlClient.SqlException)(Function() CommonFormsubs.GenerateVATReturn("SYSTEM", branch, "Test", New Date(2003, 2, 1), New Date(2003, 4, 30), "Standard"))
                Assert.Contains("locked", ex.Message)

                CommonFormsubs.UnLockVATReturn("SYSTEM", again)
                CommonFormsubs.DeleteVATReturn(New Date(2003, 1, 1), New Date(2003, 3, 31))
                Assert.Equal(0L, Sql("SELECT COUNT(*) FROM tblVATReturn WHERE BranchID = @p0", branch))
            Finally
                FinanceDb.Clean(branch)
            End Try
        End Sub

        <Fact>
        Public Sub I10_CashScheme_CountsOnlyWhatWasPaidInThePeriod()
            Dim branch = FinanceDb.Connect()
            Try
                FinanceDb.NewIncome(branch, "Sales", New Date(2003, 1, 10), 1000D, True)
                FinanceDb.NewIncome(branch, "Sales", New Date(2003, 1, 11), 700D, False)
                FinanceDb.NewIncome(branch, "Sales", New Date(2003, 3, 10), 400D, True)
                Dim id = CommonFormsubs.GenerateVATReturn("SYSTEM", branch, "Test", New Date(2003, 1, 1), New Date(2003, 3, 31), "Cash")
                Assert.StartsWith("200.0000/", Boxes(id))
            Finally
                FinanceDb.Clean(branch)
            End Try
        End Sub

        <Fact>
        Public Sub I10_FlatRateScheme_ChargesTheFlatRateOnGrossTurnover()
            Dim branch = FinanceDb.Connect()
            Dim saved = Sql("SELECT RealValue FROM tblParameters WHERE Code = 28 AND ID = '1'")
            Sql("UPDATE tblParameters SET RealValue = 12.5 WHERE Code = 28 AND ID = '1'")
            Try
                FinanceDb.NewIncome(branch, "Sales", New Date(2003, 1, 10), 1000D, False)
                FinanceDb.NewExpense(branch, "Stock", New Date(2003, 2, 10), 300D, False)
                Dim id = CommonFormsubs.GenerateVATReturn("SYSTEM", branch, "Test", New Date(2003, 1, 1), New Date(2003, 3, 31), "FlatRateBasicTurnover")
                Assert.Equal("150.0000/0.0000/0.0000/150.0000/1200.0000/300.0000/0.0000", Boxes(id))
            Finally
                Sql("UPDATE tblParameters SET RealValue = @p0 WHERE Code = 28 AND ID = '1'", saved)
                FinanceDb.Clean(branch)
            End Try
        End Sub

        <Fact>
        Public Sub I10_LatestPeriod_IsTheLastReturnsDates()
            Dim branch = FinanceDb.Connect()
            Try
                CommonFormsubs.GenerateVATReturn("SYSTEM", branch, "Test", New Date(2098, 10, 1), New Date(2098, 12, 31), "Standard")
                Dim fromDate As Date, toDate As Date
                CommonFormsubs.GetLatestVATPeriodDates(fromDate, toDate)
                Assert.Equal(New Date(2098, 10, 1), fromDate)
                Assert.Equal(New Date(2098, 12, 31), toDate)
            Finally
                FinanceDb.Clean(branch)
            End Try
        End Sub

    End Class

End Namespace
