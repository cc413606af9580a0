' Holds one product-supplier link with its cost price and currency, and moves it to and from SQL
' Server through stored procedures keyed by the integer ID. Read loads the fields for the current
' ID, AddUpdate saves them and writes back the ID the procedure returns, and Delete removes the
' row. AddUpdate uses the same own-or-shared connection pattern as ProductPrice, so several saves
' can share one caller's transaction.
Imports System.Data.SqlClient

Public Structure ProductSupplier

    Public ID As Integer
    Public ProductCode As String
    Public SupplierID As String
    Public SupplierName As String
    Public CostPrice As Decimal
    ''' <summary>
    ''' Only Read fills this, from column 11; AddUpdate does not send it.
    ''' </summary>
    Public BaseCurrencyCostPrice As Decimal
    Public SupplierProductCode As String
    Public Notes As String
    Public LastUpdatedUser As String
    Public LastUpdatedTime As Date
    Public MinimumCharge As Decimal
    Public ISOCurrencyCode As String
    Public BaseISOCurrencyCode As String

    ''' <summary>
    ''' Loads the row for the current ID. Column 0 is not read, so ID stays as given. The other
    ''' columns are copied only when not NULL, so NULL columns leave previous values in place. If no
    ''' row is found, nothing changes.
    ''' </summary>
    Public Sub Read()
        Dim lConnection As New SqlConnection(InsightSettings.gConn)
        Dim lCommand As SqlCommand = lConnection.CreateCommand
        Dim lReader As SqlDataReader

        lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID

        lCommand.CommandText = "uspRetrieveProductSupplier"
        lCommand.CommandType = CommandType.StoredProcedure

        Try

            lConnection.Open()

            lReader = lCommand.ExecuteReader()

            While lReader.Read()
                If Not lReader.IsDBNull(1) Then
                    ProductCode = lReader.GetString(1)
                End If
                If Not lReader.IsDBNull(2) Then
                    SupplierID = lReader.GetString(2)
                End If
                If Not lReader.IsDBNull(3) Then
                    SupplierName = lReader.GetString(3)
                End If
                If Not lReader.IsDBNull(4) Then
                    CostPrice = lReader.GetSqlMoney(4)
                End If
                If Not lReader.IsDBNull(5) Then
                    SupplierProductCode = lReader.GetString(5)
                End If
                If Not lReader.IsDBNull(6) Then
                    Notes = lReader.GetString(6)
                End If
                If Not lReader.IsDBNull(7) Then
                    LastUpdatedUser = lReader.GetString(7)
                End If
                If Not lReader.IsDBNull(8) Then
                    LastUpdatedTime = lReader.GetDateTime(8)
                End If
                If Not lReader.IsDBNull(9) Then
                    MinimumCharge = lReader.GetSqlMoney(9)
                End If
                If Not lReader.IsDBNull(10) Then
                    ISOCurrencyCode = lReader.GetString(10)
                End If
                ' Ordinals follow the procedure's result set: the base-currency cost price sits at
                ' 11, after the currency code at 10.
                If Not lReader.IsDBNull(11) Then
                    BaseCurrencyCostPrice = lReader.GetSqlMoney(11)
                End If
                If Not lReader.IsDBNull(12) Then
                    BaseISOCurrencyCode = lReader.GetString(12)
                End If
            End While

            lReader.Close()

        Catch ex As Exception

            Throw

        Finally

            lConnection.Close()
            lConnection.Dispose() : lConnection = Nothing
            lCommand.Dispose() : lCommand = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Connection handling matches ProductPrice.AddUpdate. With no pSQlConn, the method runs in its
    ''' own transaction and commits or rolls back; otherwise it uses the caller's open connection
    ''' and transaction, and the caller commits. pBaseISOCurrencyCode is sent in place of the
    ''' BaseISOCurrencyCode field.
    ''' </summary>
    Public Sub AddUpdate(pSQlConn As System.Data.SqlClient.SqlConnection, pSqlTrans As System.Data.SqlClient.SqlTransaction, ByVal pUserID As String, ByVal pBaseISOCurrencyCode As String)

        Dim lOurConnection As Boolean
        If pSQlConn Is Nothing Then
            lOurConnection = True
            pSQlConn = New SqlConnection(InsightSettings.gConn)
        End If

        If lOurConnection Then
            pSQlConn.Open()
            pSqlTrans = pSQlConn.BeginTransaction
        End If

        Dim lCommand As SqlCommand = pSQlConn.CreateCommand
        lCommand.Transaction = pSqlTrans
        lCommand.CommandType = CommandType.StoredProcedure
        lCommand.CommandText = "uspUpdateProductSupplier"

        ' An ID of 0 is sent as NULL, so the procedure receives no key for a link that has not
        ' been saved; any other ID is passed as it is.
        If ID = 0 Then
            lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        End If
        lCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar, 20).Value = ProductCode
        lCommand.Parameters.Add("@SupplierID", SqlDbType.NVarChar, 10).Value = SupplierID
        lCommand.Parameters.Add("@CostPrice", SqlDbType.Money).Value = CostPrice
        lCommand.Parameters.Add("@SupplierProductCode", SqlDbType.NVarChar, 20).Value = SupplierProductCode
        lCommand.Parameters.Add("@Notes", SqlDbType.NVarChar, 254).Value = Notes
        lCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        lCommand.Parameters.Add("@MinimumCharge", SqlDbType.Money).Value = MinimumCharge
        lCommand.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = ISOCurrencyCode
        lCommand.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = pBaseISOCurrencyCode

        lCommand.Parameters.Add("@OutID", SqlDbType.Int).Direction = ParameterDirection.Output

        Try
            lCommand.ExecuteNonQuery()

            ' The procedure's @OutID is copied back into ID. After a first save with ID 0, the
            ' structure holds the value the procedure returned, and a later AddUpdate or Delete on
            ' this same variable uses it.
            ID = CInt(lCommand.Parameters("@OutID").Value)

            If lOurConnection Then pSqlTrans.Commit()

        Catch ex As Exception

            If lOurConnection Then pSqlTrans.Rollback()

            Throw

        Finally

            If lOurConnection Then
                pSQlConn.Close()
                pSQlConn.Dispose() : pSQlConn = Nothing
                pSqlTrans.Dispose() : pSqlTrans = Nothing
            End If

            lCommand.Dispose() : lCommand = Nothing

        End Try

    End Sub

    ''' <summary>
    ''' Calls uspDeleteProductSupplier for the current ID. An error while executing goes to the
    ''' NorteVo error handler rather than being rethrown here; errors opening the connection are
    ''' rethrown by the outer Catch.
    ''' </summary>
    Public Function Delete() As Integer

        Dim lReturn As Integer
        Try
            Dim lConnection As New SqlConnection(InsightSettings.gConn)
            lConnection.Open()
            Dim lCommand As SqlCommand = lConnection.CreateCommand

            lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID

            lCommand.CommandText = "uspDeleteProductSupplier"
            lCommand.CommandType = CommandType.StoredProcedure

            Try
                lCommand.ExecuteNonQuery()
            Catch ex As Exception
                NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", InsightSettings.gDebug, True, InsightSettings.gUser.ID, InsightSettings.gAppName)
            Finally
                lConnection.Close()
                lConnection.Dispose() : lConnection = Nothing
                lCommand.Dispose() : lCommand = Nothing
            End Try

        Catch ex As Exception
            Throw
        End Try

        Return lReturn

    End Function

End Structure
