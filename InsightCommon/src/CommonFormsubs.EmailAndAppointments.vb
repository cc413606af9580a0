' Sends an invoice or account statement by email and reads appointments into a DataTable through a
' stored procedure. SendEmail takes a MailKit SMTP client that must already be connected, because
' it only calls Send. It builds the message from shared InsightSettings values and the rich edit
' control's text and HTML, attaches the generated file, and then writes an audit history record.
' When no address is given, it opens the file locally instead of sending it. ReadAppointments
' opens its own connection from gConn on each call and releases every object in its Finally block.
Imports InsightCommon.InsightSettings
Imports System.Math
Imports System.Data.SqlClient
Imports DevExpress
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports NorteVo.Utilities

Imports System.Security.Cryptography
Imports System.IO
Imports System.Net.Mail
Imports MailKit
Imports MailKit.Net.Pop3
Imports MimeKit
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports DevExpress.XtraRichEdit
Imports MailKit.Net.Smtp
Imports NorteVo

Partial Public Module CommonFormsubs

    Public Function SendEmail(ByVal pSmtpClient As MailKit.Net.Smtp.SmtpClient, pReportToBeGenerated As String, prchMessage As RichEditControl, pProcessingInvoiceNumber As String, pProcessingClient As String,
                              pProcessingEmailAddress As String, pProcessingJobID As String, pProcessingFilename As String, pProcessingFullFilename As String, ByRef pEmailSentCount As Integer) As Boolean

        ' A null or empty address skips sending, counting and auditing and goes to the
        ' Process.Start branch, yet the function still returns True.
        If Not String.IsNullOrEmpty(pProcessingEmailAddress) Then

            Dim message As MimeMessage = New MimeMessage()

            ' With no accounts sender configured, the current user's name and trimmed address
            ' become both From and Reply-To; otherwise the company name is shown with the accounts
            ' address.
            If String.IsNullOrEmpty(gFromAccountsEmailAddress) Then
                message.From.Add(New MailboxAddress(gUser.Forename + " " + gUser.Surname, gUser.EmailAddress.Trim))
                message.ReplyTo.Add(New MailboxAddress(gUser.Forename + " " + gUser.Surname, gUser.EmailAddress.Trim))
            Else
                message.From.Add(New MailboxAddress(gCompanyName, gFromAccountsEmailAddress))
                message.ReplyTo.Add(New MailboxAddress(gCompanyName, gFromAccountsEmailAddress))
            End If

            Dim strToList() = pProcessingEmailAddress.Split(";")
            Dim strSentTo As String = ""
            For Each strEmail In strToList
                strEmail = strEmail.Trim
                If Validation.IsEmailAddress(strEmail) Then
                    message.To.Add(New MailboxAddress(strEmail, strEmail))
                    strSentTo = strSentTo + strEmail + ";"
                End If
            Next

            ' BCC entries get the same split, trim and validate treatment, but they are not added
            ' to strSentTo, so they never appear in the audit narrative.
            If Not String.IsNullOrEmpty(gBCCAccountsEmailAddress) Then
                Dim bccToList() = gBCCAccountsEmailAddress.Split(";")
                For Each stremail In bccToList
                    stremail = stremail.Trim
                    If Validation.IsEmailAddress(stremail) Then
                        message.Bcc.Add(New MailboxAddress(stremail, stremail))
                    End If
                Next
            End If

            ' The comparison is case-sensitive, so any value other than exactly "Invoice" is
            ' treated as an account statement here and again in the history block.
            If pReportToBeGenerated = "Invoice" Then
                message.Subject = gCompanyName + " -  Invoice " + pProcessingInvoiceNumber
            Else
                message.Subject = gCompanyName + " Account Statement - "
            End If

            Dim bodayBuilder = New BodyBuilder()
            ' Setting both text and HTML bodies lets the receiving mail client choose which one to
            ' display.
            bodayBuilder.TextBody = prchMessage.Text
            bodayBuilder.HtmlBody = prchMessage.HtmlText

            ' The attachment is read from disk using the full path, while the history record below
            ' uses pProcessingFilename.
            bodayBuilder.Attachments.Add(pProcessingFullFilename)
            message.Body = bodayBuilder.ToMessageBody()

            ' If Send throws, the exception propagates, so the counter is not incremented and no
            ' history record is written for that recipient.
            pSmtpClient.Send(message)

            ' ByRef lets a caller's running total build up across repeated calls in a batch.
            pEmailSentCount += 1

            'AuditHistory
            Dim History As New SOLMELIN.HistoryEvent
            History.OrgId = pProcessingClient
            ' A JobID that is not numeric leaves History.JobID at 0, because TryParse outputs zero
            ' on failure.
            Integer.TryParse(pProcessingJobID, History.JobID)
            History.UserID = gUser.ID
            If pReportToBeGenerated = "Invoice" Then
                History.Narrative = "Invoice " + pProcessingInvoiceNumber + "  generated and emailed to " + strSentTo
                History.FileName = pProcessingFilename
                ' FileInfo is used only to take the name part of the path; "C:\Docs\INV001.pdf" is
                ' stored as "Invoices\INV001.pdf", while statements store just the bare name.
                Dim fi As New FileInfo(History.FileName)
                History.FileName = "Invoices\" + fi.Name
                History.TypeofEntry = "I"c
            Else
                History.Narrative = "Account Statement generated and emailed to " + strSentTo
                History.FileName = pProcessingFilename
                Dim fi As New FileInfo(History.FileName)
                History.FileName = fi.Name
                History.TypeofEntry = "C"c
            End If
            History.AddHistoryRecord(gConn, Nothing, Nothing, gUser.ID)
            History = Nothing

        Else
            ' Process.Start receives the file name instead of emailing it, and no history entry is
            ' written on this path.
            Process.Start(pProcessingFilename)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Returns an empty DataTable when the procedure yields no rows, and SQL errors reach the
    ''' caller.
    ''' </summary>
    Public Function ReadAppointments(pBranchId As Integer, pSubType As String, pAppointmentType As String) As DataTable

        Dim getAppointmentsAdaptor As SqlDataAdapter
        Dim appointmentDT As New DataTable
        Dim aconn As New SqlConnection(gConn)
        Dim asql As SqlCommand

        asql = aconn.CreateCommand
        asql.CommandText = "uspReadAppointments"
        asql.Parameters.Add("@Custom_BranchID", SqlDbType.Int).Value = pBranchId

        ' An empty or null subtype is sent as a database NULL, so the procedure receives NULL
        ' rather than an empty string.
        If String.IsNullOrEmpty(pSubType) Then
            asql.Parameters.Add("@Custom_SubType", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            asql.Parameters.Add("@Custom_SubType", SqlDbType.NVarChar, 10).Value = pSubType
        End If

        asql.Parameters.Add("@Custom_AppointmentType", SqlDbType.NVarChar, 10).Value = pAppointmentType
        asql.CommandType = CommandType.StoredProcedure
        getAppointmentsAdaptor = New SqlDataAdapter(asql)

        Try
            aconn.Open()
            getAppointmentsAdaptor.Fill(appointmentDT)
        Catch exSQL As SqlException
            ' A bare Throw rethrows with the original stack trace, and the Finally block still
            ' disposes the connection, adapter and command.
            Throw
        Finally
            aconn.Close()
            aconn.Dispose()
            aconn = Nothing
            getAppointmentsAdaptor.Dispose()
            getAppointmentsAdaptor = Nothing
            asql.Dispose()
            asql = Nothing
        End Try

        Return appointmentDT

    End Function

End Module
