''' <summary>
''' Holds one property image, which may also be tied to a tenancy, room or inventory item, and saves
''' or deletes it through stored procedures. Each method opens its own connection from gConn, runs
''' one procedure and closes the connection in Finally. AddUpdate writes the key reported by the
''' procedure back into ID, and Delete then uses that ID.
''' </summary>
Public Class PropertyImage
    Public ID As Integer
    Public PropertyID As Integer
    ''' <summary>
    ''' TenancyID, RoomID and InventoryID use 0 to mean no link; AddUpdate sends 0 as DBNull.
    ''' </summary>
    Public TenancyID As Integer
    Public RoomID As Integer
    Public InventoryID As Integer
    Public Type As String
    Public Title As String
    Public Description As String
    Public Filename As String
    Public Sequence As Integer
    Public DateAdded As Date

    ''' <summary>
    ''' Returns True on any normal exit; errors reach the caller only as the rethrown exception.
    ''' </summary>
    Public Function AddUpdate(PUserID As String, pInsightPathCurrent As String) As Boolean
        Dim SQLConnection As New SqlClient.SqlConnection(gConn)
        Dim SQLCommand As SqlClient.SqlCommand

        SQLCommand = SQLConnection.CreateCommand
        SQLCommand.CommandType = CommandType.StoredProcedure
        SQLCommand.CommandText = "uspUpdatePropertyImage"
        SQLCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        SQLCommand.Parameters.Add("@PropertyID", SqlDbType.Int).Value = PropertyID
        ' A zero optional key becomes SQL NULL. For example, RoomID 0 sends @RoomID as NULL, while
        ' RoomID 7 sends 7. PropertyID gets no such mapping and is always sent as its number.
        If TenancyID = 0 Then
            SQLCommand.Parameters.Add("@TenancyID", SqlDbType.Int).Value = DBNull.Value
        Else
            SQLCommand.Parameters.Add("@TenancyID", SqlDbType.Int).Value = TenancyID
        End If
        If RoomID = 0 Then
            SQLCommand.Parameters.Add("@RoomID", SqlDbType.Int).Value = DBNull.Value
        Else
            SQLCommand.Parameters.Add("@RoomID", SqlDbType.Int).Value = RoomID
        End If
        If InventoryID = 0 Then
            SQLCommand.Parameters.Add("@InventoryID", SqlDbType.Int).Value = DBNull.Value
        Else
            SQLCommand.Parameters.Add("@InventoryID", SqlDbType.Int).Value = InventoryID
        End If

        SQLCommand.Parameters.Add("@Type", SqlDbType.NChar, 1).Value = Type
        SQLCommand.Parameters.Add("@Title", SqlDbType.NVarChar, 100).Value = Title
        SQLCommand.Parameters.Add("@Description", SqlDbType.NVarChar, 250).Value = Description
        SQLCommand.Parameters.Add("@Filename", SqlDbType.NVarChar, 250).Value = Filename
        SQLCommand.Parameters.Add("@Sequence", SqlDbType.Int).Value = Sequence
        ' DateAdded must be set before saving, because an unset Date (year 1) is below the
        ' SqlDbType.DateTime range.
        SQLCommand.Parameters.Add("@DateAdded", SqlDbType.DateTime).Value = DateAdded
        SQLCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = PUserID
        SQLCommand.Parameters.Add("@OutID", SqlDbType.Int).Direction = ParameterDirection.Output
        Try
            SQLConnection.Open()
            SQLCommand.ExecuteNonQuery()
            ' @OutID can only be read after the command runs, and the procedure must set it or the
            ' conversion to Integer throws.
            ID = SQLCommand.Parameters("@OutID").Value
        Catch ex As Exception
            Throw
        Finally
            SQLConnection.Close()
            SQLConnection.Dispose()
            SQLConnection = Nothing
            SQLCommand.Dispose()
            SQLCommand = Nothing
        End Try
        Return True
    End Function
    Public Function Delete() As Boolean
        Dim SQLConnection As New SqlClient.SqlConnection(gConn)
        Dim SQLCommand As SqlClient.SqlCommand

        SQLCommand = SQLConnection.CreateCommand
        SQLCommand.CommandType = CommandType.StoredProcedure
        SQLCommand.CommandText = "uspDeletePropertyImage"
        ' Only ID is sent, so it must hold the stored key.
        SQLCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        Try
            SQLConnection.Open()
            SQLCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        Finally
            SQLConnection.Close()
            SQLConnection.Dispose()
            SQLConnection = Nothing
            SQLCommand.Dispose()
            SQLCommand = Nothing
        End Try
        Return True
    End Function
End Class
