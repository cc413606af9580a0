Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO

Namespace StockArea

    ''' <summary>B6 (MOT SMS reminders) of InsightBatchProcess with DynMark as the SMS provider at the web stand-in.</summary>
    <Collection("Batch")>
    Public Class MOTReminderBatchTests

        Private Const Template As String = "MOT for {VRN} ({Make} {Model}) due {EventDate}"
        Private Shared ReadOnly Names As String() = {"SMSProvider", "SMSUserName", "SMSPassword", "SMSOriginator"}
        Private ReadOnly mIDs As New List(Of Integer)

        Private Function Reminder(pVRN As String, pEventDate As Date, pMobile As String, Optional pClient As String = Nothing) As Integer
            Dim id = CInt(Sql("INSERT INTO tblSMSSubscription (Status, EventDate, VRN, Make, Model, Type, Mobile, Name, LinkedClientID) VALUES ('Active', @p0, @p1, 'Ford', 'Focus', 'MOTReminder', @p2, 'Ann', @p3); SELECT LAST_INSERT_ID()",
                pEventDate, pVRN, pMobile, pClient))
            mIDs.Add(id)
            Return id
        End Function

        Private Shared Function Row(pID As Integer) As String
            Return CStr(Sql("SELECT CONCAT_WS('/', Status, DATE_FORMAT(EventDate, '%Y-%m-%d'), Make, LastSentDate IS NOT NULL) FROM tblSMSSubscription WHERE ID = @p0", pID))
        End Function

        ''' <summary>Runs the batch with DynMark (account pUser/pw holding pBalance) and the MOTReminder template; returns its output and the mail it sent.</summary>
        Private Function RunWith(pUser As String, pBalance As Integer) As (String, String())
            Post("_admin/sms/accounts", "{""provider"":""dynmark"",""user"":""" & pUser & """,""password"":""pw"",""balance"":" & pBalance & "}")
            Dim saved As New DataTable
            Using a As New SqlDataAdapter("SELECT * FROM tblSettings WHERE SettingName IN ('SMSProvider', 'SMSUserName', 'SMSPassword', 'SMSOriginator')", BatchRun.Conn)
                a.Fill(saved)
            End Using
            Dim values = {"DynMark", NorteVo.TDES.EncryptString(pUser), NorteVo.TDES.EncryptString("pw"), "Garage"}
            For i = 0 To 3
                Sql("INSERT INTO tblSettings (SettingName, SettingValue) VALUES (@p0, @p1) ON DUPLICATE KEY UPDATE SettingValue = VALUES(SettingValue)", Names(i), values(i))
            Next
            Sql("INSERT INTO tblParameters (Code, ID, IntValue, RealValue, TextValue, LastUpdatedUser) VALUES (10082, 'MOTReminder', 30, 7, @p0, 'B6TEST')", Template)
            Dim started = DateTime.Now.AddSeconds(-1)
            Try
                Dim output = Run()
                Dim mail = New DirectoryInfo(BatchRun.MailFolder).GetFiles("*.eml").Where(Function(f) f.LastWriteTime >= started).
                    Select(Function(f) File.ReadAllText(f.FullName).Replace(vbCrLf & " ", " ").Replace(vbCrLf & vbTab, " ")).ToArray
                Return (output, mail)
            Finally
                Sql("DELETE FROM tblParameters WHERE Code = 10082 AND LastUpdatedUser = 'B6TEST'")
                Sql("DELETE FROM tblSettings WHERE SettingName IN ('SMSProvider', 'SMSUserName', 'SMSPassword', 'SMSOriginator')")
                For Each r As DataRow In saved.Rows
                    Sql("INSERT INTO tblSettings (SettingName, SettingValue, SecondaryValue, IntValue, DecimalValue, StringValue) VALUES (@p0, @p1, @p2, @p3, @p4, @p5)", r.ItemArray)
                Next
            End Try
        End Function

        Private Sub Remove(pClient As String)
            For Each id In mIDs
                Sql("DELETE FROM tblSMSAudit WHERE SMSSubscriptionID = @p0", id)
                Sql("DELETE FROM tblSMSSubscription WHERE ID = @p0", id)
            Next
            Sql("DELETE FROM tblHistory WHERE OrgID = @p0", pClient)
        End Sub

        <Fact>
        Public Sub B6_DueReminderIsTexted_AndExpiredOnesAreRecheckedThroughDVLA()
            Dim client = Key("C"), vrn = Key("MD", 4), kept = Key("MX", 4), gone = Key("MG", 4), irish = Key("12D", 4)
            Dim expiry = Today.AddDays(200)
            For Each v In {(kept, "GBR"), (irish, "IRL")}
                Post("_admin/vehicles", "{""registration"":""" & v.Item1 & """,""country"":""" & v.Item2 & """,""make"":""FORD"",""model"":""FIESTA"",""motTests"":[{""testResult"":""PASSED"",""expiryDate"":""" & expiry.ToString("yyyy.MM.dd") & """}]}")
            Next
            Dim due = Reminder(vrn, Today.AddDays(10), "07700 900123", client)
            Dim expired = Reminder(kept, Today.AddDays(-5), "07700900124"), archived = Reminder(gone, Today.AddDays(-20), "447700900125")
            Dim expiredIrish = Reminder(irish, Today.AddDays(-5), "07700900127")
            Try
                Dim result = RunWith(Key("dm"), 5)
                Assert.Contains(" SMS Messages Sent: " & due & " " & vrn, result.Item1)
                Dim text = "MOT for " & vrn & " (Ford Focus) due " & Today.AddDays(10).ToString("d MMM yyyy", CultureInfo.InvariantCulture)
                Assert.Contains("""to"":""447700900123"",""from"":""Garage"",""text"":""" & text & """", [Get]("_admin/sms"))
                Assert.Equal("Active/" & Today.AddDays(10).ToString("yyyy-MM-dd") & "/Ford/1", Row(due))
                Assert.Equal("SMS Sent - First Reminder", Sql("SELECT Action FROM tblSMSAudit WHERE SMSSubscriptionID = @p0", due))
                Dim history = CStr(Sql("SELECT CONCAT(TypeofEntry, '|', Narrative) FROM tblHistory WHERE OrgID = @p0", client))
                Assert.Matches("^S\|SMS Sent to 447700900123 Message ID: DY_\d+\r?\nMessage: " & System.Text.RegularExpressions.Regex.Escape(text) & "$", history)
                Assert.Equal("Active/" & expiry.ToString("yyyy-MM-dd") & "/FORD/0", Row(expired))
                Assert.Equal("Active/" & expiry.ToString("yyyy-MM-dd") & "/FORD/0", Row(expiredIrish))
                Assert.Equal("Archived/" & Today.AddDays(-20).ToString("yyyy-MM-dd") & "/0", Row(archived))
                Assert.Contains(result.Item2, Function(m) m.Contains("Subject: Insight SMS Confirmation - ") AndAlso m.Contains("SMS Messages Sent"))
            Finally
                Remove(client)
            End Try
        End Sub

        <Fact>
        Public Sub B6_NoCredit_SendsNothing_AndTheNoCreditEmailGoesOut()
            Dim client = Key("C"), due = Reminder(Key("MN", 4), Today.AddDays(3), "07700900126", client)
            Try
                Dim result = RunWith(Key("dm"), 0)
                Assert.Contains("SMS Credits not Available", result.Item1)
                Assert.Equal("Active/" & Today.AddDays(3).ToString("yyyy-MM-dd") & "/Ford/0", Row(due))
                Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM tblSMSAudit WHERE SMSSubscriptionID = @p0", due)))
                Assert.Contains(result.Item2, Function(m) m.Contains("Subject: ***ERROR*** Insight SMS Failure - ") AndAlso m.Contains("Please top up urgently"))
                Assert.Contains(result.Item2, Function(m) m.Contains("Subject: ***WARNING*** Insight SMS Confirmation - "))
            Finally
                Remove(client)
            End Try
        End Sub

    End Class

End Namespace
