Namespace Ledger

    ''' <summary>B2: the batch turns due recurring sales and purchases into income and expense entries, links child expenses and rolls the due date on.</summary>
    <Collection("Batch")>
    Public Class RecurringBatchTests

        <Fact>
        Public Sub B2_DuePayments_BecomeEntriesOnceWithChildExpensesLinked()
            LedgerDb.Connect()
            Dim due = Date.Today.AddDays(-1)
            Dim rule = String.Format("<RecurrenceInfo Start=""{0:MM/dd/yyyy} 00:00:00"" End=""12/31/2099 00:00:00"" DayNumber=""{1}"" WeekOfMonth=""0"" Periodicity=""1"" Type=""2"" />",
                                     due.AddMonths(-2), due.Day)
            Dim org = "LG" & New Random().Next(999999).ToString("000000")
            Sql("INSERT INTO tblOrganisation (ID, TypeOfOrganisation, Name) VALUES (@p0, 'Client', @p1)", org, "Ledger Test " & org)
            Dim sale = RecurringPaymentTests.NewPayment("Sale", LedgerDb.NewRef("B2S"), 120D, rule)
            Dim purchase = RecurringPaymentTests.NewPayment("Purchase", LedgerDb.NewRef("B2P"), 600D, rule)
            Dim part = RecurringPaymentTests.NewPayment("Purchase", purchase.Ref & "-C", 60D, rule)
            For Each p In {sale, purchase, part}
                p.OrgID = org
                p.AddUpdate("SYSTEM")
            Next
            Dim link As New RecurringChildPayment With {.ID = part.ID, .ParentID = purchase.ID}
            link.AddUpdate("SYSTEM")
            Const Created As String = "SELECT {0} FROM {1} WHERE Notes LIKE CONCAT('Created from Recurring Payment ', @p0, '.%')"
            Try
                Dim output = Run()
                Assert.Contains("Recurring Income ID", output)
                Assert.Contains("Created Child Expenses for " & purchase.ID & " " & part.ID, output)

                Assert.Equal(New Date(due.Year, due.Month, due.Day), CDate(Sql(String.Format(Created, "InvoiceDate", "tblIncome"), sale.ID)))
                Assert.Equal(120D, CDec(Sql(String.Format(Created, "ValueGross", "tblIncome"), sale.ID)))
                Assert.Equal("Ledger Test " & org, Sql(String.Format(Created, "ClientName", "tblIncome"), sale.ID))
                Assert.Equal(due, CDate(Sql(String.Format(Created, "PaymentDate", "tblIncome"), sale.ID)))
                Dim parentExpense = CInt(Sql(String.Format(Created, "ID", "tblExpense"), purchase.ID))
                Assert.Equal(parentExpense, CInt(Sql(String.Format(Created, "ParentID", "tblExpense"), part.ID)))
                Assert.Equal(org, Sql(String.Format(Created, "SupplierID", "tblExpense"), part.ID))
                Assert.Equal(3L, Sql("SELECT COUNT(*) FROM tblRecurringPayment WHERE ID IN (@p0, @p1, @p2) AND LastPaymentRecordDate = @p3 AND LockUser IS NULL",
                                     sale.ID, purchase.ID, part.ID, due))

                Run()
                Assert.Equal(1L, Sql(String.Format(Created, "COUNT(*)", "tblIncome"), sale.ID))
                Assert.Equal(1L, Sql(String.Format(Created, "COUNT(*)", "tblExpense"), purchase.ID))
            Finally
                For Each p In {sale, purchase, part}
                    Sql("DELETE FROM tblIncome WHERE Notes LIKE CONCAT('Created from Recurring Payment ', @p0, '.%')", p.ID)
                    Sql("DELETE FROM tblExpense WHERE Notes LIKE CONCAT('Created from Recurring Payment ', @p0, '.%')", p.ID)
                    p.Delete()
                Next
                Sql("DELETE FROM tblOrganisation WHERE ID = @p0", org)
            End Try
        End Sub

        <Fact>
        Public Sub B2_ChildNotDue_IsLeftUnlinkedAndTheRunGoesOn()
            LedgerDb.Connect()
            Dim due = Date.Today.AddDays(-1)
            Dim monthly = "<RecurrenceInfo Start=""{0:MM/dd/yyyy} 00:00:00"" End=""12/31/2099 00:00:00"" DayNumber=""{1}"" WeekOfMonth=""0"" Periodicity=""1"" Type=""2"" />"
            Dim parent = RecurringPaymentTests.NewPayment("Purchase", LedgerDb.NewRef("B2N"), 90D, String.Format(monthly, due.AddMonths(-1), due.Day))
            Dim part = RecurringPaymentTests.NewPayment("Purchase", parent.Ref & "-C", 9D, String.Format(monthly, due.AddMonths(1), due.Day))
            parent.AddUpdate("SYSTEM")
            part.AddUpdate("SYSTEM")
            Dim link As New RecurringChildPayment With {.ID = part.ID, .ParentID = parent.ID}
            link.AddUpdate("SYSTEM")
            Try
                Dim output = Run()
                Assert.Contains("Recurring Expense ID", output)
                Assert.DoesNotContain("Object reference", output)
                Assert.Equal(1L, Sql("SELECT COUNT(*) FROM tblExpense WHERE Notes LIKE CONCAT('Created from Recurring Payment ', @p0, '.%') AND ParentID IS NULL", parent.ID))
                Assert.Equal(0L, Sql("SELECT COUNT(*) FROM tblExpense WHERE Notes LIKE CONCAT('Created from Recurring Payment ', @p0, '.%')", part.ID))
            Finally
                Sql("DELETE FROM tblExpense WHERE Notes LIKE CONCAT('Created from Recurring Payment ', @p0, '.%')", parent.ID)
                parent.Delete()
                part.Delete()
            End Try
        End Sub

    End Class

End Namespace
