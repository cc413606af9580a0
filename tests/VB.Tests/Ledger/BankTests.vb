Namespace Ledger

    ''' <summary>I8: bank statement import (duplicate checks), reconciliation and cheque auto-reconcile.</summary>
    Public Class BankTests

        Private Shared Function ImportLine(pBatch As Integer, pDate As Date, pType As String, pNarrative As String, pValue As Decimal) As Integer
            CommonFormsubs.WriteBankTransaction("SYSTEM", pBatch, 1, 7, "12345678", pDate, 1, pType, pNarrative, Nothing, Nothing, Nothing, Nothing, pValue, 0, 0, "GBP", Nothing, False)
            Return CInt(Sql("SELECT MAX(ID) FROM tblBankTransaction WHERE ImportBatchNumber = @p0", pBatch))
        End Function

        <Fact>
        Public Sub I8_ImportedLine_IsDetectedAndReconciledWithItsExpense()
            LedgerDb.Connect()
            Dim batch = 700000 + New Random().Next(99999)
            Dim day As New Date(2022, 11, 14)
            Dim lineID = ImportLine(batch, day, "DD", "ACME POWER " & batch, -88.4D)
            Dim entry = ExpenseTests.NewExpense(LedgerDb.NewRef("BNK"), day, 88.4D)
            entry.PaymentDate = day
            entry.AddUpdate("SYSTEM", Nothing, "Import", "Supplier", "GBP", Nothing)
            Try
                Assert.True(CommonFormsubs.BankTransactionAlreadyOnDatabase(7, day, "ACME POWER " & batch, -88.4D))
                Assert.False(CommonFormsubs.BankTransactionAlreadyOnDatabase(7, day.AddDays(1), "ACME POWER " & batch, -88.4D))
                Assert.True(CommonFormsubs.BankTransactionsInDateRange(7, day, day))
                Assert.False(CommonFormsubs.BankTransactionsInDateRange(7, day.AddDays(1), day.AddDays(3)))

                Dim line As New BankTransaction With {.ID = lineID}
                Assert.True(line.ReconcileExpense("SYSTEM", entry.ID))
                Assert.Equal(entry.ID, Sql("SELECT LinkedExpenseID FROM tblBankTransaction WHERE ID = @p0 AND Reconciled = 1", lineID))
                Dim read As New Expense With {.ID = entry.ID}
                read.Read()
                Assert.True(read.Reconciled)
                Assert.True(line.ReconcileExpense("SYSTEM", 0))
                read.Read()
                Assert.False(read.Reconciled)
                Assert.Equal(0L, Sql("SELECT COUNT(*) FROM tblBankTransaction WHERE ID = @p0 AND (Reconciled = 1 OR LinkedExpenseID IS NOT NULL)", lineID))
            Finally
                entry.Delete(Nothing, Nothing)
                Assert.Equal(0, (New BankTransaction With {.ImportBatchNumber = batch}).DeleteAllBankTransactionsByBatchNumber())
            End Try
            Assert.Equal(0L, Sql("SELECT COUNT(*) FROM tblBankTransaction WHERE ImportBatchNumber = @p0", batch))
        End Sub

        <Fact>
        Public Sub DeletingAStatement_BeforeTheLockedDate_IsRefused()
            LedgerDb.Connect()
            Dim batch = 800000 + New Random().Next(99999)
            ImportLine(batch, New Date(2001, 3, 1), "DD", "OLD LINE", -5D)
            Dim vatReturn = Sql("INSERT INTO tblVATReturn (StartDate, EndDate, Locked) VALUES ('2001-01-01', '2001-03-31', 1); SELECT LAST_INSERT_ID()")
            Try
                Dim ex = Assert.ThrowsAny(Of Exception)(Function() (New BankTransaction With {.ImportBatchNumber = batch}).DeleteAllBankTransactionsByBatchNumber())
                Assert.StartsWith("This imported statement can not be deleted", ex.Message)
                Assert.Equal(1L, Sql("SELECT COUNT(*) FROM tblBankTransaction WHERE ImportBatchNumber = @p0", batch))
            Finally
                Sql("DELETE FROM tblVATReturn WHERE ID = @p0", vatReturn)
                Sql("DELETE FROM tblBankTransaction WHERE ImportBatchNumber = @p0", batch)
            End Try
        End Sub

        <Fact>
        Public Sub AutoReconcileCheques_LinksTheChequeLineToTheExpensePaidByThatCheque()
            LedgerDb.Connect()
            Dim batch = 600000 + New Random().Next(99999)
            Dim cheque = (100000 + batch Mod 99999).ToString
            Dim entry = ExpenseTests.NewExpense(LedgerDb.NewRef("CHQ"), New Date(2022, 10, 3), 45.5D)
            entry.PaymentRef = cheque
            entry.AddUpdate("SYSTEM", Nothing, "Single", "Supplier", "GBP", Nothing)
            Dim other = ExpenseTests.NewExpense(LedgerDb.NewRef("CHQ"), New Date(2022, 10, 3), 45.5D)
            other.PaymentRef = (CInt(cheque) + 1).ToString
            other.AddUpdate("SYSTEM", Nothing, "Single", "Supplier", "GBP", Nothing)
            Dim lineID = ImportLine(batch, New Date(2022, 10, 9), "CHQ", "CHEQUE " & cheque, -45.5D)
            Try
                Assert.True(CommonFormsubs.AutoReconcileCheques(1, 7))
                Assert.Equal(entry.ID, Sql("SELECT LinkedExpenseID FROM tblBankTransaction WHERE ID = @p0 AND Reconciled = 1", lineID))
                Assert.Equal(1L, Sql("SELECT COUNT(*) FROM tblExpense WHERE ID = @p0 AND Reconciled = 1", entry.ID))
                Assert.Equal(0L, Sql("SELECT COUNT(*) FROM tblExpense WHERE ID = @p0 AND Reconciled = 1", other.ID))
            Finally
                entry.Delete(Nothing, Nothing)
                other.Delete(Nothing, Nothing)
                Sql("DELETE FROM tblBankTransaction WHERE ImportBatchNumber = @p0", batch)
            End Try
        End Sub

    End Class

End Namespace
