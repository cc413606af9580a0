Imports System.Data.SqlClient
Imports System.Net

Namespace People

    ''' <summary>I14: client sites (geocoded through the web stand-in), rotas and timesheets through InsightCommon's ClientSection, TimeSheet* and CommonFormsubs.</summary>
    <Collection("Batch")>
    Public Class TimesheetTests

        ''' <summary>Monday of ISO week 11 (odd); the week after is even.</summary>
        Private Shared ReadOnly Monday As New Date(2024, 3, 11)
        Private Shared ReadOnly WebStub As String = (If(Environment.GetEnvironmentVariable("WEBSTUB_URL"), "http://127.0.0.1:8089")).TrimEnd("/"c) & "/"

        Public Sub New()
            gConn = BatchRun.Conn & ";MultipleActiveResultSets=true"
            gUser.ID = "SYSTEM"
            gVATRate_Standard = 20D
            gDefault_ISOCountryCode = "GBR"
        End Sub

        Private Shared Function NewSection(pOrgID As String) As ClientSection
            Dim section As New ClientSection With {.Type = "C"c, .OrgID = pOrgID, .AddressLine1 = "2 Mill Road", .AddressLine2 = "Testtown", .Title = "Main site",
                .ScheduleType = "O"c, .OddMonHours = 2, .OddMonMins = 30, .Number1 = 1.5D}
            section.Add("SYSTEM")
            Return section
        End Function

        ''' <summary>Rota rows as the rota screen keeps them: week O/E, day 1 = Monday, hours.</summary>
        Private Shared Sub AddRota(pSectionID As Integer, pEmployeeID As String, pEffective As Date, pWeek As String, pDay As Integer, pHours As String)
            Sql("INSERT INTO tblRota (ClientSectionID, EffectiveFrom, EmployeeID, WeekType, DayOfWeek, Hours, Rate) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, 'STD')",
                pSectionID, pEffective, pEmployeeID, pWeek, pDay, pHours)
        End Sub

        Private Shared Sub Remove(pSection As ClientSection, pEmployeeID As String)
            Sql("DELETE FROM tblTimesheet WHERE EmployeeID = @p0", pEmployeeID)
            pSection.Delete("SYSTEM")
            OrgTests.RemovePeople(pEmployeeID)
        End Sub

        Private Shared Function Week(pEmployeeID As String, pMonday As Date, ByRef pLocked As List(Of Boolean)) As DataRow
            Return CommonFormsubs.GetTimesheetsforWeek("E"c, 0, pEmployeeID, pMonday, Nothing, pLocked).Rows.Cast(Of DataRow).Single
        End Function

        <Fact>
        Public Sub I14_ClientSection_GeocodedAddUpdateAndDelete()
            Dim postcode = "ZZ" & New Random().Next(10, 99).ToString & " 7QX"
            Using client As New WebClient
                client.Headers(HttpRequestHeader.ContentType) = "application/json"
                client.UploadString(WebStub & "_admin/places", "{""address"":""2 Mill Road, Testtown " & postcode & """,""postcode"":""" & postcode & """,""country"":""GB"",""lat"":53.8008,""lng"":-1.5491}")
            End Using
            NorteVo.Addressing.GeocodeURL = WebStub & "maps/api/geocode/json"
            NorteVo.Addressing.GoogleApiKey = "maps-key"
            Dim org = Key("C")
            Dim section As New ClientSection With {.Type = "C"c, .OrgID = org, .AddressLine1 = "2 Mill Road", .AddressLine3 = " ", .Postcode = postcode, .Title = "Depot",
                .ScheduleType = "O"c, .OddMonHours = 2, .OddMonMins = 30, .EvenSunHours = 1, .Number1 = 1.5D}
            Assert.True(section.getLatLong())
            Dim id = section.Add("SYSTEM")
            Try
                Dim read As New ClientSection With {.ID = id}
                read.GetDetails()
                Assert.Equal((53.8008D, -1.5491D, "Depot", "Active"), (read.Latitude, read.Longitude, read.Title, read.Status))
                Assert.Equal((org, 30, 1, 1.5D, "O"c), (read.OrgID, read.OddMonMins, read.EvenSunHours, read.Number1, read.ScheduleType))
                read.Status = "Closed"
                read.Update("SYSTEM")
                read.GetDetails()
                Assert.Equal("Closed", read.Status)
                Dim owner As New InsightCommon.Org With {.ID = org}
                owner.Read(Nothing, 0)
                Assert.Equal({id}, owner.ClientSectionIDs)
            Finally
                Assert.True(section.Delete("SYSTEM"))
            End Try
            Assert.False(section.Delete("SYSTEM"))
        End Sub

        <Fact>
        Public Sub I14_Timesheets_FromRotaToWeeklyGridAndBack()
            Dim employee = OrgTests.NewPerson(Key("Cl"), "Cleo", pType:="Staff")
            Dim section = NewSection(Key("C"))
            Try
                AddRota(section.ID, employee, Monday, "O", 1, "03:00")
                AddRota(section.ID, employee, Monday, "O", 3, "02:30")
                AddRota(section.ID, employee, Monday, "E", 2, "04:00")
                CommonFormsubs.CopyOddWeekOrgRota(section.ID, Monday)
                For Each start In {Monday, Monday.AddDays(7), Monday}
                    Assert.True(CommonFormsubs.CreateWeeklyTimesheet(1, start, "SYSTEM", section.ID))
                Next
                Dim locked As List(Of Boolean) = Nothing
                Dim row = Week(employee, Monday.AddDays(7), locked)
                Assert.Equal((New TimeSpan(3, 0, 0), New TimeSpan(2, 30, 0), True), (CType(row("MonHours"), TimeSpan), CType(row("WedHours"), TimeSpan), IsDBNull(row("TueID"))))
                row = Week(employee, Monday, locked)
                Assert.Equal(("W", section.ID, section.OrgID, "Main site"), (CStr(row("Type")), CInt(row("ClientSectionID")), CStr(row("OrgID")), CStr(row("Narrative"))))
                Assert.False(locked(0))
                Assert.Equal(employee, CStr(CommonFormsubs.GetTimesheetsforWeek("C"c, section.ID, Nothing, Monday, Nothing, locked).Rows.Cast(Of DataRow).Single()("EmployeeID")))

                Dim entry As New TimeSheetWeeklyClientSiteEntry With {.EmployeeID = employee, .Type = "W"c, .WeekStartingDate = Monday, .OrgID = section.OrgID,
                    .ClientSectionID = section.ID, .Narrative = "Main site", .Rate = "STD", .MonID = CInt(row("MonID")), .MonHours = New TimeSpan(4, 15, 0),
                    .MonStatus = CInt(row("MonStatus")), .MonRowVersion = CStr(row("MonRowVersion")), .FriHours = New TimeSpan(1, 0, 0)}
                Dim readVersion = entry.MonRowVersion
                Assert.True(entry.AddUpdateDelete(DataRowState.Modified, "15"))
                Assert.Equal(CInt(row("MonID")), entry.MonID)
                row = Week(employee, Monday, locked)
                Assert.Equal((New TimeSpan(4, 15, 0), New TimeSpan(1, 0, 0), entry.FriID), (CType(row("MonHours"), TimeSpan), CType(row("FriHours"), TimeSpan), CInt(row("FriID"))))
                Assert.True(entry.AddUpdateDelete(DataRowState.Modified, "15"))
                entry.MonRowVersion = readVersion
                Dim stale = Assert.ThrowsAny(Of Exception)(Function() entry.AddUpdateDelete(DataRowState.Modified, "1"))
                Assert.Equal("Record Not Updated as it was changed by someone else", stale.Message)

                entry.AddUpdateDelete(DataRowState.Deleted, "5")
                Assert.Equal(0, entry.FriID)
                Assert.True(IsDBNull(Week(employee, Monday, locked)("FriID")))
            Finally
                Remove(section, employee)
            End Try
        End Sub

        <Fact>
        Public Sub Rota_CopiedToANewDateOnceAndDeletedByDate()
            Dim employee = OrgTests.NewPerson(Key("Ro"), "Rita", pType:="Staff")
            Dim section = NewSection(Key("C"))
            Dim later = Monday.AddDays(28)
            Try
                AddRota(section.ID, employee, Monday, "O", 1, "03:00")
                Assert.True(CommonFormsubs.CopyRotaToNewEffectiveDate(Nothing, "SYSTEM", section.ID, later))
                Assert.Throws(Of SqlException)(Function() CommonFormsubs.CopyRotaToNewEffectiveDate(Nothing, "SYSTEM", section.ID, later))
                Using dates As New DevExpress.XtraEditors.ComboBoxEdit
                    CommonFormsubs.LoadClientSectionRotaDatesCBO("SYSTEM", dates, section.ID)
                    Assert.Equal({later.ToShortDateString, Monday.ToShortDateString}, dates.Properties.Items.Cast(Of Object).Select(Function(i) CStr(i)).ToArray)
                    Assert.True(CommonFormsubs.DeleteRotaByDate(1, "SYSTEM", section.ID, later))
                    CommonFormsubs.LoadEmployeeRotaDatesCBO("SYSTEM", dates, employee)
                    Assert.Equal({Monday.ToShortDateString}, dates.Properties.Items.Cast(Of Object).Select(Function(i) CStr(i)).ToArray)
                End Using
            Finally
                Remove(section, employee)
            End Try
        End Sub

        <Fact>
        Public Sub BankHolidayAndLockedDays_CountAsHolidayAndCannotChange()
            Dim employee = OrgTests.NewPerson(Key("Bh"), "Ben", pType:="Staff")
            Dim section = NewSection(Key("C"))
            Try
                AddRota(section.ID, employee, Monday, "O", 1, "03:00")
                AddRota(section.ID, employee, Monday, "O", 2, "02:30")
                CommonFormsubs.CreateWeeklyTimesheet(1, Monday, "SYSTEM", section.ID)
                Assert.True(CommonFormsubs.CreateBankHolidayTimesheet(1, Monday, "SYSTEM"))
                Dim worked, paid, unpaid, sick, maternity, worked12, sick12, maternity12 As Decimal
                CommonFormsubs.GetEmployeeAbsenceHours(Nothing, employee, Monday, Monday.AddDays(6), worked, paid, unpaid, sick, maternity, worked12, sick12, maternity12, Monday.AddDays(7), 2D)
                Assert.Equal((2.5D, 3D, 0D, 2.5D), (worked, paid, unpaid, worked12))
                Assert.True(CommonFormsubs.CheckTimesheetEntryExists(Monday.AddHours(9), employee, "Bank Holiday"))

                Dim locked As List(Of Boolean) = Nothing
                Dim row = CommonFormsubs.GetTimesheetsforWeek("E"c, 0, employee, Monday, "W"c, locked).Rows(0)
                Dim tuesday As New TimeSheetEntry With {.ID = CInt(row("TueID")), .Status = 5}
                Assert.NotNull(tuesday.LockUnlock(Nothing))
                CommonFormsubs.GetTimesheetsforWeek("E"c, 0, employee, Monday, Nothing, locked)
                Assert.Equal({False, True, False}, locked.Take(3).ToArray)
                Dim change As New TimeSheetWeeklyClientSiteEntry With {.EmployeeID = employee, .Type = "W"c, .WeekStartingDate = Monday, .ClientSectionID = section.ID,
                    .TueID = tuesday.ID, .TueHours = New TimeSpan(9, 0, 0), .TueStatus = 5}
                Assert.ThrowsAny(Of Exception)(Function() change.AddUpdateDelete(DataRowState.Deleted, "2"))
                Assert.True(CommonFormsubs.ReconcileEmployeeTimesheetException("SYSTEM", tuesday.ID, True, "Agreed"))
                Assert.Equal("Agreed", Sql("SELECT ReconciledNarrative FROM tblTimesheet WHERE ID = @p0 AND Reconciled = 1", tuesday.ID))
            Finally
                Remove(section, employee)
            End Try
        End Sub

        <Fact>
        Public Sub ExtraHours_GoOnTheClientsOpenInvoiceAtItsPrice()
            Dim client = Key("X")
            Dim line As New JobDetail With {.Status = "A", .InvoiceRef = "Cleaning", .Quantity = 10, .UnitPrice = 12D, .ValueNet = 120D, .VATRate = 20D, .ValueVAT = 24D, .ValueGross = 144D}
            Dim job As New Job With {.BranchID = 1, .TypeOfJob = "P"c, .Ref = "March cleaning", .OrgId = client, .ISOCurrencyCode = "GBP", .BaseISOCurrencyCode = "GBP", .VATRate = 20D,
                .JobSections = New List(Of JobSection) From {New JobSection With {.Narrative = "Site", .JobDetails = New List(Of JobDetail) From {line}}}}
            Dim id = job.Add("SYSTEM", Nothing, "Single", False)
            Try
                Dim jobId, detailId As Integer
                CommonFormsubs.UpdateExtraHoursOnActiveInvoice("E1", Monday, client, 0, "Extra clean", New TimeSpan(1, 30, 0), jobId, detailId)
                Assert.Equal(id, jobId)
                CommonFormsubs.UpdateExtraHoursOnActiveInvoice("E1", Monday, client, 0, "Extra clean", New TimeSpan(2, 0, 0), jobId, detailId)
                Dim extra As New Job With {.Id = id}
                extra.Read("SYSTEM", Nothing)
                Dim added = extra.JobSections.Single.JobDetails.Single(Function(d) d.ID = detailId)
                Assert.Equal((2D, 12D, 24D, 4.8D, 28.8D), (added.Quantity, added.UnitPrice, added.ValueNet, added.ValueVAT, added.ValueGross))
                Dim none, noDetail As Integer
                CommonFormsubs.UpdateExtraHoursOnActiveInvoice("E1", Monday, Key("X"), 0, "Extra", New TimeSpan(1, 0, 0), none, noDetail)
                Assert.Equal((0, 0), (none, noDetail))
            Finally
                job.Delete("SYSTEM", False, True, True)
            End Try
        End Sub

        <Fact>
        Public Sub CreditNote_RedeemedInPartThenInFull()
            Dim note = New Random().Next(900000000, 999999999)
            Sql("INSERT INTO tblCreditNote (ID, OrgID, Status) VALUES (@p0, 'CN', 'O')", note)
            Sql("INSERT INTO tblCreditNoteDetail (CreditNoteID, TranDate, TransAmount) VALUES (@p0, NOW(), 50)", note)
            Dim detail = CInt(Sql("SELECT ID FROM tblCreditNoteDetail WHERE CreditNoteID = @p0", note))
            Try
                CommonFormsubs.RedeemCreditNote(note, detail, -30D, "P"c, 101)
                CommonFormsubs.RedeemCreditNote(note, detail, -20D, "F"c, 102)
                Assert.Equal("F", Sql("SELECT Status FROM tblCreditNote WHERE ID = @p0", note))
                Assert.Equal("-50.0000/102", Sql("SELECT CONCAT(RedeemAmount, '/', RedeemInvoiceNumber) FROM tblCreditNoteDetail WHERE ID = @p0", detail))
                ' A redemption that fails (an amount beyond SmallMoney) is reported in a message box, closed here as the user would, and then passed on.
                Dim user As New Windows.Forms.Timer With {.Interval = 50}
                AddHandler user.Tick, Sub() Windows.Forms.Application.OpenForms.Cast(Of Windows.Forms.Form)().FirstOrDefault(Function(f) f.Modal)?.Close()
                user.Start()
                Try
                    Assert.ThrowsAny(Of Exception)(Sub() CommonFormsubs.RedeemCreditNote(note, detail, -300000D, "F"c, 103))
                Finally
                    user.Dispose()
                End Try
            Finally
                Sql("DELETE FROM tblCreditNoteDetail WHERE CreditNoteID = @p0", note)
                Sql("DELETE FROM tblCreditNote WHERE ID = @p0", note)
            End Try
        End Sub

        <Fact>
        Public Sub RespPharmacistStatus_IsTheLatestSignInWithItsAbsence()
            Dim branch = New Random().Next(900000, 999999)
            Try
                For Each start In {Now.AddHours(-30), Now.AddHours(-2)}
                    Dim signIn As New RespPharmacist With {.BranchID = branch, .RPID = "RP" & start.Hour, .RPName = "Pat", .StartTime = start}
                    signIn.AddUpdate("SYSTEM", New PharmacistEnhancedServices)
                Next
                Dim rpid As String = Nothing, id, absenceId As Integer, started, ended, absentFrom, absentTo As Date, reason As String = Nothing
                CommonFormsubs.GetRespPharamacistStatus(Nothing, branch, rpid, id, started, ended, absenceId, absentFrom, absentTo, reason)
                Assert.Equal(("RP" & Now.AddHours(-2).Hour, Date.MinValue, 0), (rpid, ended, absenceId))
                Dim away As New RespPharmacistAbsence With {.RPRecordID = id, .AbsenceStart = Now.AddMinutes(-30), .Reason = "Lunch"}
                away.AddUpdate("SYSTEM")
                CommonFormsubs.GetRespPharamacistStatus(Nothing, branch, rpid, id, started, ended, absenceId, absentFrom, absentTo, reason)
                Assert.Equal(("Lunch", Date.MinValue), (reason, absentTo))
                Assert.True(absenceId > 0)
            Finally
                Sql("DELETE a FROM tblRespPharmacistAbsence a JOIN tblRespPharmacist r ON r.ID = a.RPRecordID WHERE r.BranchID = @p0", branch)
                Sql("DELETE FROM tblPharmacistEnhancedServices WHERE BranchID = @p0", branch)
                Sql("DELETE FROM tblRespPharmacist WHERE BranchID = @p0", branch)
            End Try
        End Sub

    End Class

End Namespace
