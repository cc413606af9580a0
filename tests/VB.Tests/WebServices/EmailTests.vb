Imports System.IO

''' <summary>Mail through the SMTP stand-in of stubs/WebServices (WEBSTUB_SMTP_PORT, default 2525; WEBSTUB_MAIL_DIR, default /tmp/webstub-mail).</summary>
<Collection("Settings")>
Public Class EmailTests

    <Fact>
    Public Sub SendEmailNotification_LandsInTheMailStandIn()
        Dim folder As String = If(Environment.GetEnvironmentVariable("WEBSTUB_MAIL_DIR"), "/tmp/webstub-mail")
        Dim subject As String = "Insight SMS Confirmation " & Guid.NewGuid().ToString("N")
        Dim saved = (gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword, gUser.EmailAddress)
        Try
            gSMTPServer = "127.0.0.1"
            gSMTPServerPort = CInt(If(Environment.GetEnvironmentVariable("WEBSTUB_SMTP_PORT"), "2525"))
            gSMTPServerUseSSL = False
            gEmailUserName = "batch"
            gEmailPassword = "secret"
            gUser.EmailAddress = "batch@acme.example "
            CommonFormsubs.SendEmailNotification(subject, "3 SMS Messages Sent", "office@acme.example; not-an-address")
        Finally
            gSMTPServer = saved.Item1 : gSMTPServerPort = saved.Item2 : gSMTPServerUseSSL = saved.Item3
            gEmailUserName = saved.Item4 : gEmailPassword = saved.Item5 : gUser.EmailAddress = saved.Item6
        End Try
        Dim mail As String = Directory.GetFiles(folder, "*.eml").Select(AddressOf File.ReadAllText).Single(Function(m) m.Contains("Subject: " & subject))
        Assert.Contains("<batch@acme.example>", mail)
        Assert.Contains("<office@acme.example>", mail)
        Assert.DoesNotContain("not-an-address", mail)
        Assert.Contains("3 SMS Messages Sent", mail)
    End Sub

End Class
