' Represents one bank statement line and writes it to SQL Server through stored procedures. Every
' method builds a new SqlConnection from gConn and a stored-procedure command whose typed
' parameters come from the structure's fields or its arguments. It then runs ExecuteNonQuery and
' closes and disposes both objects in Finally, so no connection or transaction is shared between
' calls. AddUpdate sends every field except TotalReceipt through SalesExclVAT and LastUpdatedTime.
' DeleteAllBankTransactionsByBatchNumber uses only ImportBatchNumber and turns return code 50000
' into a locked-date exception. The Reconcile methods use only ID plus their arguments.
Imports NorteVo.EnumUtils

''' <summary>
''' As a Structure it is copied on assignment and when passed ByVal, so set the fields on the same
''' variable that then calls AddUpdate or a Reconcile method; these methods only read fields and
''' never write any back.
''' </summary>
Public Structure BankTransaction

    ''' <summary>
    ''' Row key: AddUpdate sends it for both insert and update, and the Reconcile methods use it
    ''' alone to pick the row.
    ''' </summary>
    Public ID As Integer
    Public AccountNumber As String
    Public TransactionDate As Date
    Public TransactionSequence As Integer
    Public TransactionType As String
    Public Narrative1 As String
    Public Narrative2 As String
    Public Narrative3 As String
    Public Narrative4 As String
    Public Narrative5 As String
    Public TransactionValue As Decimal
    ''' <summary>
    ''' For both link IDs, 0 means no link, because AddUpdate sends 0 as NULL.
    ''' </summary>
    Public LinkedExpenseID As Integer
    Public LinkedIncomeID As Integer
    Public TotalReceipt As Decimal
    Public Sales As Decimal
    Public Rent As Decimal
    Public NonSales As Decimal
    Public VAT As Decimal
    Public SalesExclVAT As Decimal
    Public ISOCurrencyCode As String
    Public LastUpdatedTime As Date
    Public LastUpdatedUser As String
    ''' <summary>
    ''' Groups the rows of one imported statement; the batch delete reads nothing else.
    ''' </summary>
    Public ImportBatchNumber As Integer
    Public OrgID As String
    Public Reconciled As Boolean
    ''' <summary>
    ''' Left at the default Date, it is stored as NULL by AddUpdate.
    ''' </summary>
    Public ReconciledDate As Date
    Public ReconciledUser As String
    Public BankAccountID As Integer
    Public BranchID As Integer


    ''' <summary>
    ''' Uses the insert procedure when pAddNewRecord is True and the update procedure otherwise;
    ''' both get the identical parameter list, so a parameter added here must be accepted by both
    ''' procedures.
    ''' </summary>
    Public Sub AddUpdate(ByVal pAddNewRecord As Boolean)


        Dim lConnection As New SqlClient.SqlConnection(gConn)
        Dim lCommand As SqlClient.SqlCommand

        lCommand = lConnection.CreateCommand
        lCommand.CommandType = CommandType.StoredProcedure
        If pAddNewRecord Then
            lCommand.CommandText = "uspInsertBankTransaction"
        Else
            lCommand.CommandText = "uspUpdateBankTransaction"
        End If


        lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID
        lCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = Me.BranchID
        lCommand.Parameters.Add("@BankAccountID", SqlDbType.Int).Value = Me.BankAccountID
        lCommand.Parameters.Add("@AccountNumber", SqlDbType.NVarChar, 20).Value = Me.AccountNumber
        ' Only the date part is sent, e.g. a TransactionDate of 14:30 on a day goes as midnight of
        ' that day.
        lCommand.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = Me.TransactionDate.Date
        lCommand.Parameters.Add("@TransactionSequence", SqlDbType.Int).Value = Me.TransactionSequence
        lCommand.Parameters.Add("@TransactionType", SqlDbType.NVarChar, 20).Value = Me.TransactionType
        lCommand.Parameters.Add("@Narrative1", SqlDbType.NVarChar, 50).Value = Me.Narrative1
        ' In VB, a String equals Nothing when it is Nothing or zero-length, so either case sends
        ' NULL for the optional narratives; Narrative1 and the other strings above are passed as
        ' they are.
        If Narrative2 = Nothing Then
            lCommand.Parameters.Add("@Narrative2", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@Narrative2", SqlDbType.NVarChar, 50).Value = Me.Narrative2
        End If
        If Narrative3 = Nothing Then
            lCommand.Parameters.Add("@Narrative3", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@Narrative3", SqlDbType.NVarChar, 50).Value = Me.Narrative3
        End If
        If Narrative4 = Nothing Then
            lCommand.Parameters.Add("@Narrative4", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@Narrative4", SqlDbType.NVarChar, 50).Value = Me.Narrative4
        End If
        If Narrative5 = Nothing Then
            lCommand.Parameters.Add("@Narrative5", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@Narrative5", SqlDbType.NVarChar, 50).Value = Me.Narrative5
        End If
        lCommand.Parameters.Add("@TransactionValue", SqlDbType.Money).Value = Me.TransactionValue
        ' An Integer equals Nothing when it is 0, so LinkedExpenseID = 0 sends NULL while 42 sends
        ' 42; LinkedIncomeID below follows the same rule.
        If LinkedExpenseID = Nothing Then
            lCommand.Parameters.Add("@LinkedExpenseID", SqlDbType.Int).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@LinkedExpenseID", SqlDbType.Int).Value = Me.LinkedExpenseID
        End If
        If LinkedIncomeID = Nothing Then
            lCommand.Parameters.Add("@LinkedIncomeID", SqlDbType.Int).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@LinkedIncomeID", SqlDbType.Int).Value = Me.LinkedIncomeID
        End If
        lCommand.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = Me.ISOCurrencyCode
        lCommand.Parameters.Add("@LastUpdatedUser", SqlDbType.NVarChar, 10).Value = Me.LastUpdatedUser
        lCommand.Parameters.Add("@ImportBatchNumber", SqlDbType.Int).Value = Me.ImportBatchNumber
        ' Same string rule as the narratives: a Nothing or zero-length OrgID is stored as NULL.
        If Me.OrgID = Nothing Then
            lCommand.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = Me.OrgID
        End If
        lCommand.Parameters.Add("@Reconciled", SqlDbType.Bit).Value = Me.Reconciled
        ' Added as NULL first and overwritten only when ReconciledDate differs from the default
        ' Date, so an unset year-1 date never reaches the SQL datetime parameter, whose range
        ' starts in 1753.
        lCommand.Parameters.Add("@ReconciledDate", SqlDbType.DateTime).Value = DBNull.Value
        If Me.ReconciledDate <> Nothing Then
            lCommand.Parameters.Item(lCommand.Parameters.IndexOf("@ReconciledDate")).Value = Me.ReconciledDate
        End If
        ' Same pattern: NULL unless ReconciledUser holds text.
        lCommand.Parameters.Add("@ReconciledUser", SqlDbType.NVarChar, 10).Value = DBNull.Value
        If Me.ReconciledUser <> Nothing Then
            lCommand.Parameters.Item(lCommand.Parameters.IndexOf("@ReconciledUser")).Value = Me.ReconciledUser
        End If


        ' Throw rethrows the original exception, and Finally closes and disposes the connection
        ' and command whether or not the procedure succeeded.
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

    Public Function DeleteAllBankTransactionsByBatchNumber() As Integer

        Dim lConnection As New SqlClient.SqlConnection(gConn)
        Dim lCommand As SqlClient.SqlCommand
        Dim lReturnCode As Integer

        lCommand = lConnection.CreateCommand
        lCommand.CommandType = CommandType.StoredProcedure
        lCommand.CommandText = "uspDeleteAllBankTransactionsByBatchNumber"
        lCommand.Parameters.Add("@ImportBatchNumber", SqlDbType.Int).Value = Me.ImportBatchNumber
        ' An output parameter, so its value can only be read after ExecuteNonQuery has finished.
        lCommand.Parameters.Add("@ReturnCode", SqlDbType.Int).Direction = ParameterDirection.Output

        Try
            lConnection.Open()
            lCommand.ExecuteNonQuery()

            lReturnCode = lCommand.Parameters("@ReturnCode").Value

        Catch ex As Exception
            Throw
        Finally

            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lCommand.Dispose()
            lCommand = Nothing

        End Try

        ' The message treats 50000 as a refusal because of the locked date. It is checked after
        ' Finally, so the connection is already closed when this is thrown. Any other code is
        ' returned unchanged.
        If lReturnCode = 50000 Then
            ' The "d" format gives gLockedDate as a short date in the current culture.
            Throw New Exception("This imported statement can not be deleted as " & Environment.NewLine &
                                "there are transactions before the locked date (" & gLockedDate.ToString("d") & ")")
        End If

        Return lReturnCode

    End Function

    Public Function NotUSEDReconcile(ByVal pUserID As String) As Boolean

        Dim lConnection As New SqlClient.SqlConnection(gConn)
        Dim lCommand As SqlClient.SqlCommand

        lCommand = lConnection.CreateCommand
        lCommand.CommandText = "uspReconcileBankTransaction"
        lCommand.CommandType = CommandType.StoredProcedure

        lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID
        lCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID


        Try

            lConnection.Open()
            lCommand.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally

            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lCommand.Dispose()
            lCommand = Nothing

        End Try

        Return True

    End Function
    Public Function ReconcileIncome(ByVal pUserID As String, ByVal pIncomeID As Integer) As Boolean

        Dim lConnection As New SqlClient.SqlConnection(gConn)
        Dim lCommand As SqlClient.SqlCommand

        lCommand = lConnection.CreateCommand
        lCommand.CommandText = "uspReconcileBankTransactionIncome"
        lCommand.CommandType = CommandType.StoredProcedure

        lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID
        If pIncomeID = Nothing Then
            lCommand.Parameters.Add("@IncomeID", SqlDbType.Int).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@IncomeID", SqlDbType.Int).Value = pIncomeID
        End If

        lCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID


        Try

            lConnection.Open()
            lCommand.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally

            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lCommand.Dispose()
            lCommand = Nothing

        End Try

        Return True

    End Function
    Public Function ReconcileJob(ByVal pUserID As String, ByVal pJobID As Integer) As Boolean

        Dim lConnection As New SqlClient.SqlConnection(gConn)
        Dim lCommand As SqlClient.SqlCommand

        lCommand = lConnection.CreateCommand
        lCommand.CommandText = "uspReconcileBankTransactionJob"
        lCommand.CommandType = CommandType.StoredProcedure

        lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID
        If pJobID = Nothing Then
            lCommand.Parameters.Add("@JobID", SqlDbType.Int).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@JobID", SqlDbType.Int).Value = pJobID
        End If

        lCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID


        Try

            lConnection.Open()
            lCommand.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally

            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lCommand.Dispose()
            lCommand = Nothing

        End Try

        Return True

    End Function
    Public Function ReconcileExpense(ByVal pUserID As String, ByVal pExpenseID As Integer) As Boolean

        Dim lConnection As New SqlClient.SqlConnection(gConn)
        Dim lCommand As SqlClient.SqlCommand

        lCommand = lConnection.CreateCommand
        lCommand.CommandText = "uspReconcileBankTransactionExpense"
        lCommand.CommandType = CommandType.StoredProcedure

        lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID
        If pExpenseID = Nothing Then
            lCommand.Parameters.Add("@ExpenseID", SqlDbType.Int).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@ExpenseID", SqlDbType.Int).Value = pExpenseID
        End If

        lCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        Try

            lConnection.Open()
            lCommand.ExecuteNonQuery()

        Catch ex As Exception
            Throw ex
        Finally

            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lCommand.Dispose()
            lCommand = Nothing

        End Try

        Return True

    End Function

End Structure
