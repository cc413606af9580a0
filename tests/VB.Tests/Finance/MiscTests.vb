Namespace Finance

    ''' <summary>The batch-entry completion, timesheet double lock, minimum-wage pay rate batch and the current vehicle and customer service lists.</summary>
    Public Class MiscTests

        <Fact>
        Public Sub CompleteUserBatch_ConfirmsOnlyThatUsersEntries()
            Dim branch = FinanceDb.Connect()
            Dim user = "F" & branch
            Try
                Dim mine As New Income With {.BranchID = branch, .TypeOfIncome = "V"c, .IncomeType = "Sales", .InvoiceDate = New Date(2006, 1, 1), .ClientName = "Batch",
                    .ValueNet = 10D, .ValueGross = 10D, .PaymentStatus = "O"c, .PaymentMethod = "B"c, .AdjustmentType = " "c, .ISOCurrencyCode = "GBP"}
                Dim id = mine.Add(user, Nothing, "Batch", "GBP", "Client")
                Dim other = mine.Add("G" & branch, Nothing, "Batch", "GBP", "Client")
                CommonFormsubs.CompleteUserBatch(user)
                Assert.Equal("Y", Sql("SELECT ConfirmedEntry FROM tblIncome WHERE ID = @p0", id))
                Assert.Equal("N", Sql("SELECT ConfirmedEntry FROM tblIncome WHERE ID = @p0", other))
            Finally
                FinanceDb.Clean(branch)
            End Try
        End Sub

        <Fact>
        Public Sub DoubleLockTimesheets_LocksUpToTheDateAndNeverMovesBack()
            Dim employee = "F" & FinanceDb.Connect()
            Sql("INSERT INTO tblTimesheet (EmployeeID, Date, Status) VALUES (@p0, '1990-01-05', 1), (@p0, '1990-01-09', 1)", employee)
            Try
                CommonFormsubs.DoubleLockTimesheets("SYSTEM", New Date(1990, 1, 7))
                Assert.Equal(New Date(1990, 1, 7), CommonFormsubs.GetTimesheetDoubleLockedDate())
                Assert.Equal("9,1", Sql("SELECT GROUP_CONCAT(Status ORDER BY Date) FROM tblTimesheet WHERE EmployeeID = @p0", employee))
                Assert.Throws(Of SqlClient.SqlException)(Sub() CommonFormsubs.DoubleLockTimesheets("SYSTEM", New Date(1990, 1, 1)))
            Finally
                Sql("DELETE FROM tblTimesheet WHERE EmployeeID = @p0", employee)
                Sql("DELETE FROM tblSettings WHERE SettingName = 'TimesheetDoubleLockedDate'")
            End Try
        End Sub

        <Fact>
        Public Sub BatchUpdatePayRates_PreviewsThenRaisesHourlyRatesBelowTheMinimumWage()
            Dim branch = FinanceDb.Connect()
            Dim employee = "F" & branch
            Sql("INSERT INTO tblThirdParty (ID, Surname, Forename, DateOfBirth, BranchID) VALUES (@p0, 'Low', 'Paid', @p1, @p2)", employee, Today.AddYears(-30), branch)
            Sql("INSERT INTO tblThirdParty (ID, Surname, Forename, DateOfBirth, BranchID) VALUES (@p0, 'On', 'Salary', @p1, @p2)", employee & "S", Today.AddYears(-30), branch)
            Sql("INSERT INTO tblEmployeePayRate (EmployeeID, EffectiveStartDate, AnnualSalary, HourlyRateStd, HourlyRateOT1, HourlyRateOT2) VALUES (@p0, '2020-01-01', NULL, 5, 7.5, 10), (@p1, '2020-01-01', 30000, 0, 0, 0)", employee, employee & "S")
            Try
                Dim minimum = CDec(Sql("SELECT PayRate FROM tblMinimumWageRate WHERE Apprentice = 0 AND EffectiveDate <= CURDATE() AND AgeUpTo >= 30 ORDER BY EffectiveDate DESC, AgeUpTo LIMIT 1"))
                Dim preview = CommonFormsubs.BatchUpdatePayRates(branch, "Preview", "SYSTEM", True, False, False, False).Tables(0)
                Assert.Equal(minimum, CDec(Assert.Single(preview.Rows)("NewRateStd")))
                Assert.Equal(1L, Sql("SELECT COUNT(*) FROM tblEmployeePayRate WHERE EmployeeID = @p0", employee))
                CommonFormsubs.BatchUpdatePayRates(branch, "Update", "SYSTEM", True, False, False, False)
                Assert.Equal(Math.Round(7.5D * minimum / 5D, 4), CDec(Sql("SELECT HourlyRateOT1 FROM tblEmployeePayRate WHERE EmployeeID = @p0 AND EffectiveEndDate IS NULL", employee)))
                Assert.Equal(10D, CDec(Sql("SELECT HourlyRateOT2 FROM tblEmployeePayRate WHERE EmployeeID = @p0 AND EffectiveStartDate = CURDATE()", employee)))
                Assert.Equal(0, CommonFormsubs.BatchUpdatePayRates(branch, "Preview", "SYSTEM", True, False, False, False).Tables(0).Rows.Count)
            Finally
                Sql("DELETE FROM tblEmployeePayRate WHERE EmployeeID IN (@p0, @p1)", employee, employee & "S")
                Sql("DELETE FROM tblThirdParty WHERE ID IN (@p0, @p1)", employee, employee & "S")
            End Try
        End Sub

        <Fact>
        Public Sub CurrentVehiclesAndCustomerService_ListWhatIsCurrentAndTheOrgsCases()
            Dim branch = FinanceDb.Connect()
            Dim reg = "F" & branch, org = "O" & branch
            Sql("INSERT INTO tblVehicle (Registration, SaleDate) VALUES (@p0, NULL), (@p1, '2001-01-01')", reg, reg & "S")
            Sql("INSERT INTO tblCustomerService (Type, Priority, Status, OpenDate, OrgID, Subject) VALUES ('Complaint', 2, 'Open', '2006-01-01', @p0, 'Late'), ('Query', 1, 'Closed', '2006-02-01', @p0, 'Price')", org)
            Try
                Dim vehicles = CommonFormsubs.GetCurrentVehicles()
                Assert.Contains(reg, vehicles)
                Assert.DoesNotContain(reg & "S", vehicles)
                Dim cases = CommonFormsubs.GetCustomerServiceByOrg(org)
                Assert.Equal({"Price", "Late"}, cases.Select(Function(c) c.Subject))
                Assert.Equal(2, cases(1).Priority)
            Finally
                Sql("DELETE FROM tblVehicle WHERE Registration IN (@p0, @p1)", reg, reg & "S")
                Sql("DELETE FROM tblCustomerService WHERE OrgID = @p0", org)
            End Try
        End Sub

    End Class

End Namespace
