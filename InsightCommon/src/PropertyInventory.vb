''' <summary>
''' Inventory entry for a property, optionally tied to a tenancy or room.
''' </summary>
Public Class PropertyInventory
    Private mID As Integer
    Private mPropertyID As Integer
    ''' <summary>
    ''' TenancyID and RoomID use 0 to mean no link, and AddUpdate turns 0 into NULL, so a real key
    ''' of 0 cannot be stored through this class.
    ''' </summary>
    Private mTenancyID As Integer
    Private mRoomID As Integer
    Private mEquipmentID As String
    Private mMake As String
    Private mModel As String
    Private mDescription As String

    Public Property ID() As Integer
        Get
            Return mID
        End Get
        Set(ByVal Value As Integer)
            mID = Value
        End Set
    End Property
    Public Property PropertyID() As Integer
        Get
            Return mPropertyID
        End Get
        Set(ByVal Value As Integer)
            mPropertyID = Value
        End Set
    End Property
    Public Property TenancyID() As Integer
        Get
            Return mTenancyID
        End Get
        Set(ByVal Value As Integer)
            mTenancyID = Value
        End Set
    End Property
    Public Property RoomID() As Integer
        Get
            Return mRoomID
        End Get
        Set(ByVal Value As Integer)
            mRoomID = Value
        End Set
    End Property
    Public Property EquipmentID() As String
        Get
            Return mEquipmentID
        End Get
        Set(ByVal Value As String)
            mEquipmentID = Value
        End Set
    End Property
    Public Property Make() As String
        Get
            Return mMake
        End Get
        Set(ByVal Value As String)
            mMake = Value
        End Set
    End Property
    Public Property Model() As String
        Get
            Return mModel
        End Get
        Set(ByVal Value As String)
            mModel = Value
        End Set
    End Property
    Public Property Description() As String
        Get
            Return mDescription
        End Get
        Set(ByVal Value As String)
            mDescription = Value
        End Set
    End Property

    Public Function AddUpdate(PUserID As String, pInsightPathCurrent As String) As Boolean
        Dim SQLConnection As New SqlClient.SqlConnection(gConn)
        Dim SQLCommand As SqlClient.SqlCommand

        SQLCommand = SQLConnection.CreateCommand
        SQLCommand.CommandType = CommandType.StoredProcedure
        SQLCommand.CommandText = "uspUpdateInventoryList"
        SQLCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        SQLCommand.Parameters.Add("@PropertyID", SqlDbType.Int).Value = PropertyID
        ' Zero tenancy or room IDs are sent as NULL, meaning no link.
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
        ' EquipmentID is capped at 20 characters, and a longer value is cut. A Nothing value is
        ' sent as no value, not as NULL.
        SQLCommand.Parameters.Add("@EquipmentID", SqlDbType.NVarChar, 20).Value = EquipmentID
        ' @OutID is declared Output so the procedure can hand back a key, and it carries no input
        ' value.
        SQLCommand.Parameters.Add("@OutID", SqlDbType.Int).Direction = ParameterDirection.Output
        Try
            SQLConnection.Open()
            SQLCommand.ExecuteNonQuery()
            ' The output is read only after ExecuteNonQuery has finished, because output
            ' parameters are filled once the command completes; this replaces whatever ID was
            ' sent.
            ID = SQLCommand.Parameters("@OutID").Value
        Catch ex As Exception
            Throw
        Finally
            ' Cleanup runs on success and failure alike, closing the connection before disposing
            ' it and the command; the command was created before Try, so it is always assigned
            ' here.
            SQLConnection.Close()
            SQLConnection.Dispose()
            SQLConnection = Nothing
            SQLCommand.Dispose()
            SQLCommand = Nothing
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Deletes by ID alone; no other field is sent.
    ''' </summary>
    Public Function Delete() As Boolean
        ' Delete uses the same connection pattern as AddUpdate, returns True only when the
        ' procedure ran without error, and leaves this object's fields, ID included, unchanged.
        Dim SQLConnection As New SqlClient.SqlConnection(gConn)
        Dim SQLCommand As SqlClient.SqlCommand

        SQLCommand = SQLConnection.CreateCommand
        SQLCommand.CommandType = CommandType.StoredProcedure
        SQLCommand.CommandText = "uspDeleteInventoryList"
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
