''' <summary>
''' Holds one image record attached to an entity and writes it to SQL Server through stored
''' procedures. AddUpdate and Delete each open their own connection from the connection string in
''' gConn, run one procedure and close the connection in a Finally block, so no connection is held
''' between calls. AddUpdate copies the key reported back by the procedure into ID. Delete sends
''' that same value, so an image saved through this instance can be deleted without reloading it.
''' </summary>
Public Class EntityImage
    Private _ID As Integer
    Private _EntityID As Integer
    Private _Type As String
    Private _Title As String
    Private _Description As String
    Private _Filename As String
    Private _Sequence As Integer
    Private _DateAdded As Date

    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property
    Public Property EntityID() As Integer
        Get
            Return _EntityID
        End Get
        Set(ByVal value As Integer)
            _EntityID = value
        End Set
    End Property
    Public Property Type() As String
        Get
            Return _Type
        End Get
        Set(ByVal value As String)
            _Type = value
        End Set
    End Property
    Public Property Title() As String
        Get
            Return _Title
        End Get
        Set(ByVal value As String)
            _Title = value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property
    Public Property Filename() As String
        Get
            Return _Filename
        End Get
        Set(ByVal value As String)
            _Filename = value
        End Set
    End Property
    Public Property Sequence() As Integer
        Get
            Return _Sequence
        End Get
        Set(ByVal value As Integer)
            _Sequence = value
        End Set
    End Property
    Public Property DateAdded() As Date
        Get
            Return _DateAdded
        End Get
        Set(ByVal value As Date)
            _DateAdded = value
        End Set
    End Property

    Public Function AddUpdate(PUserID As String, pInsightPathCurrent As String) As Boolean
        Dim SQLConnection As New SqlClient.SqlConnection(gConn)
        Dim SQLCommand As SqlClient.SqlCommand

        SQLCommand = SQLConnection.CreateCommand
        SQLCommand.CommandType = CommandType.StoredProcedure
        SQLCommand.CommandText = "uspUpdateEntityImage"
        SQLCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        SQLCommand.Parameters.Add("@EntityID", SqlDbType.Int).Value = EntityID
        ' Type is declared as a single character, and Title, Description and Filename as 100, 250
        ' and 250 characters; a Nothing string is passed as it is, with no conversion to DBNull.
        SQLCommand.Parameters.Add("@Type", SqlDbType.NChar, 1).Value = Type
        SQLCommand.Parameters.Add("@Title", SqlDbType.NVarChar, 100).Value = Title
        SQLCommand.Parameters.Add("@Description", SqlDbType.NVarChar, 250).Value = Description
        SQLCommand.Parameters.Add("@Filename", SqlDbType.NVarChar, 250).Value = Filename
        SQLCommand.Parameters.Add("@Sequence", SqlDbType.Int).Value = Sequence
        ' DateAdded must hold a real date before saving: an unset Date (year 1) lies below the
        ' range of SqlDbType.DateTime, so the call would fail.
        SQLCommand.Parameters.Add("@DateAdded", SqlDbType.DateTime).Value = DateAdded
        SQLCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = PUserID
        SQLCommand.Parameters.Add("@OutID", SqlDbType.Int).Direction = ParameterDirection.Output
        Try
            SQLConnection.Open()
            SQLCommand.ExecuteNonQuery()
            ' Output parameters can only be read after ExecuteNonQuery. The Object value is
            ' converted to Integer here, so the procedure must set @OutID or the conversion
            ' throws.
            ID = SQLCommand.Parameters("@OutID").Value
        Catch ex As Exception
            Throw
        Finally
            ' Runs whether or not the command threw, so the connection is released even when the
            ' exception is rethrown.
            SQLConnection.Close()
            SQLConnection.Dispose()
            SQLConnection = Nothing
            SQLCommand.Dispose()
            SQLCommand = Nothing
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Deletes by ID alone, so ID must already hold the stored key, either loaded or set by
    ''' AddUpdate.
    ''' </summary>
    Public Function Delete() As Boolean
        Dim SQLConnection As New SqlClient.SqlConnection(gConn)
        Dim SQLCommand As SqlClient.SqlCommand

        SQLCommand = SQLConnection.CreateCommand
        SQLCommand.CommandType = CommandType.StoredProcedure
        SQLCommand.CommandText = "uspDeleteEntityImage"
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
