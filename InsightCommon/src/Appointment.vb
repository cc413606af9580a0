' Holds one scheduler appointment as a value and moves it to and from SQL Server through three
' stored procedures. Each procedure call opens its own connection from gConn and closes it in a
' Finally block. Read looks a row up by branch, linked ID, type and subtype and copies its columns
' into the fields. Update sends every field and takes back the identity, and Delete removes by the
' same lookup keys as Read. Each method returns -1 after passing any exception to
' ErrorHandler.UnhandledExceptionHandler. Because Appointment is a Structure, the fields change on
' the variable the method is called on, so calling these on a copy leaves the original untouched.
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports DevExpress.XtraScheduler
Imports DevExpress.Utils.Serializing
Imports NorteVo

Public Structure Appointment
    Public UniqueID As Integer
    Public Type As Integer
    Public StartDate As Date
    Public EndDate As Date
    Public AllDay As Boolean
    Public Subject As String
    Public Location As String
    Public Description As String
    Public Status As Integer
    Public Label As Integer
    Public ResourceID As Integer
    Public ReminderInfo As String ' relates to Reminder Property
    Public RecurrenceInfo As String ' relates to RecurrenceInfo Property
    Public OutLookEntryID As String
    Public Custom_AppointmentType As String
    Public Custom_SubType As String
    Public Custom_LinkedID As String
    Public Custom_BranchID As Integer ' Branch ID
    Public Duration As TimeSpan
    ''' <summary>
    ''' Returns the number of rows the procedure produced, 0 when nothing matched, or -1 on error.
    ''' Every row overwrites the fields in turn, so with several matches the last row wins. A NULL
    ''' column leaves whatever value the field already held, whether from before the call or from an
    ''' earlier row. The lookup fields themselves are overwritten by the values that come back.
    ''' </summary>
    Public Function Read(pConnNotUsedPrepforSOLMELIN As String) As Integer

        Dim Conn As New SqlConnection(gConn)
        Dim l_cmd As SqlCommand = Conn.CreateCommand
        l_cmd.CommandText = "uspGetAppointment"
        l_cmd.CommandType = CommandType.StoredProcedure

        ' A branch ID of 0 is sent as NULL rather than as branch 0; Update and Delete follow the
        ' same rule.
        If Custom_BranchID = 0 Then
            l_cmd.Parameters.Add("@Custom_BranchID", SqlDbType.Int).Value = DBNull.Value
        Else
            l_cmd.Parameters.Add("@Custom_BranchID", SqlDbType.Int).Value = Custom_BranchID
        End If
        l_cmd.Parameters.Add("@Custom_LinkedID", SqlDbType.NVarChar, 20).Value = Custom_LinkedID
        ' VB's = treats Nothing and an empty string as equal, so both "" and an unset string go to
        ' the procedure as NULL; the same test is used for the other optional strings below.
        If Custom_AppointmentType = Nothing Then
            l_cmd.Parameters.Add("@Custom_AppointmentType", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            l_cmd.Parameters.Add("@Custom_AppointmentType", SqlDbType.NVarChar, 10).Value = Custom_AppointmentType
        End If
        If Custom_SubType = Nothing Then
            l_cmd.Parameters.Add("@Custom_SubType", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            l_cmd.Parameters.Add("@Custom_SubType", SqlDbType.NVarChar, 10).Value = Custom_SubType
        End If

        ' Read doubles as the row counter; it starts at 0 so an empty result returns 0.
        Read = 0
        Try
            Conn.Open()
            Dim myReader As SqlDataReader = l_cmd.ExecuteReader
            While myReader.Read
                Read = Read + 1
                ' Columns are read by position 0 to 17, so the procedure's column order must match
                ' the field order declared above.
                If Not myReader.IsDBNull(0) Then
                    UniqueID = myReader.GetInt32(0)
                End If
                If Not myReader.IsDBNull(1) Then
                    Type = myReader.GetInt32(1)
                End If
                If Not myReader.IsDBNull(2) Then
                    StartDate = myReader.GetDateTime(2)
                End If
                If Not myReader.IsDBNull(3) Then
                    EndDate = myReader.GetDateTime(3)
                End If
                If Not myReader.IsDBNull(4) Then
                    AllDay = myReader.GetBoolean(4)
                End If
                If Not myReader.IsDBNull(5) Then
                    Subject = myReader.GetString(5)
                End If
                If Not myReader.IsDBNull(6) Then
                    Location = myReader.GetString(6)
                End If

                If Not myReader.IsDBNull(7) Then
                    Description = myReader.GetString(7)
                End If
                If Not myReader.IsDBNull(8) Then
                    Status = myReader.GetInt32(8)
                End If
                If Not myReader.IsDBNull(9) Then
                    Label = myReader.GetInt32(9)
                End If
                If Not myReader.IsDBNull(10) Then
                    ResourceID = myReader.GetInt32(10)
                End If
                If Not myReader.IsDBNull(11) Then
                    ReminderInfo = myReader.GetString(11)
                End If
                If Not myReader.IsDBNull(12) Then
                    RecurrenceInfo = myReader.GetString(12)
                End If
                If Not myReader.IsDBNull(13) Then
                    OutLookEntryID = myReader.GetString(13)
                End If

                If Not myReader.IsDBNull(14) Then
                    Custom_AppointmentType = myReader.GetString(14)
                End If
                If Not myReader.IsDBNull(15) Then
                    Custom_SubType = myReader.GetString(15)
                End If
                If Not myReader.IsDBNull(16) Then
                    Custom_LinkedID = myReader.GetString(16)
                End If
                If Not myReader.IsDBNull(17) Then
                    Custom_BranchID = myReader.GetInt32(17)
                End If
            End While

            myReader.Close()

        Catch ex As Exception
            ' The exception is passed with the global user, application, version and mail
            ' settings; whatever the handler does, the method then reports failure with -1.
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            Return -1
        Finally
            ' Finally runs even after the Return -1 in Catch, so the connection is closed and
            ' released on every path.
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing
            l_cmd.Dispose()
            l_cmd = Nothing
        End Try

        Return Read
    End Function
    Public Function Update(pConnNotUsedPrepforUsingSOLMELIN As String) As Integer

        Dim Conn As New SqlConnection(gConn)
        Dim l_cmd As SqlCommand = Conn.CreateCommand
        l_cmd.CommandText = "uspUpdateAppointment"
        l_cmd.CommandType = CommandType.StoredProcedure

        l_cmd.Parameters.Add("@UniqueID", SqlDbType.Int).Value = UniqueID
        l_cmd.Parameters.Add("@Type", SqlDbType.Int).Value = Type
        l_cmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = StartDate
        l_cmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = EndDate
        l_cmd.Parameters.Add("@AllDay", SqlDbType.Bit).Value = AllDay
        l_cmd.Parameters.Add("@Subject", SqlDbType.NVarChar, 256).Value = Subject
        l_cmd.Parameters.Add("@Location", SqlDbType.NVarChar, 256).Value = Location
        l_cmd.Parameters.Add("@Description", SqlDbType.NVarChar, 2048).Value = Description
        l_cmd.Parameters.Add("@Status", SqlDbType.Int).Value = Status
        l_cmd.Parameters.Add("@Label", SqlDbType.Int).Value = Label
        ' A ResourceID of 0 is sent as NULL.
        If ResourceID = 0 Then
            l_cmd.Parameters.Add("@ResourceID", SqlDbType.Int).Value = DBNull.Value
        Else
            l_cmd.Parameters.Add("@ResourceID", SqlDbType.Int).Value = ResourceID
        End If

        l_cmd.Parameters.Add("@ReminderInfo", SqlDbType.NVarChar, 2024).Value = ReminderInfo
        l_cmd.Parameters.Add("@RecurrenceInfo", SqlDbType.NVarChar, 2024).Value = RecurrenceInfo

        If OutLookEntryID = Nothing Then
            l_cmd.Parameters.Add("@OutLookEntryID", SqlDbType.Int).Value = DBNull.Value
        Else
            l_cmd.Parameters.Add("@OutLookEntryID", SqlDbType.Int).Value = OutLookEntryID
        End If

        ' Custom_AppointmentType is passed as given here; unlike the subtype and linked ID, it is
        ' not turned into NULL when empty.
        l_cmd.Parameters.Add("@Custom_AppointmentType", SqlDbType.NVarChar, 10).Value = Custom_AppointmentType

        If Custom_SubType = Nothing Then
            l_cmd.Parameters.Add("@Custom_SubType", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            l_cmd.Parameters.Add("@Custom_SubType", SqlDbType.NVarChar, 10).Value = Custom_SubType
        End If

        If Custom_LinkedID = Nothing Then
            l_cmd.Parameters.Add("@Custom_LinkedID", SqlDbType.NVarChar, 20).Value = DBNull.Value
        Else
            l_cmd.Parameters.Add("@Custom_LinkedID", SqlDbType.NVarChar, 20).Value = Custom_LinkedID
        End If

        If Custom_BranchID = 0 Then
            l_cmd.Parameters.Add("@Custom_BranchID", SqlDbType.Int).Value = DBNull.Value
        Else
            l_cmd.Parameters.Add("@Custom_BranchID", SqlDbType.Int).Value = Custom_BranchID
        End If

        ' Output-only parameter filled by the procedure; its value is read back only after
        ' ExecuteNonQuery completes.
        l_cmd.Parameters.Add("@Identity", SqlDbType.Int).Direction = ParameterDirection.Output


        Try
            Conn.Open()
            l_cmd.ExecuteNonQuery()
            UniqueID = CInt(l_cmd.Parameters("@Identity").Value)

        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            Return -1
        Finally
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing
            l_cmd.Dispose()
            l_cmd = Nothing
        End Try

        Update = UniqueID
    End Function
    ''' <summary>
    ''' Removes through uspDeleteAppointment using the same type, subtype, branch and linked-ID keys
    ''' as Read rather than UniqueID. On success UniqueID is reset to 0 (Nothing for an Integer) and
    ''' 1 is returned, whatever number of rows was removed. Failure returns -1.
    ''' </summary>
    Public Function Delete(pConnNotUsedPrepforUsingSOLMELIN As String) As Integer
        Dim Conn As New SqlConnection(gConn)
        Dim l_cmd As SqlCommand = Conn.CreateCommand
        l_cmd.CommandText = "uspDeleteAppointment"
        l_cmd.CommandType = CommandType.StoredProcedure

        l_cmd.Parameters.Add("@Custom_AppointmentType", SqlDbType.NVarChar, 10).Value = Custom_AppointmentType

        If Custom_SubType = Nothing Then
            l_cmd.Parameters.Add("@Custom_SubType", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            l_cmd.Parameters.Add("@Custom_SubType", SqlDbType.NVarChar, 10).Value = Custom_SubType
        End If
        If Custom_BranchID = 0 Then
            l_cmd.Parameters.Add("@Custom_BranchID", SqlDbType.Int).Value = DBNull.Value
        Else
            l_cmd.Parameters.Add("@Custom_BranchID", SqlDbType.Int).Value = Custom_BranchID
        End If

        l_cmd.Parameters.Add("@Custom_LinkedID", SqlDbType.NVarChar, 20).Value = Custom_LinkedID

        Try
            Conn.Open()
            l_cmd.ExecuteNonQuery()
            UniqueID = Nothing
        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            Return -1
        Finally
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing
            l_cmd.Dispose()
            l_cmd = Nothing
        End Try

        Delete = 1
    End Function

End Structure
