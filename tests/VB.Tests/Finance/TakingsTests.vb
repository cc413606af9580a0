Namespace Finance

    ''' <summary>I12: weekly takings, dispensing and department sales kept as memo entries, and EPOS data read from a branch's EPOS database.</summary>
    Public Class TakingsTests

        Private Shared ReadOnly WeekStart As New Date(2005, 3, 7)

        Private Shared Function Days(pType As String, pValue As Decimal) As List(Of MemoEntry)
            Return Enumerable.Range(0, 7).Select(Function(d) New MemoEntry With {.TypeOfEntry = pType, .EntryDate = WeekStart.AddDays(d), .NetAmount = pValue + d, .GrossAmount = pValue + d + 100, .Description = pType & d}).ToList()
        End Function

        <Fact>
        Public Sub I12_WeeklySalesSummary_SavedAndReadBack()
            Dim branch = FinanceDb.Connect()
            Try
                Dim week As New WeeklySalesSummaryData With {.BranchID = branch, .StartDate = WeekStart, .EndDate = WeekStart.AddDays(6),
                    .PayoutEntries = Days("x", 1), .CashInHandEntries = Days("x", 2), .ChequeEntries = Days("x", 3), .AccountEntries = Days("x", 4),
                    .AccountPaymentEntries = Days("x", 5), .CouponEntries = Days("x", 6), .CashSaleEntries = Days("x", 7), .CardSaleEntries = Days("x", 8), .NetSalesEntries = Days("x", 9),
                    .TotalSale = New MemoEntry With {.NetAmount = 500D}, .CustomerAcc = New MemoEntry With {.NetAmount = 11D}, .Banked = New MemoEntry With {.NetAmount = 12D},
                    .ActCheques = New MemoEntry, .ActAccount = New MemoEntry, .ActCoupon = New MemoEntry, .WEPayouts = New MemoEntry With {.NetAmount = 13D},
                    .DeptSaleEntries = Enumerable.Range(1, 5).Select(Function(d) New DeptSale With {.DeptName = If(d = 5, "", "Dept" & d), .ValueNet = d * 10, .Adjustment = d}).ToList(),
                    .WeekNotes = "Quiet week", .WeekLocked = False}
                Assert.True(CommonFormsubs.UpdateWeeklySalesSummaryData(week, "SYSTEM", "GBP", "GBP", False, False))
                Dim cash As New Income With {.BranchID = branch, .TypeOfIncome = "V"c, .IncomeType = "Sales", .InvoiceDate = WeekStart.AddDays(2), .PaymentDate = WeekStart.AddDays(2),
                    .ClientName = "Cash", .ValueNet = 50D, .ValueVAT = 10D, .ValueGross = 60D, .PaymentStatus = "P"c, .PaymentMethod = "C"c, .AdjustmentType = " "c, .ISOCurrencyCode = "GBP"}
                cash.Add("SYSTEM", Nothing, "Single", "GBP", "Client")

                Dim read = CommonFormsubs.GetWeeklySalesSummaryData(branch, WeekStart, WeekStart.AddDays(6), "View", " "c)
                Assert.Equal(7, read.ChequeEntries.Count)
                Assert.Equal(5D, read.ChequeEntries(2).NetAmount)
                Assert.Equal(WeekStart.AddDays(2), read.ChequeEntries(2).EntryDate)
                Assert.Equal("Account Payments Received", read.AccountPaymentEntries(0).Description)
                Assert.Equal(15D, read.NetSalesEntries(6).GrossAmount)
                Assert.Equal(500D, read.TotalSale.NetAmount)
                Assert.Equal(13D, read.WEPayouts.NetAmount)
                Assert.Equal({"Dept1", "Dept2", "Dept3", "Dept4"}, read.DeptSaleEntries.Select(Function(d) d.DeptName))
                Assert.Equal(3D, read.DeptSaleEntries(2).Adjustment)
                Assert.Equal(60D, read.CashInvoiceEntries(2).GrossAmount)
                Assert.Equal(60D, read.CashInvoices)
                Assert.Equal(50D, read.TotalSalesIncomeNET)
                Assert.Equal("Quiet week", read.WeekNotes)

                read.ChequeEntries(0) = New MemoEntry With {.EntryDate = WeekStart, .NetAmount = 99D}
                read.TotalSale = New MemoEntry With {.NetAmount = 1D}
                Assert.True(CommonFormsubs.UpdateWeeklySalesSummaryData(read, "SYSTEM", "GBP", "GBP", True, True))
                Dim again = CommonFormsubs.GetWeeklySalesSummaryData(branch, WeekStart, WeekStart.AddDays(6), "View", " "c)
                Assert.Equal(99D, again.ChequeEntries(0).NetAmount)
                Assert.Equal(500D, again.TotalSale.NetAmount)
            Finally
                FinanceDb.Clean(branch)
            End Try
        End Sub

        <Fact>
        Public Sub I12_Dispensing_CountsSavedPerDay()
            Dim branch = FinanceDb.Connect()
            Try
                Dim week As New WeeklyDispensingSummaryData With {.BranchID = branch, .StartDate = WeekStart, .EndDate = WeekStart.AddDays(6), .ExemptPaperEntries = Days("x", 10),
                    .ExemptEPS2Entries = Days("x", 20), .PaidPaperEntries = Days("x", 30), .PaidEPS2Entries = Days("x", 40), .NoChargeEntries = Days("x", 50)}
                Assert.True(CommonFormsubs.UpdateWeeklyDispensingSummaryData(week, "SYSTEM", "GBP", "GBP"))
                Dim read = CommonFormsubs.GetWeeklyDispensingSummaryData(branch, WeekStart, WeekStart.AddDays(6))
                Assert.Equal(33D, read.PaidPaperEntries(3).NetAmount)
                Assert.Equal(156D, read.NoChargeEntries(6).GrossAmount)
                Assert.Equal(7, read.ExemptEPS2Entries.Count)
            Finally
                FinanceDb.Clean(branch)
            End Try
        End Sub

        <Fact>
        Public Sub I12_WeeklySalesSummary2_TillDaysCollectionsAndPrescriptions()
            Dim branch = FinanceDb.Connect()
            Try
                For Each till In {("StartFloat", 100D), ("CashSale", 250D), ("EndFloat", 80D)}
                    Dim memo As New MemoEntry With {.BranchID = branch, .TypeOfEntry = till.Item1, .EntryDate = WeekStart.AddDays(1), .NetAmount = till.Item2, .GrossAmount = till.Item2}
                    memo.Update("SYSTEM", "GBP")
                Next
                Dim rx As New Income With {.BranchID = branch, .TypeOfIncome = "R"c, .IncomeType = "Prescriptions", .InvoiceDate = WeekStart.AddDays(1), .PaymentDate = WeekStart.AddDays(4),
                    .ClientName = "NHS", .ValueNet = 70D, .ValueGross = 70D, .PaymentStatus = "P"c, .PaymentMethod = "B"c, .AdjustmentType = " "c, .ISOCurrencyCode = "GBP"}
                rx.Add("SYSTEM", Nothing, "Single", "GBP", "Client")
                Dim week As New WeeklySalesSummary2Data With {.BranchID = branch, .StartDate = WeekStart, .EndDate = WeekStart.AddDays(6), .CollectedEntries = Days("Collected", 5)}
                Assert.True(CommonFormsubs.UpdateWeeklySalesSummary2Data(week, "SYSTEM", "GBP", "GBP"))
                Dim read = CommonFormsubs.GetWeeklySalesSummary2Data(branch, WeekStart, WeekStart.AddDays(6), "View", "R"c)
                Assert.Equal(100D, read.StartFloatEntries(1).NetAmount)
                Assert.Equal(250D, read.CashSaleEntries(1).GrossAmount)
                Assert.Equal(80D, read.EndFloatEntries(1).NetAmount)
                Assert.Equal("Collected3", read.CollectedEntries(3).Description)
                Dim paid = Assert.Single(read.PaidPrescriptions)
                Assert.Equal(70D, paid.GrossAmount)
                Assert.Equal(WeekStart.AddDays(4), paid.EntryDate)
            Finally
                FinanceDb.Clean(branch)
            End Try
        End Sub

        <Fact>
        Public Sub I12_MemoEntriesAndDepartmentSales()
            Dim branch = FinanceDb.Connect()
            Try
                Dim memo As New MemoEntry With {.BranchID = branch, .TypeOfEntry = "Payout", .EntryDate = WeekStart, .NetAmount = 7D, .GrossAmount = 7D, .Description = "Milk",
                    .ISOCurrencyCode = "GBP", .OrgID = "ACME01", .DebitTransaction = True}
                memo.Update("SYSTEM", "GBP")
                memo.NetAmount = 8D : memo.GrossAmount = 8D
                memo.Update("SYSTEM", "GBP")
                Dim found = Assert.Single(CommonFormsubs.GetDetailsByDateRange(branch, "Payout", WeekStart.AddDays(-1), WeekStart.AddDays(1)))
                Assert.Equal(8D, found.GrossAmount)
                Assert.True(found.DebitTransaction)
                Assert.Equal("ACME01", found.OrgID)
                Dim byId As New MemoEntry With {.ID = found.ID}
                Assert.True(byId.GetDetails())
                Assert.Equal("Milk", byId.Description)
                Assert.True(byId.Delete())
                Assert.False(byId.Delete())

                Dim sale As New DeptSale With {.BranchID = branch, .SaleDate = WeekStart.AddHours(15), .DeptName = "Toiletries", .ValueNet = 10D, .ValueVAT = 2D, .ValueGross = 12D, .ISOCurrencyCode = "GBP"}
                sale.Add()
                sale.ValueGross = 24D
                sale.Add()
                Dim dept As New EPOSDept With {.DeptID = branch, .DeptName = "Toiletries"}
                dept.Add()
                Assert.Equal("24.0000", Sql("SELECT CAST(GROUP_CONCAT(ValueGross) AS CHAR) FROM tblDeptSale WHERE BranchID = @p0 AND SaleDate = @p1", branch, WeekStart).ToString())
                Assert.Equal("Toiletries", Sql("SELECT DeptName FROM tblEPOSDept WHERE DeptID = @p0", branch))
            Finally
                Sql("DELETE FROM tblEPOSDept WHERE DeptID = @p0", branch)
                FinanceDb.Clean(branch)
            End Try
        End Sub

        <Fact>
        Public Sub I12_EPOSData_ReadFromTheBranchs3POSDatabase()
            Dim branch = FinanceDb.Connect()
            Dim shop = "Shop " & branch
            Dim epos = BatchRun.Conn.Replace("Database=Insight;", "Database=InsightEPOS;")
            Sql("INSERT INTO InsightEPOS.POSTransactions (LocationName, TransactionDate, GrossAmount, VATAmount, CashAmount, CardAmount, CouponAmount, VoucherAmount) VALUES " &
                "(@p0, @p1, 120, 20, 70, 50, 1, 2), (@p0, @p2, 60, 10, 60, 0, 0, 0), (@p0, @p3, 999, 0, 0, 0, 0, 0)", shop, WeekStart.AddHours(9), WeekStart.AddHours(17), WeekStart.AddDays(7))
            Try
                gParameters = New List(Of Parms) From {New Parms With {.Code = 10090, .ID = "ConnectionString", .SubID = "3POS", .CharValue = shop, .IntValue = branch, .TextValue = epos}}
                Dim week = CommonFormsubs.Get3POSDataForWeek(branch, WeekStart, WeekStart.AddDays(6), "GBP")
                Dim day = Assert.Single(week.NetSalesEntries)
                Assert.Equal(150D, day.NetAmount)
                Assert.Equal(WeekStart, day.EntryDate)
                Assert.Equal(130D, week.CashSaleEntries(0).GrossAmount)
                Assert.Equal(3D, week.CouponEntries(0).GrossAmount)
                Assert.Equal(180D, week.ZReadEntries(0).GrossAmount)
                Assert.Equal(30D, week.DeptSaleEntries(0).ValueVAT)
            Finally
                Sql("DELETE FROM InsightEPOS.POSTransactions WHERE LocationName = @p0", shop)
            End Try
        End Sub

    End Class

End Namespace
