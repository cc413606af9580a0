Namespace Ledger

    ''' <summary>The financial summary lists (GetFinancialSummaryEntries) over income and expense entries.</summary>
    Public Class FinancialSummaryTests

        <Fact>
        Public Sub UnpaidAndSearchLists_SelectTheirEntries()
            LedgerDb.Connect()
            Dim ref = LedgerDb.NewRef("FS")
            Dim day As New Date(2021, 7, 10)
            Dim unpaid = ExpenseTests.NewExpense(ref, day, 33.33D)
            Dim paid = ExpenseTests.NewExpense(ref, day, 12D)
            paid.PaymentStatus = "P"c
            paid.PaymentDate = day
            Dim sale As New Income With {.BranchID = 1, .TypeOfIncome = "V"c, .Ref = ref, .InvoiceDate = day, .ClientName = "O'Neill " & ref, .ValueNet = 50D,
                .ValueGross = 50D, .PaymentStatus = "O"c, .AdjustmentType = " "c, .ISOCurrencyCode = "GBP"}
            unpaid.SupplierName = "O'Neill " & ref
            unpaid.AddUpdate("SYSTEM", Nothing, "Single", "Supplier", "GBP", Nothing)
            paid.AddUpdate("SYSTEM", Nothing, "Single", "Supplier", "GBP", Nothing)
            sale.Add("SYSTEM", Nothing, "Single", "GBP", Nothing)
            Try
                Dim mine = {unpaid.ID, paid.ID, sale.ID}
                Dim list = Function(pType As String, pName As String) CommonFormsubs.GetFinancialSummaryEntries(1, pType, "Edit", "All", pName, Nothing, Nothing, Nothing,
                    Nothing, day.AddDays(-3), day.AddDays(3)).Where(Function(e) mine.Contains(e.Number) AndAlso e.YourRef = ref).ToList
                Dim unpaidList = list("Unpaid", Nothing)
                Assert.Equal({unpaid.ID}, unpaidList.Select(Function(e) e.Number).ToArray)
                Assert.Equal(33.33D, unpaidList(0).GrossTotal)
                Assert.Equal("Expense", unpaidList(0).TypeOfEntry)
                Dim found = list("Search", "O'Neill " & ref)
                Assert.Equal({"Income " & sale.ID, "Expense " & unpaid.ID}.OrderBy(Function(s) s), found.Select(Function(e) e.TypeOfEntry & " " & e.Number).OrderBy(Function(s) s))
                Assert.Equal({unpaid.ID, paid.ID}.OrderBy(Function(i) i), list("Expenditure", Nothing).Select(Function(e) e.Number).OrderBy(Function(i) i))
                Assert.Empty(list("MoneyReceived", Nothing))
            Finally
                unpaid.Delete(Nothing, Nothing)
                paid.Delete(Nothing, Nothing)
                sale.Delete()
            End Try
        End Sub

    End Class

End Namespace
