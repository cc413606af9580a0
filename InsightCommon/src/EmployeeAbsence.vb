''' <summary>
''' Saves and deletes one employee absence record through stored procedures on the connection string
''' gConn, and keeps a matching all-day scheduler appointment in step with it. Update sends every
''' field and adopts the identity the database returns when the record is new (ID 0). It then writes
''' an Appointment that links back to the absence by that ID and carries the caller's description.
''' Delete removes the row by ID and reports whether any row was affected. Each call opens and
''' closes its own connection.
''' </summary>
Public Structure EmployeeAbsence

    Dim ID As Integer
    Dim EmployeeID As String
    Dim Type As Char
    Dim StartDate As Date
    Dim EndDate As Date
    Dim Days As Decimal
    Dim Hours As TimeSpan
    Dim Notes As String
    Dim AppointmentID As Integer
    Dim TimesheetID As Integer
    Dim TypeDesc As String


    Public Sub Update(pUserID As String, pAbsenceAppDescription As String)
        Dim con As New SqlClient.SqlConnection(gConn)
        Dim cmd As SqlClient.SqlCommand

        cmd = con.CreateCommand
        cmd.CommandText = "uspUpdateEmployeeAbsence"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        cmd.Parameters.Add("@EmployeeID", SqlDbType.NVarChar, 10).Value = EmployeeID
        cmd.Parameters.Add("@AbsenceType", SqlDbType.NChar, 1).Value = Type
        cmd.Parameters.Add("@AbsenceStartDate", SqlDbType.DateTime).Value = StartDate
        cmd.Parameters.Add("@AbsenceEndDate", SqlDbType.DateTime).Value = EndDate
        cmd.Parameters.Add("@AbsenceDays", SqlDbType.Decimal).Value = Days
        cmd.Parameters.Add("@AbsenceHours", SqlDbType.Time).Value = Hours
        cmd.Parameters.Add("@Notes", SqlDbType.NVarChar, 250).Value = Notes
        ' A TimesheetID of 0 means no linked timesheet, so SQL NULL is sent in its place.
        If TimesheetID = 0 Then
            cmd.Parameters.Add("@TimesheetID", SqlDbType.Int).Value = DBNull.Value
        Else
            cmd.Parameters.Add("@TimesheetID", SqlDbType.Int).Value = TimesheetID
        End If

        cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        ' The procedure fills this with the new row's identity; it is only read back below when
        ' this record had no ID yet.
        cmd.Parameters.Add("@Identity", SqlDbType.Int).Direction = ParameterDirection.Output

        Try
            con.Open()
            Dim rtn As Integer
            rtn = cmd.ExecuteNonQuery()
            ' Exactly one affected row counts as success. Any other count, such as 0 when the ID
            ' matched nothing, shows a message but does not stop the appointment step below.
            If rtn = 1 Then
                If ID = 0 Then
                    ID = cmd.Parameters("@Identity").Value
                End If

            Else
                DevExpress.XtraEditors.XtraMessageBox.Show("Routine:Absence Record Not Updated - Response Code " & rtn.ToString)
            End If

            ' The appointment is keyed by AppointmentID and tagged with this absence's ID as text.
            ' It has to be built after the identity read above so that a new absence links
            ' correctly.
            Dim App As New Appointment
            App.RecurrenceInfo = Nothing
            App.Custom_LinkedID = ID.ToString
            App.Subject = pAbsenceAppDescription
            App.Custom_AppointmentType = "Absence"
            App.Custom_SubType = Nothing
            App.Custom_BranchID = 0
            App.UniqueID = AppointmentID
            App.StartDate = StartDate
            App.EndDate = EndDate
            App.Description = pAbsenceAppDescription
            App.Type = 0
            App.Label = 0
            App.Status = 0
            App.AllDay = True
            App.ResourceID = 0
            App.Location = Nothing
            App.ReminderInfo = Nothing
            App.OutLookEntryID = Nothing
            App.Update(gConn)

        Catch ex As Exception
            Throw
        Finally
            con.Close()
            con.Dispose()
            con = Nothing
            cmd.Dispose()
            cmd = Nothing
        End Try
    End Sub
    Function Delete(PUserID As String) As Boolean
        Dim con As New SqlClient.SqlConnection(gConn)
        Dim cmd As SqlClient.SqlCommand

        cmd = con.CreateCommand
        cmd.Parameters.Add("@AbsenceID", SqlDbType.Int).Value = ID
        cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = PUserID
        cmd.CommandText = "uspDeleteEmployeeAbsence"
        cmd.CommandType = CommandType.StoredProcedure

        Try
            con.Open()
            Dim rtn As Integer
            rtn = cmd.ExecuteNonQuery()
            ' Returns True when at least one row was affected, and False for 0 or a negative
            ' count.
            If rtn < 1 Then
                Delete = False
            Else
                Delete = True
            End If
        Catch ex As Exception
            Throw
        Finally
            con.Close()
            con.Dispose()
            con = Nothing
            cmd.Dispose()
            cmd = Nothing
        End Try

    End Function

End Structure
