Namespace Ledger

    ''' <summary>The dashboard figures (GetDashboardStats) and invoices raised over several jobs (CreateMultiInvoiceTables).</summary>
    Public Class DashboardTests

        <Fact>
        Public Sub Dashboard_CountsTheUsersOpenWorkAndTheBranchTotals()
            LedgerDb.Connect()
            Dim user = "LG" & New Random().Next(99999999)
            Dim before = CommonFormsubs.GetDashboardStats(2, user)
            Dim id = 910000 + New Random().Next(89999)
            Sql("INSERT INTO tblPurchaseOrderHeader (ID, BranchID, Status, RequestedBy) VALUES (@p0, 2, '1', @p1)", id, user)
            Sql("INSERT INTO tblPurchaseOrderDetail (HeaderID, ValueGross) VALUES (@p0, 30.5)", id)
            Sql("INSERT INTO tblJobHeader (ID, BranchID, TypeOfJob, JobOwner, InvoiceNumber, InvoiceDate, PaymentTerms, PaymentStatus) VALUES (@p0, 2, 'S', @p1, 1, '2020-01-01', 30, 'O')", id, user)
            Sql("INSERT INTO tblJobSection (JobHeaderID) VALUES (@p0); INSERT INTO tblJobDetail (JobSectionID, ValueNet, ValueGross) VALUES (LAST_INSERT_ID(), 100, 120)", id)
            Sql("INSERT INTO tblTask (Status, Type, UserID, Task, DueDate) VALUES ('A', 'G', @p0, 'Ledger dashboard', CURDATE() - INTERVAL 2 DAY)", user)
            Try
                Dim after = CommonFormsubs.GetDashboardStats(2, user)
                Assert.Equal(1, after.TasksOverDueUser)
                Assert.Equal(before.TasksOverDueTotal + 1, after.TasksOverDueTotal)
                Assert.Equal(1, after.CountPurchaseOrdersUser)
                Assert.Equal(30.5D, after.ValuePurchaseOrdersUser)
                Assert.Equal(before.ValuePurchaseOrdersTotal + 30.5D, after.ValuePurchaseOrdersTotal)
                Assert.Equal(1, after.CountOverdueUser)
                Assert.Equal(120D, after.ValueOverdueUser)
                Assert.Equal(1, after.CountAwaitingPaymentUser)
                Assert.Equal(0, after.CountInProgressUser)
            Finally
                Sql("DELETE FROM tblTask WHERE UserID = @p0", user)
                Sql("DELETE d FROM tblJobDetail d JOIN tblJobSection s ON s.ID = d.JobSectionID WHERE s.JobHeaderID = @p0", id)
                Sql("DELETE FROM tblJobSection WHERE JobHeaderID = @p0", id)
                Sql("DELETE FROM tblJobHeader WHERE ID = @p0", id)
                Sql("DELETE FROM tblPurchaseOrderDetail WHERE HeaderID = @p0", id)
                Sql("DELETE FROM tblPurchaseOrderHeader WHERE ID = @p0", id)
            End Try
        End Sub

        <Fact>
        Public Sub MultiInvoice_RaisesOneInvoicePerClientOverTheListedJobs()
            LedgerDb.Connect()
            Dim user = "LG" & New Random().Next(99999999)
            Dim first = 920000 + New Random().Next(89990)
            Dim jobs = {first, first + 1, first + 2}
            For Each j In jobs
                Sql("INSERT INTO tblJobHeader (ID, BranchID, TypeOfJob, ClientID, DateCompleted) VALUES (@p0, 1, 'S', @p1, NOW())", j, If(j = first + 2, "LGB", "LGA"))
                Sql("INSERT INTO tblJobSection (JobHeaderID) VALUES (@p0); INSERT INTO tblJobDetail (JobSectionID, ValueNet, ValueVAT, ValueGross) VALUES (LAST_INSERT_ID(), 10, 2, 12)", j)
            Next
            Try
                Assert.True(CommonFormsubs.CreateMultiInvoiceTables(1, New Date(2024, 8, 1), String.Join(",", jobs), "P"c, user, True))
                Dim numberOf = Function(j As Integer) CInt(Sql("SELECT InvoiceNumber FROM tblJobHeader WHERE ID = @p0 AND PaymentStatus = 'P' AND InvoiceDate = '2024-08-01'", j))
                Assert.Equal(numberOf(first), numberOf(first + 1))
                Assert.NotEqual(numberOf(first), numberOf(first + 2))
                Assert.Equal(24D, CDec(Sql("SELECT SUM(ValueGross) FROM tblMultiInvoice WHERE UserID = @p0 AND InvoiceNumber = @p1", user, numberOf(first))))
                Assert.Equal(3L, Sql("SELECT COUNT(*) FROM tblMultiInvoice WHERE UserID = @p0", user))
            Finally
                Sql("DELETE FROM tblMultiInvoice WHERE UserID = @p0", user)
                For Each j In jobs
                    Sql("DELETE d FROM tblJobDetail d JOIN tblJobSection s ON s.ID = d.JobSectionID WHERE s.JobHeaderID = @p0", j)
                    Sql("DELETE FROM tblJobSection WHERE JobHeaderID = @p0", j)
                    Sql("DELETE FROM tblJobHeader WHERE ID = @p0", j)
                Next
            End Try
        End Sub

    End Class

End Namespace
