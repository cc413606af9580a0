' Wraps the stored procedures behind the VAT return workflow, the timesheet double lock, two
' parameter lookups and the current vehicle list, so that forms can call them as plain functions.
' Each database method opens its own connection from the global gConn, builds a stored procedure
' command, runs it, and closes and disposes both objects in Finally. GenerateVATReturn creates a
' return and hands back its ID, and the later per-return calls (notes, HMRC obligation and
' submission, lock and unlock) take a VAT return ID of that kind. Errors are handled in two ways:
' GenerateVATReturn and DoubleLockTimesheets pass exceptions to the caller, while the other
' database methods report them through UnhandledExceptionHandler using the global user, app and
' SMTP settings and then return a default. The two parameter lookups read the in-memory
' gParameters list instead of the database.
Imports System.Drawing
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports System.Data.SqlClient
Imports DevExpress.XtraRichEdit
Imports SOLMELIN
Imports NorteVo.ErrorHandler


Partial Public Module CommonFormsubs

    '************************************************************************************************
    'Common Subroutines and Functions for use in any of the Insight Forms
    '************************************************************************************************

#Region "VAT Module"

    Public Function GenerateVATReturn(ByVal pUserID As String, ByVal pBranchID As Integer, ByVal pBranchName As String, ByVal pDateFrom As DateTime, ByVal pDateTo As DateTime, ByVal pVATScheme As String) As Integer
        '********************************************************************************************************************************
        'Generate VAT Return
        '********************************************************************************************************************************

        Dim pVATReturnID As Integer = Nothing

        Dim vConnect As New SqlClient.SqlConnection(gConn)
        Dim vCommand As SqlClient.SqlCommand = vConnect.CreateCommand

        vCommand.CommandText = "uspGenerateVATReturn"
        vCommand.CommandType = CommandType.StoredProcedure
        ' 600 seconds is ten minutes, in place of the 30 second default, so that generating a
        ' return over a long period is not cut off.
        vCommand.CommandTimeout = 600

        vCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        vCommand.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = pDateFrom
        vCommand.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = pDateTo
        vCommand.Parameters.Add("@VATScheme", SqlDbType.VarChar, 50).Value = pVATScheme
        vCommand.Parameters.Add("@UserID", SqlDbType.VarChar, 10).Value = pUserID

        ' The procedure reports its result only through this output parameter; no result set is
        ' read.
        vCommand.Parameters.Add("@Identity", SqlDbType.Int).Direction = ParameterDirection.Output

        Try
            vConnect.Open()
            vCommand.ExecuteNonQuery()
            ' The DBNull check stops a NULL output from failing the Integer conversion. With NULL,
            ' pVATReturnID stays 0 and none of the negative branches below runs.
            If Not TypeOf (vCommand.Parameters("@Identity").Value) Is DBNull Then
                pVATReturnID = vCommand.Parameters("@Identity").Value
            End If
            ' For example, an @Identity of -1 shows the Cost Centre message and then reaches
            ' Return -1. Nothing is thrown, so the caller gets no exception for this case.
            If pVATReturnID = -1 Then
                Dim vMessage = "Unable to Generate VAT Return " & pBranchName & Environment.NewLine & "Date Range: " & pDateFrom.ToShortDateString & " to " & pDateTo.ToShortDateString & Environment.NewLine & Environment.NewLine &
                               "Not all transactions " & pBranchName & " in this period have a Cost Centre Allocated" & Environment.NewLine & Environment.NewLine &
                               "Please review translations with Blank Cost Centres using the VAT Audit Link"
                DevExpress.XtraEditors.XtraMessageBox.Show(vMessage, "Unable to Generate VAT Return", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ElseIf pVATReturnID = -2 Then
                Dim vMessage = "Unable to Generate VAT Return " & pBranchName & Environment.NewLine & "Date Range: " & pDateFrom.ToShortDateString & " to " & pDateTo.ToShortDateString & Environment.NewLine & Environment.NewLine &
                               "CAR Fuel Expense Entry for Vehicle NOT on the Database OR C02 Emissions Not Specified"
                ' The -2 and -3 cases reach the Catch below and are rethrown, so the caller
                ' receives the message text and the Finally block still closes the connection.
                Throw New Exception(vMessage)
            ElseIf pVATReturnID = -3 Then
                Dim vMessage = "Unable to Generate VAT Return " & pBranchName & Environment.NewLine & "Date Range: " & pDateFrom.ToShortDateString & " to " & pDateTo.ToShortDateString & Environment.NewLine & Environment.NewLine &
                               "CAR Fuel Scale Charge NOT on the Database"
                Throw New Exception(vMessage)
            End If
        Catch ex As Exception
            ' Every failure, whether from SQL or from the codes above, goes to the caller. It is
            ' not sent to UnhandledExceptionHandler here.
            Throw (ex)
        Finally
            ' Cleanup runs on both the success path and the error path, so no connection stays
            ' open whichever branch was taken.
            vConnect.Close()
            vConnect.Dispose()
            vConnect = Nothing
            vCommand.Dispose()
            vCommand = Nothing
        End Try

        Return pVATReturnID

    End Function

    ''' <summary>
    ''' Sets or clears the paid date on the return that matches the branch and date range. It
    ''' returns the count that ExecuteNonQuery gives, or 0 if the call fails, because pResult is
    ''' never assigned in that case.
    ''' </summary>
    Public Function UpdateVATReturnPaid(ByVal pUserID As String, ByVal pBranchID As Integer, ByVal pDateFrom As DateTime, ByVal pDateTo As DateTime, ByVal pPaidDate As Date) As Integer
        '********************************************************************************************************************************
        'Update VAT Return Paid Date
        '********************************************************************************************************************************

        Dim pResult As Integer

        Dim vConnect As New SqlClient.SqlConnection(gConn)
        Dim vCommand As SqlClient.SqlCommand = vConnect.CreateCommand

        vCommand.CommandText = "uspUpdateVATReturnPaid"
        vCommand.CommandType = CommandType.StoredProcedure

        vCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        vCommand.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = pDateFrom
        vCommand.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = pDateTo
        ' An unset Date equals Nothing (DateTime.MinValue). It is sent as NULL, which also keeps
        ' it out of the SQL datetime range, so passing Nothing asks the procedure to store no paid
        ' date.
        If pPaidDate = Nothing Then
            vCommand.Parameters.Add("@PaidDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            vCommand.Parameters.Add("@PaidDate", SqlDbType.DateTime).Value = pPaidDate
        End If
        vCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        Try
            vConnect.Open()
            ' ExecuteNonQuery returns the rows affected as SQL Server reports them. That count
            ' depends on what the procedure does.
            pResult = vCommand.ExecuteNonQuery
        Catch ex As Exception
            ' The error is reported and not rethrown, so execution continues to Return with
            ' pResult still 0.
            UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing,
                                          gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            vConnect.Close()
            vConnect.Dispose()
            vConnect = Nothing
            vCommand.Dispose()
            vCommand = Nothing
        End Try

        Return pResult

    End Function

    ''' <summary>
    ''' Saves the response from an HMRC returns submission against a VAT return. The receipt ID and
    ''' timestamp go in their own columns, and four other response fields are packed into one notes
    ''' string.
    ''' </summary>
    Public Sub UpdateVATReturnHMRCSubmission(ByVal pUserID As String, ByVal pVATReturnID As Integer, ByVal pVATResponse As HMRC.VAT.returnsResponse)
        '********************************************************************************************************************************
        'Update VAT Return HMRC Submission Response
        '********************************************************************************************************************************
        Dim vConnect As New SqlClient.SqlConnection(gConn)
        Dim vCommand As SqlClient.SqlCommand = vConnect.CreateCommand

        vCommand.CommandText = "uspUpdateVATReturnHMRCSubmission"
        vCommand.CommandType = CommandType.StoredProcedure

        vCommand.Parameters.Add("@VATReturnID", SqlDbType.Int).Value = pVATReturnID
        vCommand.Parameters.Add("@ReceiptID", SqlDbType.VarChar, 36).Value = pVATResponse.ReceiptID
        vCommand.Parameters.Add("@ReceiptTimestamp", SqlDbType.VarChar, 20).Value = pVATResponse.ReceiptTimestamp
        ' The four fields are joined as labelled lines, for example "Charge Ref Number: …"
        ' followed by a newline, so they can be read as plain text. They are not separate columns.
        vCommand.Parameters.Add("@Notes", SqlDbType.NVarChar, 2000).Value = "Charge Ref Number: " & pVATResponse.chargeRefNumber & Environment.NewLine &
                                                                            "Form Bundle Number: " & pVATResponse.formBundleNumber & Environment.NewLine &
                                                                            "Payment Indicator: " & pVATResponse.paymentIndicator & Environment.NewLine &
                                                                            "Processing Date: " & pVATResponse.processingDate
        vCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        Try
            vConnect.Open()
            vCommand.ExecuteNonQuery()
        Catch ex As Exception
            UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing,
                                      gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            vConnect.Close()
            vConnect.Dispose()
            vConnect = Nothing
            vCommand.Dispose()
            vCommand = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Overwrites the notes of one VAT return with pNotes, stamped with the user ID. Failures are
    ''' reported, not thrown.
    ''' </summary>
    Public Sub UpdateVATReturnNotes(ByVal pUserID As String, ByVal pVATReturnID As Integer, ByVal pNotes As String)
        '********************************************************************************************************************************
        'Update VAT Return Notes
        '********************************************************************************************************************************
        Dim vConnect As New SqlClient.SqlConnection(gConn)
        Dim vCommand As SqlClient.SqlCommand = vConnect.CreateCommand

        vCommand.CommandText = "uspUpdateVATReturnNotes"
        vCommand.CommandType = CommandType.StoredProcedure

        vCommand.Parameters.Add("@VATReturnID", SqlDbType.Int).Value = pVATReturnID
        ' The parameter is declared as NVarChar(2000), so the notes are limited to 2000
        ' characters.
        vCommand.Parameters.Add("@Notes", SqlDbType.NVarChar, 2000).Value = pNotes
        vCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        Try
            vConnect.Open()
            vCommand.ExecuteNonQuery()
        Catch ex As Exception
            UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing,
                                      gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            vConnect.Close()
            vConnect.Dispose()
            vConnect = Nothing
            vCommand.Dispose()
            vCommand = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Stores the HMRC obligation for a return: its due date, one-character status, received date
    ''' and four-character period key.
    ''' </summary>
    Public Sub UpdateVATReturnHMRCObligation(ByVal pUserID As String, ByVal pVATReturnID As Integer, ByVal pObligation As HMRC.VAT.Obligation)
        '********************************************************************************************************************************
        'Update VAT Return with HMRC Obligation Response
        '********************************************************************************************************************************
        Dim vConnect As New SqlClient.SqlConnection(gConn)
        Dim vCommand As SqlClient.SqlCommand = vConnect.CreateCommand

        vCommand.CommandText = "uspUpdateVATReturnHMRCObligation"
        vCommand.CommandType = CommandType.StoredProcedure

        vCommand.Parameters.Add("@VATReturnID", SqlDbType.Int).Value = pVATReturnID
        vCommand.Parameters.Add("@DueDate", SqlDbType.DateTime).Value = pObligation.dueDate
        vCommand.Parameters.Add("@OnlineStatus", SqlDbType.NChar, 1).Value = pObligation.status
        ' A receivedDate left unset (Nothing, i.e. DateTime.MinValue) is sent as NULL, so an
        ' obligation that has not been received stores no date.
        If pObligation.receivedDate = Nothing Then
            vCommand.Parameters.Add("@ReceivedDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            vCommand.Parameters.Add("@ReceivedDate", SqlDbType.DateTime).Value = pObligation.receivedDate
        End If
        vCommand.Parameters.Add("@PeriodKey", SqlDbType.NChar, 4).Value = pObligation.periodKey
        vCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        Try
            vConnect.Open()
            vCommand.ExecuteNonQuery()
        Catch ex As Exception
            UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing,
                                      gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            vConnect.Close()
            vConnect.Dispose()
            vConnect = Nothing
            vCommand.Dispose()
            vCommand = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Calls uspLockVATReturn for one return and user. Any error is reported through the handler,
    ''' so the caller cannot tell whether the lock succeeded.
    ''' </summary>
    Public Sub LockVATReturn(ByVal pUserID As String, ByVal pVATReturnID As Integer)
        '********************************************************************************************************************************
        'Lock the VAT Return 
        '********************************************************************************************************************************
        Dim vConnect As New SqlClient.SqlConnection(gConn)
        Dim vCommand As SqlClient.SqlCommand = vConnect.CreateCommand

        vCommand.CommandText = "uspLockVATReturn"
        vCommand.CommandType = CommandType.StoredProcedure

        vCommand.Parameters.Add("@VATReturnID", SqlDbType.Int).Value = pVATReturnID
        vCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        Try
            vConnect.Open()
            vCommand.ExecuteNonQuery()
        Catch ex As Exception
            UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing,
                                      gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            vConnect.Close()
            vConnect.Dispose()
            vConnect = Nothing
            vCommand.Dispose()
            vCommand = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Reverses LockVATReturn through uspUnLockVATReturn. Errors are handled in the same
    ''' reported-not-thrown way.
    ''' </summary>
    Public Sub UnLockVATReturn(ByVal pUserID As String, ByVal pVATReturnID As Integer)
        '********************************************************************************************************************************
        'UnLock the VAT Return 
        '********************************************************************************************************************************

        Dim vConnect As New SqlClient.SqlConnection(gConn)
        Dim vCommand As SqlClient.SqlCommand = vConnect.CreateCommand

        vCommand.CommandText = "uspUnLockVATReturn"
        vCommand.CommandType = CommandType.StoredProcedure

        vCommand.Parameters.Add("@VATReturnID", SqlDbType.Int).Value = pVATReturnID
        vCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        Try
            vConnect.Open()
            vCommand.ExecuteNonQuery()
        Catch ex As Exception
            UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing,
                                      gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            vConnect.Close()
            vConnect.Dispose()
            vConnect = Nothing
            vCommand.Dispose()
            vCommand = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Deletes by start and end date only. No branch, return ID or user is passed, so the date pair
    ''' is all this call gives the procedure to choose what to remove.
    ''' </summary>
    Public Sub DeleteVATReturn(ByVal pVATStartDate As DateTime, ByVal pVATEndDate As DateTime)
        '********************************************************************************************************************************
        'Delete VAT Return 
        '********************************************************************************************************************************

        Dim vConnect As New SqlClient.SqlConnection(gConn)
        Dim vCommand As SqlClient.SqlCommand = vConnect.CreateCommand

        vCommand.CommandText = "uspDeleteVATReturn"
        vCommand.CommandType = CommandType.StoredProcedure

        vCommand.Parameters.Add("@VATStartDate", SqlDbType.DateTime).Value = pVATStartDate
        vCommand.Parameters.Add("@VATEndDate", SqlDbType.DateTime).Value = pVATEndDate
        Try
            vConnect.Open()
            vCommand.ExecuteNonQuery()
        Catch ex As Exception
            UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing,
                                      gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            vConnect.Close()
            vConnect.Dispose()
            vConnect = Nothing
            vCommand.Dispose()
            vCommand = Nothing
        End Try

    End Sub

    Public Function GetLockedDate() As DateTime

        ' 1 Jan 1753 is the earliest value a SQL Server datetime can hold. Returning it as "no
        ' lock" means every real date compares later.
        Dim vLockedDate As Date = New DateTime(1753, 1, 1, 0, 0, 0, 0)

        Dim vConnectLockDate As New SqlClient.SqlConnection(gConn)
        Dim vCommandLockDate As SqlClient.SqlCommand = vConnectLockDate.CreateCommand
        vCommandLockDate.CommandText = "uspGetLockedDate"
        vCommandLockDate.CommandType = CommandType.StoredProcedure
        vCommandLockDate.Parameters.Add("@LockedDate", SqlDbType.DateTime).Direction = ParameterDirection.Output

        Try
            vConnectLockDate.Open()
            vCommandLockDate.ExecuteNonQuery()
            ' A NULL output keeps the 1753 default and skips the conversion to Date.
            If Not TypeOf (vCommandLockDate.Parameters("@LockedDate").Value) Is DBNull Then
                vLockedDate = vCommandLockDate.Parameters("@LockedDate").Value
            End If

        Catch ex As Exception
            ' The default is set again here because an exception after a partial read must still
            ' return the sentinel.
            vLockedDate = New DateTime(1753, 1, 1, 0, 0, 0, 0)
            UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing,
                                      gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            vConnectLockDate.Close()
            vConnectLockDate.Dispose()
            vConnectLockDate = Nothing
            vCommandLockDate.Dispose()
            vCommandLockDate = Nothing
        End Try
        Return vLockedDate

    End Function

    ''' <summary>
    ''' Fills the two ByRef dates from the first two columns of uspGetLatestVATPeriodDates. If no
    ''' row comes back, the caller's values are left unchanged.
    ''' </summary>
    Public Sub GetLatestVATPeriodDates(ByRef pLatestVATFromDate As DateTime, ByRef pLatestVATToDate As DateTime)

        Dim vConnectDates As New SqlClient.SqlConnection(gConn)
        Dim vCommandDates As SqlClient.SqlCommand = vConnectDates.CreateCommand

        vCommandDates.CommandText = "uspGetLatestVATPeriodDates"
        vCommandDates.CommandType = CommandType.StoredProcedure
        Try
            vConnectDates.Open()
            Dim vReaderDates As SqlClient.SqlDataReader = vCommandDates.ExecuteReader
            ' Each row overwrites both dates, so if there are several rows the values from the
            ' last one remain.
            While vReaderDates.Read
                If vReaderDates.IsDBNull(0) = False Then
                    pLatestVATFromDate = vReaderDates.GetDateTime(0)
                Else
                    ' A NULL column becomes Nothing, i.e. DateTime.MinValue, which the caller can
                    ' test for.
                    pLatestVATFromDate = Nothing
                End If
                If vReaderDates.IsDBNull(1) = False Then
                    pLatestVATToDate = vReaderDates.GetDateTime(1)
                Else
                    pLatestVATToDate = Nothing
                End If
            End While
            vReaderDates.Close()
            vReaderDates = Nothing
        Catch ex As Exception
            UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing,
                                      gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            vConnectDates.Close()
            vConnectDates.Dispose()
            vConnectDates = Nothing
            vCommandDates.Dispose()
            vCommandDates = Nothing
        End Try

    End Sub

#End Region

#Region "Timesheet"

    Public Function GetTimesheetDoubleLockedDate() As DateTime

        Dim vLockedDate As Date

        Dim vConnectLockDate As New SqlClient.SqlConnection(gConn)
        Dim vCommandLockDate As SqlClient.SqlCommand = vConnectLockDate.CreateCommand
        vCommandLockDate.CommandText = "uspGetTimesheetDoubleLockedDate"
        vCommandLockDate.CommandType = CommandType.StoredProcedure
        vCommandLockDate.Parameters.Add("@LockedDate", SqlDbType.DateTime).Direction = ParameterDirection.Output

        Try
            vConnectLockDate.Open()
            vCommandLockDate.ExecuteNonQuery()
            ' Each branch assigns vLockedDate, so the variable is always set before Return.
            If TypeOf (vCommandLockDate.Parameters("@LockedDate").Value) Is DBNull Then
                vLockedDate = New DateTime(1753, 1, 1, 0, 0, 0, 0)
            Else
                vLockedDate = vCommandLockDate.Parameters("@LockedDate").Value
            End If

        Catch ex As Exception
            vLockedDate = New DateTime(1753, 1, 1, 0, 0, 0, 0)
            UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing,
                                      gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            vConnectLockDate.Close()
            vConnectLockDate.Dispose()
            vConnectLockDate = Nothing
            vCommandLockDate.Dispose()
            vCommandLockDate = Nothing
        End Try
        Return vLockedDate

    End Function

    ''' <summary>
    ''' Runs uspDoubleLockTimesheets up to pLockedDate for the user, with the same ten-minute
    ''' timeout as generating a return, and lets any failure reach the caller.
    ''' </summary>
    Public Sub DoubleLockTimesheets(ByVal pUserID As String, ByVal pLockedDate As DateTime)
        '******************************************************************************************************************
        'Do Current User Level post Timesheet then Lock the Timesheet entries
        '******************************************************************************************************************
        Dim vConnect As New SqlClient.SqlConnection(gConn)
        Dim vCommand As SqlClient.SqlCommand = vConnect.CreateCommand

        vCommand.CommandText = "uspDoubleLockTimesheets"
        vCommand.CommandType = CommandType.StoredProcedure
        vCommand.CommandTimeout = 600

        vCommand.Parameters.Add("@LockedDate", SqlDbType.DateTime).Value = pLockedDate
        vCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        Try
            vConnect.Open()
            vCommand.ExecuteNonQuery()
        Catch ex As Exception
            ' Throw with no argument passes the exception up unchanged after the Finally cleanup,
            ' so the calling form must handle it.
            Throw
        Finally
            vConnect.Close()
            vConnect.Dispose()
            vConnect = Nothing
            vCommand.Dispose()
            vCommand = Nothing
        End Try

    End Sub

#End Region

#Region "Parameters for VRN Reference Data and Client Recharge List"

    ''' <summary>
    ''' Reads the reclaiming-fuel setting from the cached gParameters list, trimmed. It returns a
    ''' single space when no entry matches or the lookup fails.
    ''' </summary>
    Public Function GetReclaimingFuelParm() As String

        ' The single-space default lets callers compare or trim the result without a null check.
        Dim pParmReclaimingFuel As String = " "

        Try
            ' If more than one parameter has this code, the value of the last match in list order
            ' is kept.
            For Each vParm As Parms In gParameters.Where(Function(p) p.Code = SOLMELIN.MyEnums.Parm_ReclaimingFuel).ToList
                pParmReclaimingFuel = vParm.CharValue.Trim
            Next
        Catch ex As Exception
            'do nothing
        End Try

        Return pParmReclaimingFuel

    End Function

    ''' <summary>
    ''' Same lookup as GetReclaimingFuelParm, keyed on the VATScheme parameter type. It returns the
    ''' trimmed CharValue of the last match, or a single space.
    ''' </summary>
    Public Function GetVATSchemeParm() As String

        Dim pParmVATScheme As String = " "

        Try
            For Each vParm As Parms In gParameters.Where(Function(p) p.Code = Parms.enumParameterType.VATScheme).ToList
                pParmVATScheme = vParm.CharValue.Trim
            Next
        Catch ex As Exception
            'do nothing
        End Try

        Return pParmVATScheme

    End Function

    ''' <summary>
    ''' Returns the first column of each row from uspGetVehicles_Current as strings, one entry per
    ''' row and in reader order.
    ''' </summary>
    Public Function GetCurrentVehicles() As List(Of String)
        '********************************************************************************************************************************
        'Get list of current vehicles from the vehicle table
        '********************************************************************************************************************************
        Dim vCurrentVehicles As New List(Of String)

        Dim vConnect As New SqlClient.SqlConnection(gConn)
        Dim vCommand As SqlClient.SqlCommand = vConnect.CreateCommand
        vCommand.CommandText = "uspGetVehicles_Current"
        vCommand.CommandType = CommandType.StoredProcedure

        Try
            vConnect.Open()
            Dim vReader As SqlClient.SqlDataReader = vCommand.ExecuteReader
            While vReader.Read
                Dim vCurrentVehicle As String
                ' A NULL value becomes "" rather than being skipped, so the list count always
                ' equals the number of rows read.
                If vReader.IsDBNull(0) = False Then
                    vCurrentVehicle = vReader.GetString(0)
                Else
                    vCurrentVehicle = ""
                End If
                vCurrentVehicles.Add(vCurrentVehicle)
            End While
            vReader.Close()
        Catch ex As Exception
            ' After an error the handler reports it and the method still returns the list, which
            ' holds only the vehicles read before the failure.
            UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing,
                                      gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            vConnect.Close()
            vConnect.Dispose()
            vConnect = Nothing
            vCommand.Dispose()
            vCommand = Nothing
        End Try

        Return vCurrentVehicles

    End Function

#End Region

End Module
