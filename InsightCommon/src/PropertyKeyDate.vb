' Describes one key date attached to a property and fetches lists of such dates from SQL Server.
' The six properties only store values for callers. GetPropertyKeyDates neither reads nor writes
' them: it calls a stored procedure with a property ID and a day count and returns the rows as a
' DataTable. The connection is opened per call and released in a Finally block.
Imports System.Data.SqlClient

Public Class PropertyKeyDate
    Private _PropertyID As Int32
    Private _SourceTable As String
    Private _ID As Int32
    Private _EntityName As String
    Private _KeyDateDescription As String
    Private _KeyDate As Date

    Public Property PropertyID() As Int32
        Get
            Return _PropertyID
        End Get
        Set(value As Int32)
            _PropertyID = value
        End Set
    End Property

    Public Property SourceTable() As String
        Get
            Return _SourceTable
        End Get
        Set(value As String)
            _SourceTable = value
        End Set
    End Property

    Public Property ID() As Int32
        Get
            Return _ID
        End Get
        Set(value As Int32)
            _ID = value
        End Set
    End Property

    Public Property EntityName() As String
        Get
            Return _EntityName
        End Get
        Set(value As String)
            _EntityName = value
        End Set
    End Property

    Public Property KeyDateDescription() As String
        Get
            Return _KeyDateDescription
        End Get
        Set(value As String)
            _KeyDateDescription = value
        End Set
    End Property

    Public Property KeyDate() As Date
        Get
            Return _KeyDate
        End Get
        Set(value As Date)
            _KeyDate = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the first result set of uspGetPropertyKeyDates as a new DataTable. The function name
    ''' doubles as the result variable, so the table exists before Fill runs. Errors are rethrown
    ''' unchanged after cleanup.
    ''' </summary>
    Public Function GetPropertyKeyDates(pPropertyId As Int32, pDueInDays As Int32) As DataTable
        GetPropertyKeyDates = New DataTable
        Dim lConn As SqlConnection = New SqlConnection(gConn)
        Dim lCMD As SqlCommand = lConn.CreateCommand

        lCMD.CommandText = "uspGetPropertyKeyDates"
        lCMD.CommandType = CommandType.StoredProcedure
        lCMD.Parameters.Add("@PropertyID", SqlDbType.Int).Value = pPropertyId
        lCMD.Parameters.Add("@DueinDays", SqlDbType.Int).Value = pDueInDays

        Dim lDA As SqlDataAdapter = New SqlDataAdapter(lCMD)
        Try
            lConn.Open()
            lDA.Fill(GetPropertyKeyDates)
        Catch ex As Exception
            Throw
        Finally
            ' Runs on success and failure alike, so the connection, adapter and command are
            ' released before any rethrown exception reaches the caller.
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lDA.Dispose()
            lDA = Nothing
            lCMD.Dispose()
            lCMD = Nothing
        End Try

    End Function

End Class
