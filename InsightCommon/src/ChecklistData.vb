''' <summary>
''' Holds one checklist entry and saves it through uspUpdateChecklistData, after which DataID
''' carries the ID the procedure reports back. Initialise blanks the fields that Update sends,
''' leaving Title, WarnIfNotComplete and OLDChecklistID as they were.
''' </summary>
Public Structure ChecklistData
    Public CheckListID As Integer
    Public Title As String
    Public WarnIfNotComplete As Boolean
    Public DataID As Integer
    Public EntityID As String
    Public [Date] As Date
    Public Notes As String
    Public OtherData1 As String
    Public LastUpdatedTime As Date
    Public LastUpdatedUser As String
    Public OLDChecklistID As Integer
    Public Sub Initialise()

        CheckListID = 0
        DataID = 0
        EntityID = ""
        [Date] = Date.MinValue
        Notes = ""
        OtherData1 = ""
        LastUpdatedTime = Date.MinValue
        LastUpdatedUser = ""

    End Sub
    Public Sub Update(pUserID As String)
        Dim lConnection As New SqlClient.SqlConnection(gConn)
        Dim lCommand As SqlClient.SqlCommand = lConnection.CreateCommand
        lCommand.CommandType = CommandType.StoredProcedure
        lCommand.CommandText = "uspUpdateChecklistData"

        lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = DataID
        lCommand.Parameters.Add("@EntityID", SqlDbType.NVarChar, 10).Value = EntityID
        ' Date.MinValue, the value Initialise sets, is sent as NULL.
        If [Date] = Date.MinValue Then
            lCommand.Parameters.Add("@Date", SqlDbType.DateTime).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@Date", SqlDbType.DateTime).Value = [Date]
        End If
        lCommand.Parameters.Add("@Notes", SqlDbType.NVarChar, 1024).Value = Notes
        ' Comparing a string with Nothing is also True for an empty string, so an initialised
        ' OtherData1 goes out as NULL, while an empty Notes is sent as an empty string.
        If OtherData1 = Nothing Then
            lCommand.Parameters.Add("@OtherData1", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@OtherData1", SqlDbType.NVarChar, 50).Value = OtherData1
        End If

        lCommand.Parameters.Add("@User", SqlDbType.NVarChar, 10).Value = pUserID
        lCommand.Parameters.Add("@ChecklistID", SqlDbType.Int).Value = CheckListID
        lCommand.Parameters.Add("@OutID", SqlDbType.Int).Direction = ParameterDirection.Output
        Try
            lConnection.Open()
            lCommand.ExecuteNonQuery()
            DataID = lCommand.Parameters("@OutID").Value
        Catch ex As Exception
            ' Errors reach the caller unchanged; the Finally block still closes and disposes the
            ' connection and command on both paths.
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lCommand.Dispose()
            lCommand = Nothing
        End Try

    End Sub
End Structure
