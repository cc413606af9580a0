' Saves one product's selling price in one currency through uspUpdateProductPrice, either inside a
' caller's transaction or in one it opens and commits itself.
Imports System.Data.SqlClient

Public Structure ProductPrice

    Public ProductCode As String
    Public ISOCurrencyCode As String
    Public SellingPrice As Decimal
    Public MinimumCharge As Decimal
    Public LastUpdatedUser As String
    Public LastUpdatedTime As Date
    Public TaxIncludedInSellingPrice As Boolean

    ''' <summary>
    ''' When pSQlConn is Nothing, the method opens its own connection and transaction, commits on
    ''' success, rolls back on any error and disposes both. When a connection is passed, it must
    ''' already be open, and pSqlTrans should be its active transaction if one exists; committing is
    ''' left to the caller. Reassigning these parameters does not affect the caller's variables,
    ''' since they are passed by value.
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
        lCommand.CommandText = "uspUpdateProductPrice"
        lCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar, 20).Value = ProductCode
        lCommand.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = ISOCurrencyCode
        ' The base currency comes from the argument, since the structure has no field for it.
        lCommand.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = pBaseISOCurrencyCode
        lCommand.Parameters.Add("@SellingPrice", SqlDbType.Money).Value = SellingPrice
        lCommand.Parameters.Add("@MinimumCharge", SqlDbType.Money).Value = MinimumCharge
        lCommand.Parameters.Add("@TaxIncludedInSellingPrice", SqlDbType.Bit).Value = TaxIncludedInSellingPrice
        lCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        Try
            lCommand.ExecuteNonQuery()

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

End Structure
