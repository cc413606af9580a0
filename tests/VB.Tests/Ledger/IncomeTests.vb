Namespace Ledger

    ''' <summary>I4: income entries (sales ledger) through InsightCommon.Income.</summary>
    Public Class IncomeTests

        Private Shared Function NewIncome(pRef As String, pDate As Date, pGross As Decimal) As Income
            Return New Income With {.BranchID = 1, .BankAccountID = 1, .TypeOfIncome = "V"c, .IncomeType = "Sales", .Ref = pRef, .InvoiceDate = pDate,
                .ClientName = "Walk-in Customer " & pRef, .VATRate = 20, .ValueNet = pGross / 1.2D, .ValueVAT = pGross - pGross / 1.2D, .ValueGross = pGross,
                .PaymentStatus = "O"c, .PaymentMethod = "C"c, .AdjustmentType = " "c, .ISOCurrencyCode = "GBP", .Department = "Shop"}
        End Function

        <Fact>
        Public Sub I4_Income_AddReadUpdateReconcileDelete()
            LedgerDb.Connect()
            Dim entry = NewIncome(LedgerDb.NewRef("INC"), New Date(2024, 5, 10), 120D)
            Dim id = entry.Add("SYSTEM", Nothing, "Batch", "GBP", "Client")
            Try
                Assert.True(id > 0)
                Assert.Equal("N", Sql("SELECT ConfirmedEntry FROM tblIncome WHERE ID = @p0", id))
                Dim read As New Income With {.ID = id}
                read.Read()
                Assert.Equal(entry.Ref, read.Ref)
                Assert.Equal(120D, read.ValueGross)
                Assert.Equal(New Date(2024, 5, 10), read.InvoiceDate)
                Assert.Equal(" "c, read.AdjustmentType)
                Assert.Equal(1, read.BankAccountID)
                Assert.False(read.PrePaymentAccuralExists)

                read.PaymentStatus = "P"c
                read.PaymentDate = New Date(2024, 5, 12)
                read.ValueGross = 150D
                Assert.Equal(1, read.Update("SYSTEM", Nothing, "GBP"))
                Assert.True(read.Reconcile("SYSTEM"))
                Dim again As New Income With {.ID = id}
                again.Read()
                Assert.Equal(150D, again.ValueGross)
                Assert.Equal(New Date(2024, 5, 12), again.PaymentDate)
                Assert.True(again.Reconciled)
                Assert.Equal("SYSTEM", again.ReconciledUser)
            Finally
                Dim gone As New Income With {.ID = id}
                gone.Delete()
            End Try
            Assert.Equal(0L, Sql("SELECT COUNT(*) FROM tblIncome WHERE ID = @p0", id))
        End Sub

        <Fact>
        Public Sub ImportMatching_FindsUnreconciledReceiptsWithinTheDayVariance()
            LedgerDb.Connect()
            Dim ref = LedgerDb.NewRef("IMP")
            Dim near = NewIncome(ref, New Date(2023, 2, 8), 98.76D)
            near.PaymentDate = New Date(2023, 2, 8)
            Dim far = NewIncome(ref, New Date(2023, 2, 1), 98.76D)
            far.PaymentDate = New Date(2023, 2, 1)
            near.Add("SYSTEM", Nothing, "Single", "GBP", "Client")
            far.Add("SYSTEM", Nothing, "Single", "GBP", "Client")
            Try
                Dim found = CommonFormsubs.GetIncomeEntriesForDateValue(1, New Date(2023, 2, 10), 98.76D, 3, near.ClientName)
                Assert.Equal({near.ID}, found.Select(Function(i) i.ID).ToArray)
                Assert.Empty(CommonFormsubs.GetIncomeEntriesForDateValue(1, New Date(2023, 2, 10), 98.76D, 3, "Quite Another Company Ltd"))
            Finally
                near.Delete()
                far.Delete()
            End Try
        End Sub

    End Class

End Namespace
