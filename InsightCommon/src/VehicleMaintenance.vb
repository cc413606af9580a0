' Stores one vehicle maintenance record and reads, saves and deletes it through stored procedures
' keyed on ID, each call opening and disposing its own connection from gConn. Read also loads the
' linked Expense into ExpenseEntry when the row names one, so the record and its expense come back
' from a single call. AddUpdate sends every field without reading anything back, and Delete
' returns the count ExecuteNonQuery reports.
Imports NorteVo

Public Structure VehicleMaintenance

    Public ID As Integer
    Public Registration As String
    Public MaintenanceDate As Date
    Public Description As String
    Public Mileage As Integer
    Public Location As String
    Public Notes As String
    Public FileName As String
    Public ExpenseID As Integer
    ''' <summary>
    ''' Filled only by Read and only when ExpenseID is positive; otherwise it keeps whatever value
    ''' it already had.
    ''' </summary>
    Public ExpenseEntry As Expense


    ''' <summary>
    ''' Loads the row for the ID set beforehand. Columns are read by position, and NULL columns keep
    ''' the field's previous value, except ExpenseID, which is reset to 0.
    ''' </summary>
    Public Sub Read()
        Dim lconnection As New SqlClient.SqlConnection(gConn)
        Dim lcommand As SqlClient.SqlCommand = lconnection.CreateCommand
        lcommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID


        lcommand.CommandText = "uspRetrieveVehicleMaintenance"
        lcommand.CommandType = CommandType.StoredProcedure
        Try
            lconnection.Open()
            Dim lreader As SqlClient.SqlDataReader = lcommand.ExecuteReader
            Do While lreader.Read
                If lreader.IsDBNull(0) = False Then ID = lreader.GetInt32(0)
                If lreader.IsDBNull(1) = False Then Registration = lreader.GetString(1)
                If lreader.IsDBNull(2) = False Then MaintenanceDate = lreader.GetDateTime(2)
                If lreader.IsDBNull(3) = False Then Description = lreader.GetString(3)
                If lreader.IsDBNull(4) = False Then Mileage = lreader.GetInt32(4)
                If lreader.IsDBNull(5) = False Then Location = lreader.GetString(5)
                If lreader.IsDBNull(6) = False Then Notes = lreader.GetString(6)
                If lreader.IsDBNull(7) = False Then FileName = lreader.GetString(7)
                If lreader.IsDBNull(8) = False Then
                    ExpenseID = lreader.GetInt32(8)
                Else
                    ExpenseID = 0
                End If
            Loop
            lreader.Close()
            ' The expense is read after the row loop and the reader are closed, so it uses the
            ' final ExpenseID; an ID of 0 or less skips it.
            If ExpenseID > 0 Then
                ExpenseEntry = New Expense
                ExpenseEntry.ID = ExpenseID
                ExpenseEntry.Read()
            End If

        Catch ex As Exception
            Throw
        Finally
            lconnection.Close()
            lconnection.Dispose()
            lconnection = Nothing
            lcommand.Dispose()
            lcommand = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Sends all fields to uspUpdateVehicleMaintenance; nothing is read back into ID, and an
    ''' ExpenseID of 0 is passed as 0 rather than NULL.
    ''' </summary>
    Public Sub AddUpdate(pUserID As String)

        Dim lconnection As New SqlClient.SqlConnection(gConn)
        Dim lcommand As SqlClient.SqlCommand = lconnection.CreateCommand

        lcommand.CommandType = CommandType.StoredProcedure
        lcommand.CommandText = "uspUpdateVehicleMaintenance"

        lcommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        lcommand.Parameters.Add("@Registration", SqlDbType.NVarChar, 10).Value = Registration
        ' The parameter starts as NULL and is overwritten by name lookup when MaintenanceDate is
        ' set, so Date.MinValue goes out as NULL.
        lcommand.Parameters.Add("@MaintenanceDate", SqlDbType.DateTime).Value = DBNull.Value
        If MaintenanceDate <> Date.MinValue Then
            lcommand.Parameters(lcommand.Parameters.IndexOf("@MaintenanceDate")).Value = MaintenanceDate
        End If
        lcommand.Parameters.Add("@Description", SqlDbType.NVarChar, 150).Value = Description
        lcommand.Parameters.Add("@Mileage", SqlDbType.Int).Value = Mileage
        lcommand.Parameters.Add("@Location", SqlDbType.NVarChar, 150).Value = Location
        lcommand.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = Notes
        lcommand.Parameters.Add("@Filename", SqlDbType.NVarChar, 250).Value = FileName
        lcommand.Parameters.Add("@ExpenseID", SqlDbType.Int).Value = ExpenseID

        Try
            lconnection.Open()
            lcommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        Finally
            lconnection.Close()
            lconnection.Dispose()
            lconnection = Nothing
            lcommand.Dispose()
            lcommand = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Returns the count ExecuteNonQuery reports for the delete, or 0 when execution fails and
    ''' ErrorHandler.UnhandledExceptionHandler returns.
    ''' </summary>
    Public Function Delete() As Integer
        Dim lret As Integer
        Try

            Dim lconnection As New SqlClient.SqlConnection(gConn)
            lconnection.Open()
            Dim lcommand As SqlClient.SqlCommand = lconnection.CreateCommand
            lcommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID
            lcommand.CommandText = "uspDeleteVehicleMaintenance"
            lcommand.CommandType = CommandType.StoredProcedure


            Try
                ' Failures while executing go to ErrorHandler.UnhandledExceptionHandler instead of
                ' the caller; a failure opening the connection reaches the outer Catch and is
                ' rethrown.
                lret = lcommand.ExecuteNonQuery
            Catch exc As Exception
                ErrorHandler.UnhandledExceptionHandler(exc, "", gDebug, True, gUser.ID, gAppName)
            Finally
                lconnection.Close()
                lconnection.Dispose()
                lconnection = Nothing
                lcommand.Dispose()
                lcommand = Nothing
            End Try

        Catch ex As Exception
            Throw
        End Try

        Return lret
    End Function

End Structure
