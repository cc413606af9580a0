Imports RecurrenceInfo = DevExpress.XtraScheduler.RecurrenceInfo

''' <summary>B8 (quotations near or past their expiry become tasks) and B9 (billing and inspection appointments) of InsightBatchProcess.</summary>
<Collection("Batch")>
Public Class JobBatchTests

    Public Sub New()
        gConn = BatchRun.Conn & ";MultipleActiveResultSets=true"
        gUser.ID = "SYSTEM"
    End Sub

    Private Shared Function Tasks(pClient As String) As List(Of InsightCommon.Task)
        Return CommonFormsubs.GetTasks(pClient, Nothing, "I"c, False, Nothing).ToList
    End Function

    Private Shared Sub RemoveTasks(pClient As String)
        For Each t In Tasks(pClient)
            t.DeleteTask()
        Next
    End Sub

    Private Shared Function Quote(pClient As String, pReceived As Date, pValidDays As Integer) As Integer
        Dim q = JobTests.NewJob("Q"c, pClient)
        q.DateReceived = pReceived
        q.QuotationValidDays = pValidDays
        Return q.Add("SYSTEM", Nothing, "Single", False)
    End Function

    ''' <summary>Monthly on pDay from six months back to three years on.</summary>
    Private Shared Function MonthlyRule(pDay As Integer) As String
        Dim f = "MM/dd/yyyy 00:00:00"
        Return String.Format("<RecurrenceInfo Start=""{0}"" End=""{1}"" DayNumber=""{2}"" WeekOfMonth=""0"" Periodicity=""1"" Type=""2"" />",
            Today.AddMonths(-6).ToString(f, Globalization.CultureInfo.InvariantCulture), Today.AddYears(3).ToString(f, Globalization.CultureInfo.InvariantCulture), pDay)
    End Function

    Private Shared Function ReadJob(pID As Integer) As Job
        Dim job As New Job With {.Id = pID}
        job.Read("SYSTEM", Nothing)
        Return job
    End Function

    <Fact>
    Public Sub B8_QuotationsNearOrPastExpiry_BecomeTasks()
        Dim client = JobTests.NewClient()
        Dim soon = Quote(client, Today, 5), expired = Quote(client, Today.AddDays(-40), 30), later = Quote(client, Today, 60)
        Try
            Dim output = Run()
            Assert.Contains("Quotes Due to Expire Soon", output)
            Dim found = Tasks(client).OrderBy(Function(t) t.DueDate).Select(Function(t) (t.TaskDetails, t.DueDate, t.Priority)).ToArray
            Assert.Equal({("Quote " & expired & " Due to Expire Soon", Today.AddDays(-10), "H"c), ("Quote " & soon & " Due to Expire Soon", Today.AddDays(5), "H"c)}, found)
            Assert.Equal(("Expired", "Active", "Active"), (ReadJob(expired).Status, ReadJob(soon).Status, ReadJob(later).Status))
        Finally
            RemoveTasks(client)
            JobTests.Remove(soon) : JobTests.Remove(expired) : JobTests.Remove(later)
        End Try
    End Sub

    <Fact>
    Public Sub B9_BillingAppointment_SetsTheNextBillingDateAndAddsATaskBesideTheClientsOthers()
        Dim client = JobTests.NewClient()
        Dim id = JobTests.NewJob("X"c, client).Add("SYSTEM", Nothing, "Single", False)
        Dim quoteID = Quote(client, Today, 5)
        Dim appt As New Appointment, inspection As New Appointment
        CommonFormsubs.SaveRecurringCalendarEntry(0, MonthlyRule(15), appt, "Billing", Nothing, id.ToString, "Cleaning " & client)
        CommonFormsubs.SaveRecurringCalendarEntry(0, MonthlyRule(15), inspection, "Inspection", Nothing, id.ToString, "Check " & client)
        Try
            Dim output = Run()
            Assert.Contains("Billing Appointments Processed", output)
            Dim due = New Date(Today.AddDays(-1).Year, Today.AddDays(-1).Month, 15)
            If due < Today.AddDays(-1) Then due = due.AddMonths(1)
            Dim job = ReadJob(id)
            Assert.Equal(due, job.NextBillingDate)
            Dim found = Tasks(client).OrderBy(Function(t) t.TaskDetails).Select(Function(t) (t.TaskDetails, t.DueDate)).ToArray
            Assert.Equal({("Inspection Due: Check " & client, job.NextInspectionDate), ("Invoice Due: Cleaning " & client, due), ("Quote " & quoteID & " Due to Expire Soon", Today.AddDays(5))}, found)
            Assert.Equal(1, New Appointment With {.Custom_LinkedID = id.ToString, .Custom_AppointmentType = "Billing"}.Read(gConn))
        Finally
            appt.Delete(gConn) : inspection.Delete(gConn)
            RemoveTasks(client)
            JobTests.Remove(id) : JobTests.Remove(quoteID)
        End Try
    End Sub

    <Fact>
    Public Sub B9_InspectionOfClosedOrMissingJob_EndsTheRecurrence()
        Dim client = JobTests.NewClient()
        Dim closed = JobTests.NewJob("X"c, client)
        closed.Status = "Closed"
        Dim id = closed.Add("SYSTEM", Nothing, "Single", False)
        Dim missing = (2000000000 - id).ToString
        Dim entries = {New Appointment, New Appointment}
        CommonFormsubs.SaveRecurringCalendarEntry(0, MonthlyRule(1), entries(0), "Inspection", Nothing, id.ToString, "Closed " & client)
        CommonFormsubs.SaveRecurringCalendarEntry(0, MonthlyRule(1), entries(1), "Inspection", Nothing, missing, "Missing " & client)
        Try
            Dim output = Run()
            Assert.Contains("Job " & missing & "  is not on the database", output)
            For Each linked In {id.ToString, missing}
                Dim stored As New Appointment With {.Custom_LinkedID = linked, .Custom_AppointmentType = "Inspection"}
                stored.Read(gConn)
                Dim ended As New RecurrenceInfo
                ended.FromXml(stored.RecurrenceInfo)
                Assert.True(ended.End <= Now AndAlso ended.End > Today, linked & " ends " & ended.End.ToString)
            Next
            Assert.Equal(Nothing, ReadJob(id).NextInspectionDate)
            Assert.Empty(Tasks(client))
        Finally
            entries(0).Delete(gConn) : entries(1).Delete(gConn)
            JobTests.Remove(id)
        End Try
    End Sub

End Class
