' Holds one training-log record and moves it to and from SQL Server through three stored
' procedures. Each call opens and closes its own connection, built from gConn. Read fills the
' fields from the row keyed by ID, AddUpdate sends every field plus the caller's user ID, and
' Delete removes the row keyed by ID. Because this is a Structure, Read changes only the variable
' it is called on, so a copy taken from a collection is not updated. DateTime.MinValue stands for
' an absent date.
Imports System.Data.SqlClient
Imports NorteVo
Public Structure TrainingLog
    Public ID As Integer
    Public ThirdPartyID As String
    Public Type As String
    Public Title As String
    Public TrainingDate As DateTime
    Public Provider As String
    Public CertificateNumber As String
    Public ExpiryDate As DateTime
    Public Cost As Decimal
    Public Notes As String
    Public FileName As String
    ''' <summary>
    ''' ID must be set before calling. Each non-null column overwrites its field, while a null
    ''' column leaves the field's prior value, except Cost, which falls back to 0. If no row comes
    ''' back, nothing changes, and if several rows come back, the last one wins.
    ''' </summary>
    Public Sub Read()
        Dim lConn As New SqlConnection(gConn)
        Dim lCMD As SqlCommand = lConn.CreateCommand
        lCMD.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        lCMD.CommandText = "uspRetrieveTrainingLog"
        lCMD.CommandType = Data.CommandType.StoredProcedure
        Try
            lConn.Open()
            Dim lReader As SqlDataReader = lCMD.ExecuteReader
            Do While lReader.Read
                If Not lReader.IsDBNull(0) Then ID = lReader.GetInt32(0)
                If Not lReader.IsDBNull(1) Then ThirdPartyID = lReader.GetString(1)
                If Not lReader.IsDBNull(2) Then Type = lReader.GetString(2)
                If Not lReader.IsDBNull(3) Then Title = lReader.GetString(3)
                If Not lReader.IsDBNull(4) Then TrainingDate = lReader.GetDateTime(4)
                If Not lReader.IsDBNull(5) Then Provider = lReader.GetString(5)
                If Not lReader.IsDBNull(6) Then CertificateNumber = lReader.GetString(6)
                If Not lReader.IsDBNull(7) Then ExpiryDate = lReader.GetDateTime(7)
                If Not lReader.IsDBNull(8) Then Cost = lReader.GetSqlMoney(8) Else Cost = 0
                ' Column 9 is the file name and column 10 the notes, the reverse of the order the
                ' fields are declared in.
                If Not lReader.IsDBNull(9) Then FileName = lReader.GetString(9)
                If Not lReader.IsDBNull(10) Then Notes = lReader.GetString(10)
            Loop
            lReader.Close()
        Catch ex As Exception
            Throw
        Finally
            ' Runs on success and on error, so the connection is released even when Throw
            ' rethrows.
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCMD.Dispose()
            lCMD = Nothing
        End Try
    End Sub
    Public Sub AddUpdate(pUserID As String)
        Dim lConn As New SqlConnection(gConn)
        Dim lCMD As SqlCommand = lConn.CreateCommand
        lCMD.CommandType = Data.CommandType.StoredProcedure
        lCMD.CommandText = "uspUpdateTrainingLog"
        lCMD.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        lCMD.Parameters.Add("@ThirdPartyID", SqlDbType.NVarChar, 10).Value = ThirdPartyID
        lCMD.Parameters.Add("@Type", SqlDbType.NVarChar, 20).Value = Type
        ' The parameter starts as NULL and is replaced only by a real date. For example, a record
        ' with no expiry keeps ExpiryDate at its default MinValue, so @ExpiryDate is sent as NULL.
        lCMD.Parameters.Add("@TrainingDate", SqlDbType.DateTime).Value = DBNull.Value
        If TrainingDate <> DateTime.MinValue Then lCMD.Parameters(lCMD.Parameters.IndexOf("@TrainingDate")).Value = TrainingDate
        lCMD.Parameters.Add("@ExpiryDate", SqlDbType.DateTime).Value = DBNull.Value
        If ExpiryDate <> DateTime.MinValue Then lCMD.Parameters(lCMD.Parameters.IndexOf("@ExpiryDate")).Value = ExpiryDate
        lCMD.Parameters.Add("@TrainingTitle", SqlDbType.NVarChar, 150).Value = Title
        lCMD.Parameters.Add("@Cost", SqlDbType.Money).Value = Cost
        lCMD.Parameters.Add("@CertificateNumber", SqlDbType.NVarChar, 25).Value = CertificateNumber
        lCMD.Parameters.Add("@Provider", SqlDbType.NVarChar, 250).Value = Provider
        lCMD.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = Notes
        lCMD.Parameters.Add("@Filename", SqlDbType.NVarChar, 250).Value = FileName
        lCMD.Parameters.Add("@User", SqlDbType.NVarChar, 10).Value = pUserID
        Try
            lConn.Open()
            lCMD.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCMD.Dispose()
            lCMD = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' An error from opening the connection is rethrown by the outer Catch. An error from the
    ''' procedure goes to UnhandledExceptionHandler and is not rethrown, so the caller gets 0 either
    ''' way.
    ''' </summary>
    Public Function Delete() As Integer
        Try
            Dim lConn As New SqlClient.SqlConnection(gConn)
            lConn.Open()
            Dim lCMD As SqlCommand = lConn.CreateCommand
            lCMD.Parameters.Add("@ID", SqlDbType.Int).Value = ID

            lCMD.CommandText = "uspDeleteTrainingLog"
            lCMD.CommandType = Data.CommandType.StoredProcedure
            Try
                lCMD.ExecuteNonQuery()
            Catch ex As Exception
                UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName)
            Finally
                lConn.Close()
                lConn.Dispose()
                lConn = Nothing
                lCMD.Dispose()
                lCMD = Nothing
            End Try
        Catch ex As Exception
            Throw
        End Try
        Return 0
    End Function
End Structure
