Imports System.Data.SqlClient

Namespace Staff

    ''' <summary>I13: staff, HR and payroll through InsightCommon's ThirdParty, absences, pay, training and pharmacy classes.</summary>
    Public Class StaffTests

        Private Shared ReadOnly Rnd As New Random()

        Public Sub New()
            gConn = BatchRun.Conn
            gUser.ID = "SYSTEM"
        End Sub

        Private Shared Function NewPerson(pType As String, pSurname As String) As ThirdParty
            Dim p As New ThirdParty With {.TypeOfPerson = pType, .Surname = pSurname, .Forename = "Sam", .Gender = "F"c, .AddressLine1 = "1 Mill Road", .Postcode = "LS1 1AA",
                .BranchID = 1, .Status = "Active", .DateofBirth = #5/17/1990#, .DateStarted = #1/6/2020#, .HolidayEntitlement = 28D, .JobTitle = "Dispenser",
                .EmailAddress = "sam@example.test", .Mobile = "07700 900001"}
            p.Add("SYSTEM", Nothing, Nothing)
            Return p
        End Function

        <Fact>
        Public Sub I13_Staff_AddWithKinAndPAYE_ReadUpdateCopyResetAndDelete()
            Dim surname = Key("Stf")
            Dim staff = NewPerson("Staff", surname)
            Dim kin = NewPerson("Contact", surname & "K")
            Dim copyID As String = Nothing
            Try
                Assert.Matches("^[0-9]+$", staff.ID)
                Call New EmployeeNextOfKin With {.EmployeeID = staff.ID, .NextOfKinID = kin.ID, .RelationShip = "Sister"}.Update("SYSTEM")
                Call New EmployeePAYEDetails With {.EmployeeID = staff.ID, .TaxCode = "1257L", .NICode = "A"c, .PaymentMethod = "B"c, .SortCode = "12-34-56", .WeekMonthOne = True}.Update("SYSTEM")

                Dim read As New ThirdParty With {.ID = staff.ID}
                read.GetDetails(Nothing, Nothing)
                Assert.Matches("^[0-9A-F]{16}$", read.Password)
                Assert.Equal(("Staff", surname, "F"c, 28D, "Dispenser", 1), (read.TypeOfPerson, read.Surname, read.Gender, read.HolidayEntitlement, read.JobTitle, read.BranchID))
                Assert.True(read.Age > 30)
                Dim k = read.EmployeeNextOfKins.Single
                Assert.Equal((kin.ID, "Sister", "Sam " & surname & "K", "07700 900001"), (k.NextOfKinID, k.RelationShip, k.Name, k.Mobile))
                Dim paye As New EmployeePAYEDetails With {.EmployeeID = staff.ID}
                paye.GetDetails()
                Assert.Equal(("1257L", "A"c, "B"c, True, False), (paye.TaxCode, paye.NICode, paye.PaymentMethod, paye.WeekMonthOne, paye.PaidasDirector))

                read.JobTitle = "Pharmacist"
                read.DateFinished = #3/31/2024#
                read.Update("SYSTEM", Nothing, Nothing)
                read.AppendThirdPartyNotes("Left to study")
                copyID = read.CopyAs("Applicant", "SYSTEM")
                Dim copy As New ThirdParty With {.ID = copyID}
                copy.GetDetails(Nothing, Nothing)
                Assert.Equal(("Applicant", "Pharmacist", #3/31/2024#, "Left to study"), (copy.TypeOfPerson, copy.JobTitle, copy.DateFinished, copy.Notes))
                Assert.True(read.ResetPassword())
                Assert.Matches("^[0-9A-F]{6}$", read.Password)
                Assert.Equal(read.Password, CStr(Sql("SELECT Password FROM tblThirdParty WHERE ID = @p0", staff.ID)))

                Assert.True(read.Delete("SYSTEM"))
                Assert.Equal(0L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM tblEmployeePAYEDetails WHERE EmployeeID = @p0", staff.ID)))
                Assert.True(kin.Delete("SYSTEM"))
            Finally
                For Each id In {staff.ID, kin.ID, copyID}
                    Sql("DELETE FROM tblEmployeeNextOfKin WHERE EmployeeID = @p0", id)
                    Sql("DELETE FROM tblEmployeePAYEDetails WHERE EmployeeID = @p0", id)
                    Sql("DELETE FROM tblThirdParty WHERE ID = @p0", id)
                Next
            End Try
        End Sub

        <Fact>
        Public Sub Delete_IsRefusedWhileTimesheetsRemain_InTheWordsThePersonScreenReads()
            Dim staff = NewPerson("Staff", Key("Ref"))
            Sql("INSERT INTO tblTimesheet (EmployeeID, Type, Date) VALUES (@p0, 'W', CURDATE())", staff.ID)
            Try
                Using c As New SqlConnection(gConn), cmd As New SqlCommand("uspDeleteThirdParty", c) With {.CommandType = CommandType.StoredProcedure}
                    cmd.Parameters.AddWithValue("@ID", staff.ID)
                    c.Open()
                    Dim ex = Assert.Throws(Of SqlException)(Sub() cmd.ExecuteNonQuery())
                    Dim start = ex.Message.IndexOf("constraint ") + 12
                    Assert.Equal("FK_tblTimesheet_tblThirdParty", ex.Message.Substring(start, ex.Message.IndexOf(". The conflict occurred in") - 1 - start))
                End Using
                Assert.Equal(1L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM tblThirdParty WHERE ID = @p0", staff.ID)))
            Finally
                Sql("DELETE FROM tblTimesheet WHERE EmployeeID = @p0", staff.ID)
                Sql("DELETE FROM tblThirdParty WHERE ID = @p0", staff.ID)
            End Try
        End Sub

        <Fact>
        Public Sub Absences_AreListedByOverlapWithTheirAppointment_AndDeletedWithIt()
            Dim emp = Key("E")
            Dim holiday As New EmployeeAbsence With {.EmployeeID = emp, .Type = "H"c, .StartDate = #8/5/2024#, .EndDate = #8/9/2024#, .Days = 5D, .Hours = New TimeSpan(7, 30, 0), .Notes = "Summer"}
            holiday.Update("SYSTEM", "Holiday")
            Dim sick As New EmployeeAbsence With {.EmployeeID = emp, .Type = "S"c, .StartDate = #9/2/2024#, .EndDate = #9/2/2024#, .Days = 1D}
            sick.Update("SYSTEM", "Sick")
            Try
                Assert.True(holiday.ID > 0 AndAlso sick.ID > holiday.ID)
                Dim person As New ThirdParty With {.ID = emp}
                person.GetEmployeeAbsences(#8/9/2024#, #8/31/2024#)
                Dim only = person.EmployeeAbsences.Single
                Assert.Equal((holiday.ID, "H"c, "Paid Holiday", 5D, New TimeSpan(7, 30, 0), "Summer"), (only.ID, only.Type, only.TypeDesc, only.Days, only.Hours, only.Notes))
                Assert.Equal(holiday.ID.ToString, CStr(Sql("SELECT Custom_LinkedID FROM tblAppointments WHERE UniqueID = @p0 AND Custom_AppointmentType = 'Absence'", only.AppointmentID)))

                only.EndDate = #8/12/2024#
                only.Days = 6D
                only.Update("SYSTEM", "Holiday")
                Assert.Equal(holiday.ID, only.ID)
                person.GetEmployeeAbsences(#8/1/2024#, #9/30/2024#)
                Assert.Equal({(holiday.ID, 6D, only.AppointmentID), (sick.ID, 1D, person.EmployeeAbsences(1).AppointmentID)},
                             person.EmployeeAbsences.Select(Function(a) (a.ID, a.Days, a.AppointmentID)).ToArray)

                Assert.True(only.Delete("SYSTEM"))
                Assert.False(only.Delete("SYSTEM"))
                Assert.Equal(0L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM tblAppointments WHERE UniqueID = @p0", only.AppointmentID)))
            Finally
                Sql("DELETE FROM tblAppointments WHERE Custom_AppointmentType = 'Absence' AND Custom_LinkedID IN (@p0, @p1)", holiday.ID.ToString, sick.ID.ToString)
                Sql("DELETE FROM tblEmployeeAbsence WHERE EmployeeID = @p0", emp)
            End Try
        End Sub

        <Fact>
        Public Sub AbsenceRequests_AreFilteredPendingOrChecked_AndReviewed()
            Dim emp = Key("E")
            Dim pending = CInt(Sql("INSERT INTO tblAbsenceRequest (EmployeeID, RequestTime, AbsenceStartDate, AbsenceEndDate, AbsenceDays, Status) VALUES (@p0, NOW(), '2024-10-07', '2024-10-08', 2, 'P'); SELECT LAST_INSERT_ID()", emp))
            Dim approved = CInt(Sql("INSERT INTO tblAbsenceRequest (EmployeeID, RequestTime, AbsenceStartDate, AbsenceEndDate, AbsenceDays, Status) VALUES (@p0, NOW() - INTERVAL 1 DAY, '2024-09-02', '2024-09-02', 1, 'A'); SELECT LAST_INSERT_ID()", emp))
            Try
                Dim person As New ThirdParty With {.ID = emp}
                Dim ids = Function(all As Boolean, pend As Boolean, checked As Boolean) person.GetAbsenceRequests(all, pend, checked).Rows.Cast(Of DataRow).Select(Function(r) CInt(r("ID"))).ToArray
                Assert.Equal({pending}, ids(False, True, False))
                Assert.Equal({approved}, ids(False, False, True))
                Assert.Equal({pending, approved}, ids(True, False, False))

                Dim review As New AbsenceRequest With {.ID = pending, .AbsenceStartDate = #10/7/2024#, .AbsenceEndDate = #10/7/2024#, .AbsenceDays = 1, .Status = "D"c,
                    .RequestNotes = "Wedding", .ReviewNotes = "Short staffed"}
                review.Update("SYSTEM")
                Assert.Empty(ids(False, True, False))
                Dim row = person.GetAbsenceRequests(False, False, True).Rows.Cast(Of DataRow).First
                Assert.Equal((pending, "D", "Short staffed", 1), (CInt(row("ID")), CStr(row("Status")), CStr(row("ReviewNotes")), CInt(row("AbsenceDays"))))
            Finally
                Sql("DELETE FROM tblAbsenceRequest WHERE EmployeeID = @p0", emp)
            End Try
        End Sub

        <Fact>
        Public Sub PayRates_EachEndsTheDayBeforeTheNextStarts()
            Dim emp = Key("E")
            Dim ends = Function() Sql("SELECT GROUP_CONCAT(IFNULL(DATE_FORMAT(EffectiveEndDate, '%Y-%m-%d'), '-') ORDER BY EffectiveStartDate) FROM tblEmployeePayRate WHERE EmployeeID = @p0", emp)
            Try
                Call New EmployeePayRate With {.EmployeeID = emp, .EffectiveStartDate = #4/1/2025#, .HourlyRateStd = 12.21D}.Update("SYSTEM")
                Call New EmployeePayRate With {.EmployeeID = emp, .EffectiveStartDate = #4/1/2024#, .HourlyRateStd = 11.44D, .HourlyRateOT1 = 17.16D}.Update("SYSTEM")
                Assert.Equal("2025-03-31,-", ends())
                Dim later = New EmployeePayRate With {.ID = CInt(Sql("SELECT ID FROM tblEmployeePayRate WHERE EmployeeID = @p0 AND EffectiveStartDate = '2025-04-01'", emp)),
                    .EmployeeID = emp, .EffectiveStartDate = #6/1/2025#, .HourlyRateStd = 12.5D}
                later.Update("BOSS")
                Assert.Equal("2025-05-31,-", ends())
                Assert.Equal("BOSS", CStr(Sql("SELECT ApprovedBy FROM tblEmployeePayRate WHERE ID = @p0", later.ID)))
                later.Delete("SYSTEM")
                Assert.Equal("-", ends())
            Finally
                Sql("DELETE FROM tblEmployeePayRate WHERE EmployeeID = @p0", emp)
            End Try
        End Sub

        <Fact>
        Public Sub Payslips_ReimportUpdatesTheSamePayslip_AndItsPDFMakesItValid()
            Dim emp = Key("E")
            Dim slip As New EmployeePayslip With {.EmployeeID = emp, .Reference = "01.01", .TaxYear = "2024/25", .TaxPeriod = 1, .PayslipDate = #4/28/2024#,
                .PaymentDate = #4/26/2024#, .GrossPay = 1500.5D, .NI = 50D, .Tax = 100D, .Net = 1350.5D, .Status = 129, .ImportBatchNumber = 7}
            slip.AddUpdate("SYSTEM")
            Try
                Assert.True(slip.ID > 0)
                Dim again As New EmployeePayslip With {.EmployeeID = emp, .Reference = "01.01", .TaxYear = "2024/25", .TaxPeriod = 1, .PayslipDate = #4/28/2024 6:00:00 PM#,
                    .GrossPay = 1600D, .Net = 1450D, .Status = 129, .ImportBatchNumber = 8}
                again.AddUpdate("SYSTEM")
                Assert.Equal(slip.ID, again.ID)
                again.PDFFileName = "Payslip 01.pdf"
                again.UpdatePDFFileName("SYSTEM")

                Dim read As New EmployeePayslip With {.ID = slip.ID}
                read.Read("SYSTEM")
                Assert.Equal((emp, 1S, 1600D, 1450D, "Payslip 01.pdf", 0S, 8, "SYSTEM"), (read.EmployeeID, read.TaxPeriod, read.GrossPay, read.Net, read.PDFFileName, read.Status, read.ImportBatchNumber, read.LastUpdatedUser))
                Assert.True(read.Delete())
                Assert.Equal(0L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM tblEmployeePayslip WHERE EmployeeID = @p0", emp)))
            Finally
                Sql("DELETE FROM tblEmployeePayslip WHERE EmployeeID = @p0", emp)
            End Try
        End Sub

        <Fact>
        Public Sub WagesImport_BatchIsDeleted_UnlessALineIsBeforeTheLockedDate()
            Dim batch = Rnd.Next(100000000, 999999999)
            Dim line As New WagesImport With {.BranchID = 1, .EmployeeID = Key("E"), .EmployeeName = "Sam Smith", .TaxYear = "2024/25", .TaxMonth = 1, .Date = #4/30/2024#,
                .GrossValue = 1500D, .Deductions = 150D, .NetValue = 1350D, .ImportBatchNumber = batch, .ISOCurrencyCode = "GBP", .LastUpdatedUser = "SYSTEM"}
            line.AddUpdate(True)
            line.Date = #2/15/1901#
            line.AddUpdate(True)
            Dim vatReturn = Sql("INSERT INTO tblVATReturn (StartDate, EndDate, Locked) VALUES ('1901-01-01', '1901-03-31', 1); SELECT LAST_INSERT_ID()")
            Try
                line.ID = CInt(Sql("SELECT ID FROM tblWagesImport WHERE ImportBatchNumber = @p0 AND Date < '1902-01-01'", batch))
                Dim ex = Assert.Throws(Of Exception)(Function() line.DeleteAllWagesImportByBatchNumber())
                Assert.Contains("before the locked date", ex.Message)
                line.Date = #5/31/2024#
                line.Reconciled = True
                line.AddUpdate(False)
                Assert.Equal(1L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM tblWagesImport WHERE ID = @p0 AND Date = '2024-05-31' AND Reconciled = 1 AND ReconciledDate IS NULL", line.ID)))
                Assert.Equal(0, line.DeleteAllWagesImportByBatchNumber())
                Assert.Equal(0L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM tblWagesImport WHERE ImportBatchNumber = @p0", batch)))
            Finally
                Sql("DELETE FROM tblVATReturn WHERE ID = @p0", vatReturn)
                Sql("DELETE FROM tblWagesImport WHERE ImportBatchNumber = @p0", batch)
            End Try
        End Sub

        <Fact>
        Public Sub TrainingLog_IsListedNewestFirst_ReadAndDeleted()
            Dim person As New ThirdParty With {.ID = Key("E")}
            Try
                Call New TrainingLog With {.ThirdPartyID = person.ID, .Type = "Course", .Title = "First aid", .TrainingDate = #3/1/2023#, .ExpiryDate = #3/1/2026#, .Cost = 120.5D}.AddUpdate("SYSTEM")
                Call New TrainingLog With {.ThirdPartyID = person.ID, .Type = "Online", .Title = "GDPR", .TrainingDate = #1/10/2024#, .Notes = "Passed", .FileName = "gdpr.pdf"}.AddUpdate("SYSTEM")
                person.GetTrainingLog()
                Assert.Equal({"GDPR", "First aid"}, person.TrainingLog.Select(Function(t) t.Title).ToArray)
                Assert.Equal((120.5D, #3/1/2026#), (person.TrainingLog(1).Cost, person.TrainingLog(1).ExpiryDate))
                Dim entry As New TrainingLog With {.ID = person.TrainingLog(0).ID}
                entry.Read()
                Assert.Equal(("Passed", "gdpr.pdf", 0D, Date.MinValue), (entry.Notes, entry.FileName, entry.Cost, entry.ExpiryDate))
                entry.Title = "GDPR refresher"
                entry.AddUpdate("SYSTEM")
                Assert.Equal(0, person.TrainingLog(1).Delete())
                person.GetTrainingLog()
                Assert.Equal("GDPR refresher", person.TrainingLog.Single.Title)
            Finally
                Sql("DELETE FROM tblTrainingLog WHERE ThirdPartyID = @p0", person.ID)
            End Try
        End Sub

        <Fact>
        Public Sub Device_IsShownThenDeactivatedOnce()
            Dim person As New ThirdParty With {.ID = Key("E")}
            Dim device = Guid.NewGuid()
            Sql("INSERT INTO tblEmployeeDevice (EmployeeID, DeviceID, ActivatedTime) VALUES (@p0, @p1, '2024-05-06 08:15:00')", person.ID, device.ToString)
            Try
                Assert.Equal("ID: " & device.ToString & " activated on 06-05-24 08:15", person.GetDeviceInfo())
                Assert.Equal(device.ToString, person.DeactivateDevice("SYSTEM"))
                Assert.Equal("", person.GetDeviceInfo())
                Assert.Equal("", person.DeactivateDevice("SYSTEM"))
            Finally
                Sql("DELETE FROM tblEmployeeDevice WHERE EmployeeID = @p0", person.ID)
            End Try
        End Sub

        <Fact>
        Public Sub ResponsiblePharmacist_KeepsOneServicesRowWithTheRecord_AndItsAbsences()
            Dim rpid = Key("R")
            Dim services As New PharmacistEnhancedServices With {.MURCount = 2, .NMSCount = 1, .TimeOfReading = #5/6/2024 9:00:00 AM#, .MinTemp = 2.5D, .MaxTemp = 7.75D}
            Dim rp As New RespPharmacist With {.BranchID = 2, .RPID = rpid, .RPName = "A Patel", .RPRegistrationNumber = "2054321", .StartTime = #5/6/2024 8:30:00 AM#}
            Dim rows = Function() Sql("SELECT GROUP_CONCAT(CONCAT_WS('/', r.ID, s.MURCount, s.MaxTemp, IFNULL(r.EndTime, '-'))) FROM tblRespPharmacist r JOIN tblPharmacistEnhancedServices s ON s.RPRecordID = r.ID WHERE r.RPID = @p0", rpid)
            Try
                rp.AddUpdate("SYSTEM", services)
                rp.ID = CInt(Sql("SELECT ID FROM tblRespPharmacist WHERE RPID = @p0", rpid))
                Assert.Equal(rp.ID & "/2/7.75/-", rows())
                Call New RespPharmacistAbsence With {.RPRecordID = rp.ID, .AbsenceStart = #5/6/2024 12:00:00 PM#, .AbsenceEnd = #5/6/2024 12:45:00 PM#, .Reason = "Lunch"}.AddUpdate("SYSTEM")
                services.MURCount = 3
                rp.EndTime = #5/6/2024 5:30:00 PM#
                rp.AddUpdate("SYSTEM", services)
                Assert.Equal(rp.ID & "/3/7.75/2024-05-06 17:30:00", rows())
                Assert.Equal("Lunch", CStr(Sql("SELECT Reason FROM tblRespPharmacistAbsence WHERE RPRecordID = @p0 AND TIMESTAMPDIFF(MINUTE, AbsenceStart, AbsenceEnd) = 45", rp.ID)))

                Dim reading As New PharmacistEnhancedServices With {.BranchID = 2, .StaffID = rpid, .AURHomeCount = 1, .MinTemp = 3D, .MaxTemp = 6D, .TempNotes = "Afternoon"}
                reading.AddUpdate("SYSTEM")
                Assert.Equal(1L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM tblPharmacistEnhancedServices WHERE StaffID = @p0 AND RPRecordID IS NULL AND TimeStamp > NOW() - INTERVAL 1 HOUR", rpid)))
            Finally
                Sql("DELETE FROM tblRespPharmacistAbsence WHERE RPRecordID = @p0", rp.ID)
                Sql("DELETE FROM tblPharmacistEnhancedServices WHERE StaffID = @p0", rpid)
                Sql("DELETE FROM tblRespPharmacist WHERE RPID = @p0", rpid)
            End Try
        End Sub

        <Fact>
        Public Sub Application_RecordsThePersonItBecameAndItsStatus()
            Dim temp = Key("T")
            Sql("INSERT INTO tblEmployeeApplication (TemporaryID, Surname, Status) VALUES (@p0, 'Jones', 'N')", temp)
            Try
                Call New EmployeeApplication With {.TemporaryID = temp, .ID = "P" & temp, .Status = "Accepted"}.Update("SYSTEM")
                Assert.Equal("P" & temp & "/A/SYSTEM", CStr(Sql("SELECT CONCAT_WS('/', ID, Status, LastUpdatedUser) FROM tblEmployeeApplication WHERE TemporaryID = @p0", temp)))
            Finally
                Sql("DELETE FROM tblEmployeeApplication WHERE TemporaryID = @p0", temp)
            End Try
        End Sub

    End Class

End Namespace
