' Loads, saves and deletes one room of a property through stored procedures, and keeps a folder on
' disk for the room under a root path the caller supplies. GetDetails and AddUpdate both end by
' calling CreateDirectory, which builds the folder from PropertyID and ID and records its full
' path in Dir. Delete relies on Dir to remove that folder, so it removes one only if an earlier
' call on this instance set Dir. Images and the private inventory list are filled on demand from
' module-level lookups keyed by this room's PropertyID and ID.
Imports System.IO

Public Class PropertyRoom
    Public ID As Integer
    Public PropertyID As Integer
    Public Sequence As Integer
    Public Title As String
    Public Type As String
    Public MarketingDescription As String
    Public Notes As String
    Public Length As Decimal
    Public Width As Decimal
    Public Height As Decimal
    Public Habitable As Boolean
    Public Communal As Boolean
    ''' <summary>
    ''' Full path of the room folder, set only by CreateDirectory when a root path was given;
    ''' Nothing until then.
    ''' </summary>
    Public Dir As String

    Public Images As List(Of PropertyImage)
    ''' <summary>
    ''' Private and filled only by GetInventoryList.
    ''' </summary>
    Private InventoryList As List(Of PropertyInventory)

    ''' <summary>
    ''' Requires ID to be set. Every other field is reset first, so a missing row leaves defaults
    ''' (0, False, Nothing) instead of values from an earlier load.
    ''' </summary>
    Public Sub GetDetails(pInsightPathCurrent As String)
        PropertyID = Nothing
        Sequence = Nothing
        Title = Nothing
        Type = Nothing
        MarketingDescription = Nothing
        Notes = Nothing
        Length = Nothing
        Width = Nothing
        Height = Nothing
        Habitable = Nothing
        Communal = Nothing

        Dim SQLConnection As SqlClient.SqlConnection = New SqlClient.SqlConnection(gConn)
        Dim SQLCommand As SqlClient.SqlCommand

        SQLCommand = SQLConnection.CreateCommand
        SQLCommand.CommandType = CommandType.StoredProcedure
        SQLCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID

        Try
            SQLConnection.Open()
            SQLCommand.CommandText = "uspGetPropertyRoom"
            Dim dr As SqlClient.SqlDataReader = SQLCommand.ExecuteReader
            ' Reads by ordinal starting at column 1; column 0 is not read. NULL columns keep their
            ' reset default, and if several rows come back the last one wins.
            While dr.Read
                If Not dr.IsDBNull(1) Then PropertyID = dr.GetInt32(1)
                If Not dr.IsDBNull(2) Then Sequence = dr.GetInt32(2)
                If Not dr.IsDBNull(3) Then Title = dr.GetString(3)
                If Not dr.IsDBNull(4) Then Type = dr.GetString(4)
                If Not dr.IsDBNull(5) Then MarketingDescription = dr.GetString(5)
                If Not dr.IsDBNull(6) Then Notes = dr.GetString(6)
                If Not dr.IsDBNull(7) Then Length = dr.GetDecimal(7)
                If Not dr.IsDBNull(8) Then Width = dr.GetDecimal(8)
                If Not dr.IsDBNull(9) Then Height = dr.GetDecimal(9)
                If Not dr.IsDBNull(10) Then Habitable = dr.GetBoolean(10)
                If Not dr.IsDBNull(11) Then Communal = dr.GetBoolean(11)
            End While
            dr.Close()
            ' Runs after the fields are loaded because the folder path uses PropertyID.
            CreateDirectory(pInsightPathCurrent)
        Catch ex As Exception
            Throw
        Finally
            SQLConnection.Close()
            SQLConnection.Dispose()
            SQLConnection = Nothing
            SQLCommand.Dispose()
            SQLCommand = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Like GetDetails, this ends by creating the room folder, but only after the procedure
    ''' succeeds and ID holds the returned key.
    ''' </summary>
    Public Function AddUpdate(PUserID As String, pInsightPathCurrent As String) As Boolean
        Dim SQLConnection As New SqlClient.SqlConnection(gConn)
        Dim SQLCommand As SqlClient.SqlCommand

        SQLCommand = SQLConnection.CreateCommand
        SQLCommand.CommandType = CommandType.StoredProcedure
        SQLCommand.CommandText = "uspUpdatePropertyRoom"
        SQLCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        SQLCommand.Parameters.Add("@PropertyID", SqlDbType.Int).Value = PropertyID
        SQLCommand.Parameters.Add("@Sequence", SqlDbType.Int).Value = Sequence
        SQLCommand.Parameters.Add("@Title", SqlDbType.NVarChar, 250).Value = Title
        SQLCommand.Parameters.Add("@Type", SqlDbType.NVarChar, 25).Value = Type
        ' Notes uses size -1, which SqlClient treats as nvarchar(max); MarketingDescription is
        ' capped at 4000 characters.
        SQLCommand.Parameters.Add("@MarketingDescription", SqlDbType.NVarChar, 4000).Value = MarketingDescription
        SQLCommand.Parameters.Add("@Notes", SqlDbType.NVarChar, -1).Value = Notes

        ' The three dimensions are built as explicit parameters with precision 7 and scale 4,
        ' which allows up to 3 digits before the point and 4 after. So 12.3456 fits, while 1000
        ' does not.
        Dim paramLength = New SqlClient.SqlParameter()
        paramLength.ParameterName = "@Length"
        paramLength.DbType = DbType.Decimal
        paramLength.Value = Length
        paramLength.Precision = 7
        paramLength.Scale = 4
        SQLCommand.Parameters.Add(paramLength)

        Dim paramWidth = New SqlClient.SqlParameter()
        paramWidth.ParameterName = "@Width"
        paramWidth.DbType = DbType.Decimal
        paramWidth.Value = Width
        paramWidth.Precision = 7
        paramWidth.Scale = 4
        SQLCommand.Parameters.Add(paramWidth)

        Dim paramHeight = New SqlClient.SqlParameter()
        paramHeight.ParameterName = "@Height"
        paramHeight.DbType = DbType.Decimal
        paramHeight.Value = Height
        paramHeight.Precision = 7
        paramHeight.Scale = 4
        SQLCommand.Parameters.Add(paramHeight)

        SQLCommand.Parameters.Add("@Habitable", SqlDbType.Bit).Value = Habitable
        SQLCommand.Parameters.Add("@Communal", SqlDbType.Bit).Value = Communal
        SQLCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = PUserID
        SQLCommand.Parameters.Add("@OutID", SqlDbType.Int).Direction = ParameterDirection.Output
        Try
            SQLConnection.Open()
            SQLCommand.ExecuteNonQuery()
            ' The returned key is stored before CreateDirectory, which names the folder "Room "
            ' plus ID, so the folder carries the key the procedure reported rather than the value
            ' that was sent.
            ID = SQLCommand.Parameters("@OutID").Value
            CreateDirectory(pInsightPathCurrent)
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
        SQLCommand.CommandText = "uspDeletePropertyRoom"
        SQLCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        ' PropertyID is sent along with ID, so both must be loaded before deleting.
        SQLCommand.Parameters.Add("@PropertyID", SqlDbType.Int).Value = PropertyID
        Try
            SQLConnection.Open()
            SQLCommand.ExecuteNonQuery()
            ' Reached only after the procedure succeeds, so a failed delete leaves the folder in
            ' place.
            DeleteDirectory()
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

    ''' <summary>
    ''' An empty or Nothing root skips the step and leaves Dir unchanged. Example: root C:\Insight,
    ''' PropertyID 12 and ID 5 give C:\Insight\Property 12\Room 5, and DirectoryInfo.Create also
    ''' makes the missing Property folder.
    ''' </summary>
    Private Sub CreateDirectory(pInsightPathCurrent As String)
        If Not String.IsNullOrEmpty(pInsightPathCurrent) Then
            Dim roomDir As String = pInsightPathCurrent & "\Property " & PropertyID.ToString & "\Room " & ID.ToString
            Dim di As New DirectoryInfo(roomDir)
            If Not di.Exists Then di.Create()
            Me.Dir = di.FullName
        End If
    End Sub
    Private Sub DeleteDirectory()
        Try
            ' Comparing a String to Nothing with = is also true for an empty string, so both cases
            ' skip the delete.
            If Dir = Nothing Then Exit Sub
            Try
                Dim di As New DirectoryInfo(Dir)
                If di.Exists Then
                    Try
                        ' Delete without the recursive flag fails on a folder that still holds
                        ' files. That error is swallowed, so the folder stays and the room's
                        ' Delete still returns True.
                        di.Delete()
                    Catch ex As Exception
                    End Try
                End If
            Catch ex As Exception
                Throw
            End Try
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Uses this room's PropertyID and ID together with the caller's type, tenancy and inventory
    ''' keys, and replaces Images.
    ''' </summary>
    Public Sub GetImages(pType As String, pTenancyID As Integer, pInventoryID As Integer)
        Images = GetPropertyImages(pType, PropertyID, pTenancyID, ID, pInventoryID)
    End Sub
    Public Sub GetInventoryList(pType As String, pTenancyID As Integer, pInventoryID As Integer)
        ' Replaces the private list using this room's PropertyID and ID with the given type and
        ' tenancy.
        InventoryList = GetPropertyInventoryList(pType, PropertyID, pTenancyID, ID)
    End Sub
End Class
