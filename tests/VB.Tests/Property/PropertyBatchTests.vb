Namespace PropertyArea

    ''' <summary>B3 (property management) of InsightBatchProcess: rent raised ahead of its due date, key-date tasks, the four consistency checks.</summary>
    <Collection("Batch")>
    Public Class PropertyBatchTests

        Public Sub New()
            Connect()
        End Sub

        ''' <summary>Monthly on the day of pDue, from six months back to three years on.</summary>
        Private Shared Function MonthlyRule(pDue As Date) As String
            Dim f = "MM/dd/yyyy 00:00:00"
            Return String.Format("<RecurrenceInfo Start=""{0}"" End=""{1}"" DayNumber=""{2}"" WeekOfMonth=""0"" Periodicity=""1"" Type=""2"" />",
                pDue.AddMonths(-6).ToString(f, Globalization.CultureInfo.InvariantCulture), pDue.AddYears(3).ToString(f, Globalization.CultureInfo.InvariantCulture), pDue.Day)
        End Function

        Private Shared Function Tasks(pPropertyID As Integer) As String()
            Return CommonFormsubs.GetTasks(pPropertyID.ToString, Nothing, "P"c, False, Nothing).Select(Function(t) t.TaskDetails & "|" & t.Status & t.Priority).ToArray
        End Function

        ''' <summary>Runs the batch with property management on (and rent as invoices when asked), restoring both settings.</summary>
        Private Shared Function RunWithPropertyManagement(Optional pInvoices As Boolean = False) As String
            Sql("UPDATE tblSettings SET SettingValue = 'TRUE' WHERE SettingName = 'EnablePropertyManagement'")
            If pInvoices Then Sql("UPDATE tblSettings SET SettingValue = 'TRUE' WHERE SettingName = 'CreateInvoicesForRentDue'")
            Try
                Return Run()
            Finally
                Sql("UPDATE tblSettings SET SettingValue = 'FALSE' WHERE SettingName IN ('EnablePropertyManagement', 'CreateInvoicesForRentDue')")
            End Try
        End Function

        <Fact>
        Public Sub B3_RentIsRaisedOnceAhead_KeyDatesAndChecksBecomeTasks()
            Dim tenant = NewTenant("Tenant Rose"), due = Today.AddDays(5)
            Dim rented = NewProperty("Rented " & tenant), vacant = NewProperty("Vacant " & tenant), closed = NewProperty("Closed " & tenant, "Sold")
            Dim nobody = NewProperty("Nobody " & tenant), twice = NewProperty("Twice " & tenant)
            Dim tenancy = NewTenancy(rented.ID, pEnd:=Today.AddDays(60), pRent:=650D, pRule:=MonthlyRule(due))
            tenancy.AddUpdateTenancyTenants("SYSTEM", tenant)
            NewTenancy(closed.ID, pEnd:=Today.AddDays(200)).AddUpdateTenancyTenants("SYSTEM", tenant)
            NewTenancy(nobody.ID, pEnd:=Today.AddYears(1))
            For i = 1 To 2
                NewTenancy(twice.ID).AddUpdateTenancyTenants("SYSTEM", tenant)
            Next
            Dim all = {rented.ID, vacant.ID, closed.ID, nobody.ID, twice.ID}
            Try
                Dim output = RunWithPropertyManagement()
                Assert.Contains("Recurring Income ID", output)
                Const Income As String = "SELECT CONCAT_WS('|', ClientID, ClientName, IncomeType, Ref, ValueGross, PaymentStatus, DATE(InvoiceDate)) FROM tblIncome WHERE PropertyID = @p0"
                Assert.Equal(String.Join("|", tenant, "Tenant Rose", "Rent", "Rented " & tenant, "650.0000", "O", due.ToString("yyyy-MM-dd")), Sql(Income, rented.ID))
                Dim read As New TenancyDetails With {.ID = tenancy.ID}
                read.GetDetails(Nothing)
                Assert.Equal(due, read.LastPaymentRecordDate)
                Assert.Equal(DBNull.Value, Sql("SELECT LockUser FROM tblProperty WHERE ID = @p0", rented.ID))
                Assert.Equal({"Rented " & tenant & "- Tenant Rose Tenancy End|AH"}, Tasks(rented.ID))
                Assert.Equal({"Vacant " & tenant & "- Active Property without an Active Tenancy|AH"}, Tasks(vacant.ID))
                Assert.Equal({"Closed " & tenant & "- Non-Active Property with an Active Tenancy starting " & Today.AddMonths(-3).ToString & "|AH"}, Tasks(closed.ID))
                Assert.Equal({"Nobody " & tenant & "- Active Tenancy starting " & Today.AddMonths(-3).ToString & " with no Tenant Details. Please Add Tenant Details|AH"}, Tasks(nobody.ID))
                Assert.Equal({"Twice " & tenant & "- Property with Multiple Active Tenancies'|AH"}, Tasks(twice.ID))

                RunWithPropertyManagement()
                Assert.Equal(1L, Sql("SELECT COUNT(*) FROM tblIncome WHERE PropertyID = @p0", rented.ID))
                Assert.Single(Tasks(vacant.ID))
            Finally
                CommonFormsubs.DeleteTasks("P"c, "A"c)
                Remove(all, tenant)
            End Try
        End Sub

        <Fact>
        Public Sub B3_PropertyManagementOff_LeavesRentAndTasksAlone()
            Dim tenant = NewTenant("Tenant Ian")
            Dim rented = NewProperty("Off " & tenant)
            NewTenancy(rented.ID, pRent:=500D, pRule:=MonthlyRule(Today.AddDays(1))).AddUpdateTenancyTenants("SYSTEM", tenant)
            Try
                Run()
                Assert.Equal(0L, Sql("SELECT COUNT(*) FROM tblIncome WHERE PropertyID = @p0", rented.ID))
                Assert.Empty(Tasks(rented.ID))
            Finally
                Remove({rented.ID}, tenant)
            End Try
        End Sub

        <Fact>
        Public Sub B3_RentAsInvoice_RaisesAZeroRatedJobForTheTenant()
            Dim tenant = NewTenant("Tenant Una"), due = Today.AddDays(3)
            Dim rented = NewProperty("Invoiced " & tenant)
            NewTenancy(rented.ID, pRent:=700D, pRule:=MonthlyRule(due)).AddUpdateTenancyTenants("SYSTEM", tenant)
            Dim job = 0
            Try
                Assert.Contains("Recurring Job Added", RunWithPropertyManagement(True))
                job = CInt(Sql("SELECT ID FROM tblJobHeader WHERE PropertyID = @p0", rented.ID))
                Dim read As New Job With {.Id = job}
                read.Read("SYSTEM", Nothing)
                Assert.Equal((tenant, due.ToString("dd MMM yy") & " Rent for Invoiced " & tenant & " from Tenant Una", 700D, 0D), (read.OrgId, read.Ref, read.JobSections(0).JobDetails(0).ValueGross, read.VATRate))
            Finally
                CommonFormsubs.DeleteTasks("P"c, "A"c)
                JobTests.Remove(job)
                Sql("DELETE FROM tblHistory WHERE JobID = @p0", job)
                Remove({rented.ID}, tenant)
            End Try
        End Sub

    End Class

End Namespace
