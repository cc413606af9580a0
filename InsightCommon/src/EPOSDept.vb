''' <summary>
''' Holds a department ID and name and inserts them with uspInsertEPOSDept. Add opens a connection
''' from gConn, executes once, closes and disposes it in Finally, and passes any database error
''' unchanged to the caller.
''' </summary>
Public Structure EPOSDept

    Public DeptID As Integer
    Public DeptName As String

    Public Sub Add()

        Dim lConnection As New SqlClient.SqlConnection(gConn)
        Dim lCommand As SqlClient.SqlCommand

        lCommand = lConnection.CreateCommand
        lCommand.CommandType = CommandType.StoredProcedure
        lCommand.CommandText = "uspInsertEPOSDept"
        lCommand.Parameters.Add("@DeptID", SqlDbType.Int).Value = Me.DeptID
        lCommand.Parameters.Add("@DeptName", SqlDbType.NVarChar, 50).Value = Me.DeptName


        Try

            lConnection.Open()
            lCommand.ExecuteNonQuery()

        Catch ex As Exception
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
