''' <summary>
''' Holds one task in public fields and moves it to and from the database through stored procedures,
''' each method opening and disposing its own connection from gConn. Read fills the fields from the
''' row for ID, AddTask inserts them and stores the new identity in ID, and the update, delete and
''' complete methods send the current values and return the count ExecuteNonQuery reports. Because
''' this is a structure, these methods change only the variable they are called on, so a copy will
''' not see the new ID or loaded values.
''' </summary>
Public Structure Task
    ''' <summary>
    ''' Members declared with Dim in a structure are public, so callers set these fields directly
    ''' before calling the database methods.
    ''' </summary>
    Dim ID As Integer
    ''' <summary>
    ''' Status, Type and Priority are single characters, matching the one-character NChar parameters
    ''' they are sent as.
    ''' </summary>
    Dim Status As Char
    Dim Type As Char
    Dim UserID As String
    Dim LinkedReference As String
    Dim TaskDetails As String
    Dim Priority As Char
    ''' <summary>
    ''' StartDate, DueDate and CompletedDate use Date.MinValue to mean no date, which the write
    ''' methods send as NULL; ReminderDate follows the reminder rule in AddTask instead.
    ''' </summary>
    Dim StartDate As Date
    Dim DueDate As Date
    Dim CompletedDate As Date
    Dim Overdue As Boolean
    Dim AutoReminder As Boolean
    Dim ReminderDate As Date
    Dim LinkedDescription As String
    Dim ExpireOnOpen As Boolean
    ''' <summary>
    ''' An AppointmentID of 0 means no appointment and is written as NULL by AddTask and UpdateTask.
    ''' </summary>
    Dim AppointmentID As Integer

    ''' <summary>
    ''' Resets every field to a blank value: zero, a space for the character fields, empty strings,
    ''' Date.MinValue and False, which the write methods treat as not set.
    ''' </summary>
    Public Sub Initialise()
        ID = 0
        Type = " "c
        Status = " "c
        UserID = ""
        LinkedReference = ""
        TaskDetails = ""
        Priority = " "c
        DueDate = Date.MinValue
        StartDate = Date.MinValue
        CompletedDate = Date.MinValue
        Overdue = False
        AutoReminder = False
        ReminderDate = Date.MinValue
        LinkedDescription = ""
        ExpireOnOpen = False
        AppointmentID = 0
    End Sub

    ''' <summary>
    ''' Loads the task whose ID is set beforehand and returns how many rows the procedure produced,
    ''' so 0 means nothing was found and the fields are untouched. Columns are read by position, so
    ''' the procedure's column order must match these indexes.
    ''' </summary>
    Public Function Read() As Integer
        Dim lcount As Integer

        Dim lConnection As New SqlClient.SqlConnection(gConn)
        Dim lCommand As SqlClient.SqlCommand = lConnection.CreateCommand
        lCommand.CommandText = "uspRetrieveTask"
        lCommand.CommandType = CommandType.StoredProcedure
        lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID

        Try
            lConnection.Open()
            Dim lReader As SqlClient.SqlDataReader = lCommand.ExecuteReader

            ' If several rows come back, each overwrites the fields in turn, so the last row's
            ' values remain.
            Do While lReader.Read
                lcount = lcount + 1

                ' A NULL column leaves the field at its previous value rather than clearing it, so
                ' call Initialise first for a clean load.
                If lReader.IsDBNull(0) = False Then ID = lReader.GetInt32(0)
                ' GetString returns a string, and assigning it to a Char field keeps only its
                ' first character.
                If lReader.IsDBNull(1) = False Then Status = lReader.GetString(1)
                If lReader.IsDBNull(2) = False Then Type = lReader.GetString(2)
                If lReader.IsDBNull(3) = False Then UserID = lReader.GetString(3)
                If lReader.IsDBNull(4) = False Then LinkedReference = lReader.GetString(4)
                If lReader.IsDBNull(5) = False Then TaskDetails = lReader.GetString(5)
                If lReader.IsDBNull(6) = False Then Priority = lReader.GetString(6)
                If lReader.IsDBNull(7) = False Then StartDate = lReader.GetDateTime(7)
                If lReader.IsDBNull(8) = False Then DueDate = lReader.GetDateTime(8)
                If lReader.IsDBNull(9) = False Then CompletedDate = lReader.GetDateTime(9)
                ' Overdue is reset for every row and becomes True when column 10 holds Y.
                Overdue = False
                If lReader.IsDBNull(10) = False Then
                    If lReader.GetString(10) = "Y" Then
                        Overdue = True
                    End If
                End If
                If DueDate > Today Then
                    Overdue = True
                End If
                ' AutoReminder changes only when column 11 has a value: Y gives True, anything
                ' else False.
                If lReader.IsDBNull(11) = False Then
                    If lReader.GetString(11) = "Y" Then
                        AutoReminder = True
                    Else
                        AutoReminder = False
                    End If
                End If
                If lReader.IsDBNull(12) = False Then ReminderDate = lReader.GetDateTime(12)
                ' Columns 13, 14 and 16 are not read by this method.
                If lReader.IsDBNull(15) = False Then LinkedDescription = lReader.GetString(15)
                ' Unlike most fields, ExpireOnOpen is set back to False when its column is NULL.
                If lReader.IsDBNull(17) = False Then
                    ExpireOnOpen = lReader.GetBoolean(17)
                Else
                    ExpireOnOpen = False
                End If
                If lReader.IsDBNull(18) = False Then AppointmentID = lReader.GetInt32(18)

            Loop
            lReader.Close()
        Catch lEX As Exception
            ' Errors reach the caller unchanged; the Finally block still closes and disposes the
            ' connection and command either way.
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lCommand.Dispose()
            lCommand = Nothing
        End Try

        ' lcount stays 0 when no row matched.
        Return lcount

    End Function

    Public Function AddTask(pUserID As String) As Integer
        Dim lConnection As New SqlClient.SqlConnection(gConn)
        Dim lCommand As SqlClient.SqlCommand = lConnection.CreateCommand
        lCommand.CommandText = "uspInsertTask"
        lCommand.CommandType = CommandType.StoredProcedure

        lCommand.Parameters.Add("@Type", SqlDbType.NChar, 1).Value = Type
        lCommand.Parameters.Add("@Status", SqlDbType.NChar, 1).Value = Status
        lCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = UserID

        ' Comparing a string with Nothing is also True for an empty string, so both Nothing and
        ' the empty value left by Initialise are sent as NULL.
        If LinkedReference = Nothing Then
            lCommand.Parameters.Add("@LinkedReference", SqlDbType.NVarChar, 20).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@LinkedReference", SqlDbType.NVarChar, 20).Value = LinkedReference
        End If

        lCommand.Parameters.Add("@Task", SqlDbType.NVarChar, 1000).Value = TaskDetails
        lCommand.Parameters.Add("@Priority", SqlDbType.NChar, 1).Value = Priority

        ' With no due date Overdue is sent as N; otherwise Y is sent when DueDate is later than
        ' Today and N when it is today or earlier.
        If DueDate = Date.MinValue Then
            lCommand.Parameters.Add("@DueDate", SqlDbType.DateTime).Value = DBNull.Value
            lCommand.Parameters.Add("@Overdue", SqlDbType.NChar, 1).Value = "N"c
        Else
            ' Only the date part is stored, so any time of day on DueDate is dropped.
            lCommand.Parameters.Add("@DueDate", SqlDbType.DateTime).Value = DueDate.Date
            If DueDate > Today Then
                lCommand.Parameters.Add("@Overdue", SqlDbType.NChar, 1).Value = "Y"c
            Else
                lCommand.Parameters.Add("@Overdue", SqlDbType.NChar, 1).Value = "N"c
            End If
        End If

        If StartDate = Date.MinValue Then
            lCommand.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = StartDate.Date
        End If

        If CompletedDate = Date.MinValue Then
            lCommand.Parameters.Add("@CompletedDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@CompletedDate", SqlDbType.DateTime).Value = CompletedDate.Date
        End If


        If AutoReminder = True Then
            lCommand.Parameters.Add("@AutoReminder", SqlDbType.NChar, 1).Value = "Y"c
        Else
            lCommand.Parameters.Add("@AutoReminder", SqlDbType.NChar, 1).Value = "N"c
        End If

        ' An explicit ReminderDate wins. Without one, an auto reminder falls five days before the
        ' due date, so a due date on the 20th gives a reminder on the 15th; with no due date or no
        ' auto reminder, NULL is sent.
        If ReminderDate = Date.MinValue Then
            If AutoReminder = True Then
                If DueDate = Date.MinValue Then
                    lCommand.Parameters.Add("@ReminderDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    lCommand.Parameters.Add("@ReminderDate", SqlDbType.DateTime).Value = DueDate.AddDays(-5).Date
                End If
            Else
                lCommand.Parameters.Add("@ReminderDate", SqlDbType.DateTime).Value = DBNull.Value
            End If

        Else
            lCommand.Parameters.Add("@ReminderDate", SqlDbType.DateTime).Value = ReminderDate.Date
        End If

        ' UpdateTime comes from the local clock at the moment the parameters are built.
        lCommand.Parameters.Add("@UpdateTime", SqlDbType.DateTime).Value = Now
        lCommand.Parameters.Add("@UpdateUser", SqlDbType.NVarChar, 10).Value = pUserID
        lCommand.Parameters.Add("@ExpireOnOpen", SqlDbType.Bit).Value = ExpireOnOpen
        If AppointmentID = 0 Then
            lCommand.Parameters.Add("@AppointmentID", SqlDbType.Int).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@AppointmentID", SqlDbType.Int).Value = AppointmentID
        End If
        ' The procedure fills this output parameter; its value can only be read once
        ' ExecuteNonQuery has finished.
        lCommand.Parameters.Add("@Identity", SqlDbType.Int).Direction = ParameterDirection.Output

        Try
            lConnection.Open()
            lCommand.ExecuteNonQuery()
            ' Storing the identity in ID lets the later update, delete and complete calls on this
            ' same variable target the new row.
            ID = lCommand.Parameters("@Identity").Value
        Catch ex As Exception
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lCommand.Dispose()
            lCommand = Nothing
        End Try

        Return ID
    End Function

    ''' <summary>
    ''' Writes the fields to uspUpdateTask keyed on ID and returns the count ExecuteNonQuery
    ''' reports; ID itself is not changed. The connection is opened before the command is built,
    ''' unlike AddTask.
    ''' </summary>
    Public Function UpdateTask(pUserId As String) As Integer
        Dim lcount As Integer

        Dim lConnection As New SqlClient.SqlConnection(gConn)
        lConnection.Open()
        Dim lCommand As SqlClient.SqlCommand = lConnection.CreateCommand
        lCommand.CommandText = "uspUpdateTask"
        lCommand.CommandType = CommandType.StoredProcedure
        lCommand.Parameters.Clear()

        lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        lCommand.Parameters.Add("@Type", SqlDbType.NChar, 1).Value = Type
        lCommand.Parameters.Add("@Status", SqlDbType.NChar, 1).Value = Status
        lCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = UserID

        ' Nothing and the empty string both go out as NULL, as in AddTask.
        If LinkedReference = Nothing Then
            lCommand.Parameters.Add("@LinkedReference", SqlDbType.NVarChar, 20).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@LinkedReference", SqlDbType.NVarChar, 20).Value = LinkedReference
        End If

        lCommand.Parameters.Add("@Task", SqlDbType.NVarChar, 1000).Value = TaskDetails
        lCommand.Parameters.Add("@Priority", SqlDbType.NChar, 1).Value = Priority

        If DueDate = Date.MinValue Then
            lCommand.Parameters.Add("@DueDate", SqlDbType.DateTime).Value = DBNull.Value
            lCommand.Parameters.Add("@Overdue", SqlDbType.NChar, 1).Value = "N"c
        Else
            ' DueDate is sent with its time part here, whereas AddTask keeps only the date.
            lCommand.Parameters.Add("@DueDate", SqlDbType.DateTime).Value = DueDate
            If DueDate > Today Then
                lCommand.Parameters.Add("@Overdue", SqlDbType.NChar, 1).Value = "Y"c
            End If
        End If
        If CompletedDate = Date.MinValue Then
            lCommand.Parameters.Add("@CompletedDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@CompletedDate", SqlDbType.DateTime).Value = CompletedDate.Date
        End If
        If StartDate = Date.MinValue Then
            lCommand.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = StartDate.Date
        End If
        ' If turns the flag into Y or N in one expression, the same values AddTask sends.
        lCommand.Parameters.Add("@AutoReminder", SqlDbType.NChar, 1).Value = If(AutoReminder, "Y"c, "N"c)
        ' Same reminder rule as AddTask, except the computed date keeps DueDate's time, so a due
        ' date at 14:30 on the 20th gives a reminder at 14:30 on the 15th.
        If ReminderDate = Date.MinValue Then
            If AutoReminder Then
                If DueDate = Date.MinValue Then
                    lCommand.Parameters.Add("@ReminderDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    lCommand.Parameters.Add("@ReminderDate", SqlDbType.DateTime).Value = DueDate.AddDays(-5)
                End If
            Else
                lCommand.Parameters.Add("@ReminderDate", SqlDbType.DateTime).Value = DBNull.Value
            End If

        Else
            lCommand.Parameters.Add("@ReminderDate", SqlDbType.DateTime).Value = ReminderDate.Date
        End If

        lCommand.Parameters.Add("@UpdateTime", SqlDbType.DateTime).Value = Now
        lCommand.Parameters.Add("@UpdateUser", SqlDbType.NVarChar, 10).Value = pUserId
        lCommand.Parameters.Add("@ExpireOnOpen", SqlDbType.Bit).Value = ExpireOnOpen
        ' An AppointmentID of 0 is sent as NULL.
        If AppointmentID = 0 Then
            lCommand.Parameters.Add("@AppointmentID", SqlDbType.Int).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@AppointmentID", SqlDbType.Int).Value = AppointmentID
        End If


        Try
            ' The count is whatever ExecuteNonQuery reports for the procedure.
            lcount = lCommand.ExecuteNonQuery
        Catch ex As Exception
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lCommand.Dispose()
            lCommand = Nothing
        End Try

        Return lcount

    End Function

    ''' <summary>
    ''' Sends the fields to uspUpdateTaskByLinkedReferenceTask with both ID and LinkedReference,
    ''' leaving which rows change to that procedure. UserID, ExpireOnOpen and AppointmentID are not
    ''' sent.
    ''' </summary>
    Public Function UpdateLinkedReferenceTask(pUserId As String) As Integer
        Dim lcount As Integer

        Dim lConnection As New SqlClient.SqlConnection(gConn)
        lConnection.Open()
        Dim lCommand As SqlClient.SqlCommand = lConnection.CreateCommand
        lCommand.CommandText = "uspUpdateTaskByLinkedReferenceTask"
        lCommand.CommandType = CommandType.StoredProcedure
        lCommand.Parameters.Clear()

        lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        lCommand.Parameters.Add("@Type", SqlDbType.NChar, 1).Value = Type
        lCommand.Parameters.Add("@Status", SqlDbType.NChar, 1).Value = Status
        ' LinkedReference is sent as it stands, so an empty string stays empty rather than
        ' becoming NULL as in UpdateTask.
        lCommand.Parameters.Add("@LinkedReference", SqlDbType.NVarChar, 20).Value = LinkedReference
        lCommand.Parameters.Add("@Task", SqlDbType.NVarChar, 1000).Value = TaskDetails
        lCommand.Parameters.Add("@Priority", SqlDbType.NChar, 1).Value = Priority

        ' Due date, overdue flag and the other dates are handled as in UpdateTask, keeping
        ' DueDate's time part.
        If DueDate = Date.MinValue Then
            lCommand.Parameters.Add("@DueDate", SqlDbType.DateTime).Value = DBNull.Value
            lCommand.Parameters.Add("@Overdue", SqlDbType.NChar, 1).Value = "N"c
        Else
            lCommand.Parameters.Add("@DueDate", SqlDbType.DateTime).Value = DueDate
            If DueDate > Today Then
                lCommand.Parameters.Add("@Overdue", SqlDbType.NChar, 1).Value = "Y"c
            End If
        End If
        If CompletedDate = Date.MinValue Then
            lCommand.Parameters.Add("@CompletedDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@CompletedDate", SqlDbType.DateTime).Value = CompletedDate.Date
        End If
        If StartDate = Date.MinValue Then
            lCommand.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = StartDate.Date
        End If

        lCommand.Parameters.Add("@AutoReminder", SqlDbType.NChar, 1).Value = If(AutoReminder, "Y"c, "N"c)
        ' Same reminder rule as UpdateTask: five days before DueDate when AutoReminder is set and
        ' no ReminderDate is given.
        If ReminderDate = Date.MinValue Then
            If AutoReminder Then
                If DueDate = Date.MinValue Then
                    lCommand.Parameters.Add("@ReminderDate", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    lCommand.Parameters.Add("@ReminderDate", SqlDbType.DateTime).Value = DueDate.AddDays(-5)
                End If
            Else
                lCommand.Parameters.Add("@ReminderDate", SqlDbType.DateTime).Value = DBNull.Value
            End If

        Else
            lCommand.Parameters.Add("@ReminderDate", SqlDbType.DateTime).Value = ReminderDate.Date
        End If

        lCommand.Parameters.Add("@UpdateTime", SqlDbType.DateTime).Value = Now
        lCommand.Parameters.Add("@UpdateUser", SqlDbType.NVarChar, 10).Value = pUserId
        Try
            ' The returned count is whatever ExecuteNonQuery reports for the procedure.
            lcount = lCommand.ExecuteNonQuery
        Catch ex As Exception
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lCommand.Dispose()
            lCommand = Nothing
        End Try

        Return lcount

    End Function

    ''' <summary>
    ''' Deletes by ID alone; every other field is ignored.
    ''' </summary>
    Public Function DeleteTask() As Integer
        Dim lcount As Integer

        Dim lConnection As New SqlClient.SqlConnection(gConn)
        lConnection.Open()
        Dim lCommand As SqlClient.SqlCommand = lConnection.CreateCommand
        lCommand.CommandText = "uspDeleteTask"
        lCommand.CommandType = CommandType.StoredProcedure
        lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID

        Try
            lcount = lCommand.ExecuteNonQuery
        Catch ex As Exception
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lCommand.Dispose()
            lCommand = Nothing
        End Try

        Return lcount

    End Function

    ''' <summary>
    ''' Deletes using LinkedReference together with TaskDetails, so both must be set to pick out the
    ''' task; ID is not sent.
    ''' </summary>
    Public Function DeleteTaskByLinkedReference() As Integer
        Dim lcount As Integer

        Dim lConnection As New SqlClient.SqlConnection(gConn)
        lConnection.Open()
        Dim lCommand As SqlClient.SqlCommand = lConnection.CreateCommand
        lCommand.CommandText = "uspDeleteTaskByLinkedReferenceTask"
        lCommand.CommandType = CommandType.StoredProcedure
        lCommand.Parameters.Add("@LinkedReference", SqlDbType.NVarChar, 20).Value = LinkedReference
        lCommand.Parameters.Add("@Task", SqlDbType.NVarChar, 1000).Value = TaskDetails
        Try
            lcount = lCommand.ExecuteNonQuery
        Catch ex As Exception
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lCommand.Dispose()
            lCommand = Nothing
        End Try

        Return lcount

    End Function

    ''' <summary>
    ''' Runs uspCompleteTask with ID and the structure's UserID field; the CompletedDate and Status
    ''' fields in this structure are not changed.
    ''' </summary>
    Public Function CompleteTask(pUserID As String) As Integer
        Dim lcount As Integer

        Dim lConnection As New SqlClient.SqlConnection(gConn)
        lConnection.Open()
        Dim lCommand As SqlClient.SqlCommand = lConnection.CreateCommand
        lCommand.CommandText = "uspCompleteTask"
        lCommand.CommandType = CommandType.StoredProcedure
        lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        ' UserID goes out as NVarChar of 50 here, wider than the 10 used by AddTask and
        ' UpdateTask.
        lCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 50).Value = UserID

        Try

            lcount = lCommand.ExecuteNonQuery
        Catch ex As Exception
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lCommand.Dispose()
            lCommand = Nothing
        End Try

        Return lcount
    End Function
End Structure
