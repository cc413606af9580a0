Namespace Ledger

    ''' <summary>I20: record locks (TryLock/UnLock through uspLockRecord/uspUnLockRecord) on ledger records, jobs and named entities.</summary>
    Public Class LockTests

        <Fact>
        Public Sub I20_SecondUser_IsRefusedUntilTheFirstUnlocks()
            LedgerDb.Connect()
            Dim entry = ExpenseTests.NewExpense(LedgerDb.NewRef("LCK"), New Date(2024, 1, 5), 10D)
            entry.AddUpdate("SYSTEM", Nothing, "Single", "Supplier", "GBP", Nothing)
            Try
                Dim first As New Expense With {.ID = entry.ID}
                Dim second As New Expense With {.ID = entry.ID}
                Assert.Equal(-1, first.TryLock("USERA"))
                Assert.Equal("USERA", first.LockUser)
                Assert.Equal(-1, first.TryLock("USERA"))
                Assert.Equal(-9, second.TryLock("USERB"))
                Assert.Equal("USERA", second.LockUser)
                Assert.Equal(0, first.UnLock())
                Assert.Equal(-1, second.TryLock("USERB"))
                Assert.Equal("USERB", Sql("SELECT LockUser FROM tblExpense WHERE ID = @p0", entry.ID))
                Assert.Equal(0, second.UnLock())
                Assert.IsType(Of DBNull)(Sql("SELECT LockUser FROM tblExpense WHERE ID = @p0", entry.ID))
            Finally
                entry.Delete(Nothing, Nothing)
            End Try
            Assert.Equal(0, entry.TryLock("USERA"))
            Assert.Equal(-1, entry.UnLock())
        End Sub

        <Fact>
        Public Sub EachRecordType_LocksItsOwnTable()
            LedgerDb.Connect()
            Dim income As New Income With {.BranchID = 1, .TypeOfIncome = "V"c, .Ref = LedgerDb.NewRef("LCK"), .ISOCurrencyCode = "GBP"}
            income.Add("SYSTEM", Nothing, "Single", "GBP", Nothing)
            Dim payment = RecurringPaymentTests.NewPayment("Sale", income.Ref, 1D, Nothing)
            payment.AddUpdate("SYSTEM")
            Dim order As New PurchaseOrder With {.ID = 900000 + New Random().Next(99999)}
            Sql("INSERT INTO tblPurchaseOrderHeader (ID, BranchID) VALUES (@p0, 1)", order.ID)
            Dim job As New Job With {.Id = order.ID}
            Sql("INSERT INTO tblJobHeader (ID, BranchID) VALUES (@p0, 1)", job.Id)
            Try
                Assert.Equal(-1, income.TryLock("USERA"))
                Assert.Equal(-1, payment.TryLock("USERA"))
                Assert.Equal(-1, order.TryLock("USERA"))
                Assert.Equal(-1, job.TryLock("USERA"))
                Assert.Equal("USERA", Sql("SELECT LockUser FROM tblIncome WHERE ID = @p0", income.ID))
                Assert.Equal("USERA", Sql("SELECT LockUser FROM tblRecurringPayment WHERE ID = @p0", payment.ID))
                Assert.Equal("USERA", Sql("SELECT LockUser FROM tblPurchaseOrderHeader WHERE ID = @p0", order.ID))
                Assert.Equal("USERA", Sql("SELECT LockUser FROM tblJobHeader WHERE ID = @p0", job.Id))
                Assert.Equal(0, income.UnLock() + payment.UnLock() + order.UnLock() + job.UnLock())
                Assert.Equal(0L, Sql("SELECT COUNT(*) FROM tblPurchaseOrderHeader WHERE ID = @p0 AND LockUser IS NOT NULL", order.ID))

                Dim holder As String = Nothing
                Assert.Equal(-1, CommonFormsubs.TryLockEntity(2, "USERA", "frmLedgerTest", holder, False))
                Assert.Equal("USERA", holder)
                Assert.Equal("USERA", Sql("SELECT LockUser FROM tblEntityLock WHERE BranchID = 2 AND EntityName = 'frmLedgerTest'"))
                Assert.Equal(0, CommonFormsubs.UnLockEntity(2, "USERA", "frmLedgerTest"))
                Assert.Equal(0L, Sql("SELECT COUNT(*) FROM tblEntityLock WHERE EntityName = 'frmLedgerTest'"))
            Finally
                income.Delete()
                payment.Delete()
                Sql("DELETE FROM tblPurchaseOrderHeader WHERE ID = @p0", order.ID)
                Sql("DELETE FROM tblJobHeader WHERE ID = @p0", job.Id)
            End Try
        End Sub

    End Class

End Namespace
