' Keeps the last values used for one organisation, identified by OrgType and ID, so they can be
' read back as defaults. GetDetails fills the fields from the uspGetOrgLastEntry stored procedure,
' and Update writes them back through uspUpdateOrgEntry. Callers must set OrgType and ID before
' calling either method, because both are sent as the lookup key. The database holds the two flags
' as "Y"/"N" text and holds a missing property as NULL, which this structure keeps as 0. Both
' methods open and close their own connection on gConn for each call.
Imports System.Data.SqlClient
Imports NorteVo.ErrorHandler

Public Structure OrgLastEntry
    Public OrgType As Char ' C = Client, S = Supplier
    Public ID As String ' C = ClientID, S = SupplierID
    Public LastVATRate As Decimal
    Public LastNonVat As Boolean
    Public LastECSupply As Boolean
    Public LastType As String
    Public LastDepartment As String
    Public LastISOCurrencyCode As String
    Public LastTypeOfDocument As String
    Public LastSubjectMatter As String
    Public LastPropertyID As Integer

    ''' <summary>
    ''' Resets every value except the key to its empty state; the currency starts from
    ''' gDefault_ISOCurrencyCode rather than Nothing.
    ''' </summary>
    Public Sub Initialise()
        LastVATRate = 0
        LastNonVat = False
        LastECSupply = False
        LastType = Nothing
        LastDepartment = Nothing
        LastISOCurrencyCode = gDefault_ISOCurrencyCode
        LastTypeOfDocument = Nothing
        LastSubjectMatter = Nothing
        LastPropertyID = 0
    End Sub

    ''' <summary>
    ''' Fills the fields of the instance it is called on, so calling it on a copy of this structure,
    ''' such as a value returned by a property, leaves the original unchanged.
    ''' </summary>
    Public Sub GetDetails()
        Dim InsightCon As New SqlConnection(gConn)
        Dim InsightCmd As SqlCommand = InsightCon.CreateCommand

        InsightCmd.Parameters.Add("@OrgType", SqlDbType.NChar, 1).Value = OrgType
        InsightCmd.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = ID
        InsightCmd.CommandType = CommandType.StoredProcedure
        InsightCmd.CommandText = "uspGetOrgLastEntry"

        ' Resetting first means that if no row comes back, the caller sees the defaults from
        ' Initialise rather than values left over from an earlier organisation.
        Initialise()

        Try
            InsightCon.Open()
            Dim objReader As SqlDataReader = InsightCmd.ExecuteReader
            ' If more than one row is returned, each row overwrites the fields, so the last row
            ' wins.
            Do While objReader.Read
                If Not objReader.IsDBNull(0) Then
                    LastVATRate = objReader.GetDecimal(0)
                Else
                    LastVATRate = 0
                End If
                ' Only the first character is compared, so "Y" or "Yes" gives True and "N" gives
                ' False.
                If Not objReader.IsDBNull(1) Then
                    LastNonVat = (CChar(objReader.GetString(1)) = "Y")
                Else
                    LastNonVat = False
                End If
                If Not objReader.IsDBNull(2) Then
                    LastECSupply = (CChar(objReader.GetString(2)) = "Y")
                Else
                    LastECSupply = False
                End If
                If Not objReader.IsDBNull(3) Then
                    LastType = objReader.GetString(3)
                Else
                    LastType = Nothing
                End If
                If Not objReader.IsDBNull(4) Then
                    LastDepartment = objReader.GetString(4)
                Else
                    LastDepartment = Nothing
                End If
                ' A NULL currency column gives Nothing here, not the default currency that
                ' Initialise set.
                If Not objReader.IsDBNull(5) Then
                    LastISOCurrencyCode = objReader.GetString(5)
                Else
                    LastISOCurrencyCode = Nothing
                End If
                If Not objReader.IsDBNull(6) Then
                    LastTypeOfDocument = objReader.GetString(6)
                Else
                    LastTypeOfDocument = Nothing
                End If
                If Not objReader.IsDBNull(7) Then
                    LastSubjectMatter = objReader.GetString(7)
                Else
                    LastSubjectMatter = Nothing
                End If
                ' The result set may carry only eight columns; without a ninth, the property ID
                ' stays 0 instead of the read failing on index 8.
                If objReader.FieldCount > 8 Then
                    If Not objReader.IsDBNull(8) Then
                        LastPropertyID = objReader.GetInt32(8)
                    Else
                        LastPropertyID = 0
                    End If
                Else
                    LastPropertyID = 0
                End If
            Loop
            objReader.NextResult()
            objReader.Close()
            objReader = Nothing
        Catch ex As Exception
            ' Rethrows to the caller unchanged; the Finally block still closes the connection
            ' first.
            Throw
        Finally
            InsightCon.Close()
            InsightCon.Dispose()
            InsightCon = Nothing
            InsightCmd.Dispose()
            InsightCmd = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns 1 when the procedure runs and -1 when it throws; in that case the error is reported
    ''' through UnhandledExceptionHandler instead of being passed on.
    ''' </summary>
    Public Function Update() As Integer
        Update = 1
        Dim InsightCon As New SqlConnection(gConn)
        Dim InsightCmd As SqlCommand = InsightCon.CreateCommand

        InsightCmd.CommandText = "uspUpdateOrgEntry"
        InsightCmd.CommandType = CommandType.StoredProcedure

        InsightCmd.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = ID
        InsightCmd.Parameters.Add("@OrgType", SqlDbType.NChar, 1).Value = OrgType
        InsightCmd.Parameters.Add("@LastVATRate", SqlDbType.Decimal).Value = LastVATRate
        ' Booleans are sent as the single-character text that GetDetails expects to read back.
        InsightCmd.Parameters.Add("@LastNonVat", SqlDbType.NChar, 1).Value = If(LastNonVat, "Y", "N")
        InsightCmd.Parameters.Add("@LastECSupply", SqlDbType.NChar, 1).Value = If(LastECSupply, "Y", "N")
        InsightCmd.Parameters.Add("@LastType", SqlDbType.NVarChar, 50).Value = LastType
        InsightCmd.Parameters.Add("@LastDepartment", SqlDbType.NVarChar, 50).Value = LastDepartment
        InsightCmd.Parameters.Add("@LastISOCurrencyCode", SqlDbType.NChar, 3).Value = LastISOCurrencyCode
        InsightCmd.Parameters.Add("@LastTypeOfDocument", SqlDbType.NVarChar, 100).Value = LastTypeOfDocument
        InsightCmd.Parameters.Add("@LastSubjectMatter", SqlDbType.NVarChar, 100).Value = LastSubjectMatter
        ' A property ID of 0 is sent as NULL, and GetDetails maps NULL back to 0, so the value
        ' survives a save and reload.
        If LastPropertyID = 0 Then
            InsightCmd.Parameters.Add("@LastPropertyID", SqlDbType.Int).Value = DBNull.Value
        Else
            InsightCmd.Parameters.Add("@LastPropertyID", SqlDbType.Int).Value = LastPropertyID
        End If

        Try
            InsightCon.Open()
            InsightCmd.ExecuteNonQuery()
        Catch ex As Exception
            UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            Return -1
        Finally
            InsightCon.Close()
            InsightCon.Dispose()
            InsightCon = Nothing
            InsightCmd.Dispose()
            InsightCmd = Nothing
        End Try
    End Function

End Structure
