Imports System.IO
Imports System.Net

''' <summary>B10 (LastRun, summary email, errors) of InsightBatchProcess.</summary>
<Collection("Batch")>
Public Class EndTests

    <Fact>
    Public Sub B10_RunEnd_WritesLastRunAndSendsTheSummaryEmail()
        Dim started = CDate(Sql("SELECT NOW()"))
        Dim before = Directory.GetFiles(MailFolder, "*.eml")
        AuthoriseHMRC()
        Try
            Assert.Matches("Inspection Appointments Processed \d+\s+[^\n]*Process Completed\s*$", Run())
        Finally
            Sql("DELETE FROM tblParameters WHERE Code = 10081 AND ID = 'TOKEN'")
        End Try
        Assert.True(CDate(Sql("SELECT LastUpdatedTime FROM tblParameters WHERE Code = 10026 AND ID = 'LastRun'")) >= started)
        DateTime.ParseExact(CStr(Sql("SELECT CharValue FROM tblParameters WHERE Code = 10026 AND ID = 'LastRun'")), "H:mm ddd dd MMM yyyy", Globalization.CultureInfo.CurrentCulture)
        Dim mail = Directory.GetFiles(MailFolder, "*.eml").Except(before).Select(Function(f) MimeKit.MimeMessage.Load(f)).Single(Function(m) m.Subject = "Insight Notifications - Acme Trading Ltd Accounts")
        Assert.Equal("insight@acme.example", mail.From.Mailboxes.Single().Address)
        Assert.Equal("office@acme.example", mail.To.Mailboxes.Single().Address)
        Assert.StartsWith("The following notifications require your immediate attention.", mail.TextBody)
        Assert.Contains("VAT Return for the period", mail.TextBody)
    End Sub

    <Fact>
    Public Sub B10_MailServerDown_GoesThroughTheErrorHandlerAndCompletes()
        Dim started = CDate(Sql("SELECT NOW()"))
        AuthoriseHMRC()
        Sql("UPDATE tblSettings SET IntValue = 1 WHERE SettingName = 'SMTPServerPort'")
        Dim output As String
        Try
            output = Run()
        Finally
            Sql("UPDATE tblSettings SET IntValue = 2525 WHERE SettingName = 'SMTPServerPort'")
            Sql("DELETE FROM tblParameters WHERE Code = 10081 AND ID = 'TOKEN'")
        End Try
        Assert.Matches("Inspection Appointments Processed \d+\s+[^\n]*An Error has occurred[\s\S]*Process Completed\s*$", output)
        Assert.True(CDate(Sql("SELECT LastUpdatedTime FROM tblParameters WHERE Code = 10026 AND ID = 'LastRun'")) >= started)
    End Sub

    ''' <summary>Grants the seeded MTD client access at the HMRC stand-in and stores the tokens as the program keeps them (10081 TOKEN: TDES access::refresh), so the VAT job adds lines to the summary.</summary>
    Private Shared Sub AuthoriseHMRC()
        Const Redirect As String = "urn:ietf:wg:oauth:2.0:oob"
        Dim request = CType(WebRequest.Create("http://127.0.0.1:8089/oauth/authorize?response_type=code&client_id=insight-batch&scope=read:vat&redirect_uri=" & Uri.EscapeDataString(Redirect)), HttpWebRequest)
        request.Proxy = Nothing
        request.AllowAutoRedirect = False
        Dim code As String
        Using response = request.GetResponse()
            code = response.Headers("Location").Split({"code="}, StringSplitOptions.None)(1).Split("&"c)(0)
        End Using
        Dim tokens = New SOLMELIN.oAuth.oAuthAPI().GetToken(code, "http://127.0.0.1:8089/", "insight-batch", "insight", Redirect)
        Sql("DELETE FROM tblParameters WHERE Code = 10081 AND ID = 'TOKEN'")
        Sql("INSERT INTO tblParameters (Code, ID, TextValue) VALUES (10081, 'TOKEN', @p0)", NorteVo.TDES.EncryptString(tokens.access_token) & "::" & NorteVo.TDES.EncryptString(tokens.refresh_token))
    End Sub

End Class
