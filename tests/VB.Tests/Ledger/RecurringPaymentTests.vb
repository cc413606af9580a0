Namespace Ledger

    ''' <summary>I6: recurring payments and their child payments through InsightCommon.RecurringPayment and RecurringChildPayment.</summary>
    Public Class RecurringPaymentTests

        Friend Shared Function NewPayment(pType As String, pRef As String, pGross As Decimal, pRecurrence As String) As RecurringPayment
            Return New RecurringPayment With {.Type = pType, .BranchID = 1, .BankAccountID = 1, .PaymentType = "Rent", .Department = "Lettings", .Ref = pRef,
                .Notes = "Monthly", .VATRate = 20, .NonVAT = "N"c, .ECSupply = "N"c, .ISOCurrencyCode = "GBP", .BaseISOCurrencyCode = "GBP",
                .ValueNET = pGross / 1.2D, .ValueVAT = pGross - pGross / 1.2D, .ValueGross = pGross, .BaseCurrencyValueNET = pGross / 1.2D,
                .BaseCurrencyValueVAT = pGross - pGross / 1.2D, .BaseCurrencyValueGross = pGross, .PaymentStatus = "P"c, .PaymentMethod = "B"c,
                .PaymentRef = "SO", .AdjustmentType = " "c, .Flag = "N"c, .RecurrenceInfo = pRecurrence}
        End Function

        <Fact>
        Public Sub I6_RecurringPayment_WithChild_SavesListsReadsAndDeletes()
            LedgerDb.Connect()
            Dim rule = "<RecurrenceInfo Start=""01/01/2024 00:00:00"" End=""12/31/2030 00:00:00"" DayNumber=""1"" WeekOfMonth=""0"" Periodicity=""1"" Type=""2"" />"
            Dim parent = NewPayment("Purchase", LedgerDb.NewRef("RP"), 600D, rule)
            Dim child = NewPayment("Purchase", parent.Ref & "-C", 60D, rule)
            parent.AddUpdate("SYSTEM")
            child.AddUpdate("SYSTEM")
            Try
                Assert.True(parent.ID > 0 AndAlso child.ID > parent.ID)
                Dim link As New RecurringChildPayment With {.ID = child.ID, .ParentID = parent.ID}
                link.AddUpdate("SYSTEM")

                Dim read As New RecurringPayment With {.ID = parent.ID}
                read.Read("SYSTEM")
                Assert.Equal(rule, read.RecurrenceInfo)
                Assert.Equal("Purchase", read.Type)
                Assert.Equal(600D, read.ValueGross)
                Assert.Equal("N"c, read.NonVAT)
                Assert.Equal("SYSTEM", read.LastUpdatedUser)
                Assert.Equal(Date.MinValue, read.LastPaymentRecordDate)
                Assert.Equal({child.ID}, read.RecurringChildPayments.Select(Function(c) c.ID).ToArray)
                Assert.Equal(60D, read.RecurringChildPayments(0).ValueGross)

                read.LastPaymentRecordDate = New Date(2024, 2, 1)
                read.AddUpdate("SYSTEM")
                Assert.Equal(parent.ID, read.ID)
                Dim purchases = parent.ReadAllRecurringPayments(1, "Purchase").Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))).ToList
                Assert.Contains(parent.ID, purchases)
                Assert.Contains(child.ID, purchases)
                Assert.DoesNotContain(parent.ID, parent.ReadAllRecurringPayments(1, "Sale").Rows.Cast(Of DataRow).Select(Function(r) CInt(r(0))))
                Assert.Equal(New Date(2024, 2, 1), CDate(Sql("SELECT LastPaymentRecordDate FROM tblRecurringPayment WHERE ID = @p0", parent.ID)))

                Dim readLink As New RecurringChildPayment With {.ID = child.ID}
                readLink.Read("SYSTEM")
                Assert.Equal(parent.ID, readLink.ParentID)
                readLink.Delete()
                read.Read("SYSTEM")
                Assert.Empty(read.RecurringChildPayments)
            Finally
                parent.Delete()
                child.Delete()
            End Try
            Assert.Equal(0L, Sql("SELECT COUNT(*) FROM tblRecurringPayment WHERE ID IN (@p0, @p1)", parent.ID, child.ID))
        End Sub

    End Class

End Namespace
