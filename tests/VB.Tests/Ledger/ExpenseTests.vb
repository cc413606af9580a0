Namespace Ledger

    ''' <summary>I5: expenses (purchase ledger), their product lines and child expenses through InsightCommon.Expense and ExpenseProduct.</summary>
    Public Class ExpenseTests

        Friend Shared Function NewExpense(pRef As String, pDate As Date, pGross As Decimal) As Expense
            Return New Expense With {.BranchID = 1, .BankAccountID = 1, .TypeOfExpense = "V"c, .PurchaseType = "Stock", .Ref = pRef, .InvoiceDate = pDate,
                .SupplierName = "Supplier " & pRef, .VATRate = 20, .ValueNet = pGross / 1.2D, .ValueVAT = pGross - pGross / 1.2D, .ValueGross = pGross,
                .PaymentStatus = "O"c, .PaymentMethod = "B"c, .AdjustmentType = " "c, .ISOCurrencyCode = "GBP", .Department = "Shop"}
        End Function

        <Fact>
        Public Sub I5_Expense_WithProductLineAndChild_SavesReadsAndDeletes()
            LedgerDb.Connect()
            Dim parent = NewExpense(LedgerDb.NewRef("EXP"), New Date(2024, 6, 3), 240D)
            Dim child = NewExpense(parent.Ref & "-C", New Date(2024, 6, 3), 60D)
            parent.AddUpdate("SYSTEM", Nothing, "Single", "Supplier", "GBP", Nothing)
            child.AddUpdate("SYSTEM", Nothing, "Single", "Supplier", "GBP", Nothing)
            Try
                Dim line As New ExpenseProduct With {.ExpenseID = parent.ID, .ProductCode = "LEDGER-P1", .UnitPrice = 50D, .Quantity = 4D, .ValueNET = 200D,
                    .ValueVAT = 40D, .ValueGross = 240D, .VATRate = 20D, .TaxIncludedInSellingPrice = False, .Location = "Shelf A"}
                line.AddUpdate(Nothing, Nothing, "SYSTEM")
                Assert.True(line.ID > 0)
                Dim readLine As New ExpenseProduct With {.ID = line.ID}
                readLine.Read(Nothing, "SYSTEM")
                Assert.Equal(parent.ID, readLine.ExpenseID)
                Assert.Equal(4D, readLine.Quantity)
                Assert.Equal("SYSTEM", readLine.LastUpdatedUser)

                Assert.True(child.AddChildExpense(parent.ID))
                Assert.Equal(parent.ID, CommonFormsubs.GetExpenseParentID(child.ID))

                parent.PaymentStatus = "P"c
                parent.PaymentDate = New Date(2024, 6, 5)
                parent.AddUpdate("SYSTEM", Nothing, "Single", "Supplier", "GBP", Nothing)
                Dim read As New Expense With {.ID = parent.ID}
                read.Read()
                Assert.Equal("P"c, read.PaymentStatus)
                Assert.Equal(New Date(2024, 6, 5), read.PaymentDate)
                Assert.Equal(240D, read.ValueGross)
                Assert.Equal("Y", Sql("SELECT ConfirmedEntry FROM tblExpense WHERE ID = @p0", parent.ID))
                Assert.Equal({child.ID}, read.ChildExpenses.Select(Function(c) c.ID).ToArray)
                Assert.Equal(60D, read.ChildExpenses(0).ValueGross)
                Assert.Equal({"LEDGER-P1"}, read.ExpenseProductList.Select(Function(p) p.ProductCode).ToArray)
                Assert.Equal("Shelf A", read.ExpenseProductList(0).Location)
                Dim gone As New Expense With {.ID = parent.ID}
                gone.Delete(Nothing, Nothing)
                Assert.Equal(0L, Sql("SELECT COUNT(*) FROM tblExpense WHERE ID = @p0", parent.ID))
                Assert.Equal(0L, Sql("SELECT COUNT(*) FROM tblExpenseProduct WHERE ExpenseID = @p0", parent.ID))
                Assert.Equal(0, CommonFormsubs.GetExpenseParentID(child.ID))
            Finally
                Sql("DELETE FROM tblExpenseProduct WHERE ExpenseID = @p0", parent.ID)
                Sql("DELETE FROM tblExpense WHERE ID IN (@p0, @p1)", parent.ID, child.ID)
            End Try
        End Sub

        <Fact>
        Public Sub DebitAlreadyOnDatabase_MatchesOnRefInStandardModeAndOnSupplierInImportMode()
            LedgerDb.Connect()
            Dim entry = NewExpense(LedgerDb.NewRef("DUP"), New Date(2023, 3, 1), 77.7D)
            entry.PaymentDate = New Date(2023, 3, 2)
            entry.AddUpdate("SYSTEM", Nothing, "Import", "Supplier", "GBP", Nothing)
            Try
                Assert.True(CommonFormsubs.DebitAlreadyOnDatabase("Standard", 1, 1, entry.PaymentDate, entry.InvoiceDate, entry.Ref, 77.7D, Nothing, Nothing))
                Assert.False(CommonFormsubs.DebitAlreadyOnDatabase("Standard", 1, 1, entry.PaymentDate, entry.InvoiceDate, entry.Ref & "X", 77.7D, Nothing, Nothing))
                Assert.True(CommonFormsubs.DebitAlreadyOnDatabase("Import", 1, 1, entry.PaymentDate, Nothing, Nothing, 77.7D, Nothing, entry.SupplierName))
                Assert.False(CommonFormsubs.DebitAlreadyOnDatabase("Import", 1, 1, entry.PaymentDate.AddDays(1), Nothing, Nothing, 77.7D, Nothing, entry.SupplierName))
            Finally
                entry.Delete(Nothing, Nothing)
            End Try
        End Sub

    End Class

End Namespace
