' Shared helpers that reach the SQL Server database through stored procedures and data objects for
' the dashboard figures, bank-import records, logon parameters, multi-invoice creation, entity
' locking and recurrence due dates. The methods that query directly open a fresh SqlConnection
' from gConn, run one stored procedure, and close and dispose everything in Finally, so no
' connection outlives a call. Where a method catches an exception, it passes it to
' UnhandledExceptionHandler with the global user, app and mail settings and returns a fallback
' value instead of rethrowing. WriteBankTransaction takes linked expense and income IDs, the kind
' WriteDebitToDB and WriteCreditToDB return. TryLockEntity and UnLockEntity form a pair, and
' TryLockEntity calls UnLockEntity itself when a high-level user forces a release.
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Imports DevExpress.XtraScheduler
Imports SOLMELIN
Imports NorteVo

Partial Public Module CommonFormsubs

    ''' <summary>
    ''' Reads one result row from uspDashboardStats for a branch and user into a DashboardStats
    ''' value. Each figure comes as a pair: a whole-branch Total and a User figure for pUserID. The
    ''' two TasksSoon figures are derived afterwards rather than read.
    ''' </summary>
    Public Function GetDashboardStats(pBranchID As Integer, pUserID As String) As DashboardStats

        ' Fields are only assigned inside the read loop, so if the procedure returns no rows every
        ' field except the derived TasksSoon pair keeps this starting value.
        Dim lDashboardStats As DashboardStats = Nothing

        Dim lSQLConnection As New SqlConnection(gConn)
        Dim lSQLCommand As SqlCommand

        Dim lSQLDataReader As SqlDataReader

        lSQLCommand = lSQLConnection.CreateCommand
        lSQLCommand.CommandText = "uspDashboardStats"
        lSQLCommand.CommandType = CommandType.StoredProcedure
        ' The user ID parameter is NVarChar(10), so longer IDs will not fit the declared size.
        lSQLCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        lSQLCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        Try
            lSQLConnection.Open()

            lSQLDataReader = lSQLCommand.ExecuteReader

            ' Every row overwrites all fields, so if more than one row came back the last row's
            ' values would win.
            Do While lSQLDataReader.Read

                ' Each column is read by ordinal, 0 to 34, so these positions must match the
                ' procedure's column order exactly. A NULL column becomes 0 instead of raising an
                ' error.
                If Not lSQLDataReader.IsDBNull(0) Then
                    lDashboardStats.TasksOverDueUser = lSQLDataReader.GetInt32(0)
                Else
                    lDashboardStats.TasksOverDueUser = 0
                End If

                If Not lSQLDataReader.IsDBNull(1) Then
                    lDashboardStats.TasksOverDueTotal = lSQLDataReader.GetInt32(1)
                Else
                    lDashboardStats.TasksOverDueTotal = 0
                End If

                ' Columns 0 to 5 are task counts in user/total pairs for overdue, this week and
                ' later. From column 6 onwards the order flips to total then user.
                If Not lSQLDataReader.IsDBNull(2) Then
                    lDashboardStats.TasksWeekUser = lSQLDataReader.GetInt32(2)
                Else
                    lDashboardStats.TasksWeekUser = 0
                End If

                If Not lSQLDataReader.IsDBNull(3) Then
                    lDashboardStats.TasksWeekTotal = lSQLDataReader.GetInt32(3)
                Else
                    lDashboardStats.TasksWeekTotal = 0
                End If

                If Not lSQLDataReader.IsDBNull(4) Then
                    lDashboardStats.TasksLaterUser = lSQLDataReader.GetInt32(4)
                Else
                    lDashboardStats.TasksLaterUser = 0
                End If

                If Not lSQLDataReader.IsDBNull(5) Then
                    lDashboardStats.TasksLaterTotal = lSQLDataReader.GetInt32(5)
                Else
                    lDashboardStats.TasksLaterTotal = 0
                End If

                If Not lSQLDataReader.IsDBNull(6) Then
                    lDashboardStats.CountInProgressTotal = lSQLDataReader.GetInt32(6)
                Else
                    lDashboardStats.CountInProgressTotal = 0
                End If

                If Not lSQLDataReader.IsDBNull(7) Then
                    lDashboardStats.CountInProgressUser = lSQLDataReader.GetInt32(7)
                Else
                    lDashboardStats.CountInProgressUser = 0
                End If

                If Not lSQLDataReader.IsDBNull(8) Then
                    ' Money columns are read with GetSqlMoney, while the count columns use
                    ' GetInt32, which throws if the column is not an int.
                    lDashboardStats.ValueInProgressTotal = lSQLDataReader.GetSqlMoney(8)
                Else
                    lDashboardStats.ValueInProgressTotal = 0
                End If

                If Not lSQLDataReader.IsDBNull(9) Then
                    lDashboardStats.ValueInProgressUser = lSQLDataReader.GetSqlMoney(9)
                Else
                    lDashboardStats.ValueInProgressUser = 0
                End If

                If Not lSQLDataReader.IsDBNull(10) Then
                    lDashboardStats.CountAwaitingInvoiceTotal = lSQLDataReader.GetInt32(10)
                Else
                    lDashboardStats.CountAwaitingInvoiceTotal = 0
                End If

                If Not lSQLDataReader.IsDBNull(11) Then
                    lDashboardStats.CountAwaitingInvoiceUser = lSQLDataReader.GetInt32(11)
                Else
                    lDashboardStats.CountAwaitingInvoiceUser = 0
                End If

                If Not lSQLDataReader.IsDBNull(12) Then
                    lDashboardStats.ValueAwaitingInvoiceTotal = lSQLDataReader.GetSqlMoney(12)
                Else
                    lDashboardStats.ValueAwaitingInvoiceTotal = 0
                End If

                If Not lSQLDataReader.IsDBNull(13) Then
                    lDashboardStats.ValueAwaitingInvoiceUser = lSQLDataReader.GetSqlMoney(13)
                Else
                    lDashboardStats.ValueAwaitingInvoiceUser = 0
                End If

                If Not lSQLDataReader.IsDBNull(14) Then
                    lDashboardStats.CountAwaitingPaymentTotal = lSQLDataReader.GetInt32(14)
                Else
                    lDashboardStats.CountAwaitingPaymentTotal = 0
                End If

                If Not lSQLDataReader.IsDBNull(15) Then
                    lDashboardStats.CountAwaitingPaymentUser = lSQLDataReader.GetInt32(15)
                Else
                    lDashboardStats.CountAwaitingPaymentUser = 0
                End If

                If Not lSQLDataReader.IsDBNull(16) Then
                    lDashboardStats.ValueAwaitingPaymentTotal = lSQLDataReader.GetSqlMoney(16)
                Else
                    lDashboardStats.ValueAwaitingPaymentTotal = 0
                End If

                If Not lSQLDataReader.IsDBNull(17) Then
                    lDashboardStats.ValueAwaitingPaymentUser = lSQLDataReader.GetSqlMoney(17)
                Else
                    lDashboardStats.ValueAwaitingPaymentUser = 0
                End If

                If Not lSQLDataReader.IsDBNull(18) Then
                    lDashboardStats.CountOverdueTotal = lSQLDataReader.GetInt32(18)
                Else
                    lDashboardStats.CountOverdueTotal = 0
                End If

                If Not lSQLDataReader.IsDBNull(19) Then
                    lDashboardStats.CountOverdueUser = lSQLDataReader.GetInt32(19)
                Else
                    lDashboardStats.CountOverdueUser = 0
                End If

                If Not lSQLDataReader.IsDBNull(20) Then
                    lDashboardStats.ValueOverdueTotal = lSQLDataReader.GetSqlMoney(20)
                Else
                    lDashboardStats.ValueOverdueTotal = 0
                End If

                If Not lSQLDataReader.IsDBNull(21) Then
                    lDashboardStats.ValueOverdueUser = lSQLDataReader.GetSqlMoney(21)
                Else
                    lDashboardStats.ValueOverdueUser = 0
                End If

                If Not lSQLDataReader.IsDBNull(22) Then
                    lDashboardStats.CountContractsTotal = lSQLDataReader.GetInt32(22)
                Else
                    lDashboardStats.CountContractsTotal = 0
                End If

                If Not lSQLDataReader.IsDBNull(23) Then
                    lDashboardStats.CountContractsUser = lSQLDataReader.GetInt32(23)
                Else
                    lDashboardStats.CountContractsUser = 0
                End If

                If Not lSQLDataReader.IsDBNull(24) Then
                    lDashboardStats.CountQuotationsTotal = lSQLDataReader.GetInt32(24)
                Else
                    lDashboardStats.CountQuotationsTotal = 0
                End If

                If Not lSQLDataReader.IsDBNull(25) Then
                    lDashboardStats.CountQuotationsUser = lSQLDataReader.GetInt32(25)
                Else
                    lDashboardStats.CountQuotationsUser = 0
                End If

                If Not lSQLDataReader.IsDBNull(26) Then
                    lDashboardStats.ValueQuotationsTotal = lSQLDataReader.GetSqlMoney(26)
                Else
                    lDashboardStats.ValueQuotationsTotal = 0
                End If

                If Not lSQLDataReader.IsDBNull(27) Then
                    lDashboardStats.ValueQuotationsUser = lSQLDataReader.GetSqlMoney(27)
                Else
                    lDashboardStats.ValueQuotationsUser = 0
                End If

                If Not lSQLDataReader.IsDBNull(28) Then
                    lDashboardStats.OpenCustomerServiceCallsTotal = lSQLDataReader.GetInt32(28)
                Else
                    lDashboardStats.OpenCustomerServiceCallsTotal = 0
                End If

                If Not lSQLDataReader.IsDBNull(29) Then
                    lDashboardStats.OpenCustomerServiceCallsUser = lSQLDataReader.GetInt32(29)
                Else
                    lDashboardStats.OpenCustomerServiceCallsUser = 0
                End If

                ' LowStocks is the only figure in the row with no user/total split.
                If Not lSQLDataReader.IsDBNull(30) Then
                    lDashboardStats.LowStocks = lSQLDataReader.GetInt32(30)
                Else
                    lDashboardStats.LowStocks = 0
                End If

                If Not lSQLDataReader.IsDBNull(31) Then
                    lDashboardStats.CountPurchaseOrdersTotal = lSQLDataReader.GetInt32(31)
                Else
                    lDashboardStats.CountPurchaseOrdersTotal = 0
                End If

                If Not lSQLDataReader.IsDBNull(32) Then
                    lDashboardStats.CountPurchaseOrdersUser = lSQLDataReader.GetInt32(32)
                Else
                    lDashboardStats.CountPurchaseOrdersUser = 0
                End If

                If Not lSQLDataReader.IsDBNull(33) Then
                    lDashboardStats.ValuePurchaseOrdersTotal = lSQLDataReader.GetSqlMoney(33)
                Else
                    lDashboardStats.ValuePurchaseOrdersTotal = 0
                End If

                If Not lSQLDataReader.IsDBNull(34) Then
                    lDashboardStats.ValuePurchaseOrdersUser = lSQLDataReader.GetSqlMoney(34)
                Else
                    lDashboardStats.ValuePurchaseOrdersUser = 0
                End If

            Loop

            ' Soon means overdue plus due this week. For example, 3 overdue and 5 this week gives
            ' TasksSoonUser = 8. This is worked out from whatever the loop left in those fields.
            lDashboardStats.TasksSoonUser = lDashboardStats.TasksOverDueUser + lDashboardStats.TasksWeekUser

            lDashboardStats.TasksSoonTotal = lDashboardStats.TasksOverDueTotal + lDashboardStats.TasksWeekTotal

            lSQLDataReader.Close()

        Catch lException As Exception
            ' After an error the method still returns the stats as far as they were filled, with
            ' no error flag to the caller.
            UnhandledExceptionHandler(lException, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            ' Runs on success and on failure, so the connection and command are released either
            ' way.
            lSQLConnection.Close()
            lSQLConnection.Dispose()
            lSQLConnection = Nothing

            lSQLCommand.Dispose()
            lSQLCommand = Nothing

        End Try

        Return lDashboardStats

    End Function

    ''' <summary>
    ''' Saves one expense (debit) line of a batch and returns its database ID, read after AddUpdate
    ''' has run.
    ''' </summary>
    Public Function WriteDebitToDB(pSupplierType As String, pExpense As Expense) As Integer

        ' The supplier lookup runs only when neither a supplier ID nor a supplier-person ID is
        ' set, with each compared against its type's default.
        If pExpense.SupplierID = Nothing AndAlso pExpense.SupplierPersonID = Nothing Then

            ' The expense's own SupplierID is passed in the first position and again in the
            ' fourth, next to its name, the supplier type, PurchaseType and Department.
            GetSupplierIDByName(pExpense.SupplierID, pExpense.SupplierName, pSupplierType, pExpense.SupplierID, pExpense.PurchaseType, pExpense.Department)

        End If

        ' Saves under the current user and path with the "Batch" marker, the caller's supplier
        ' type and the default currency code.
        pExpense.AddUpdate(gUser.ID, gInsightPathCurrent, "Batch", pSupplierType, gDefault_ISOCurrencyCode, Nothing)

        Return pExpense.ID

    End Function

    ''' <summary>
    ''' Builds and adds an income (credit) record for one received amount, then returns its new ID.
    ''' </summary>
    Public Function WriteCreditToDB(pBranchID As Integer, pBankAccountID As Integer, pPaymentMethod As Char, pDate As Date, pRef As String, pClientID As String, pClientName As String,
                                    pAmount As Decimal, pISOCurrencyCode As String, pNotes As String, pAutoReconcile As Boolean) As Integer


        ' The record starts from Nothing and then has each field set below. Fields not set here
        ' are left at that starting value.
        Dim lIncome As Income = Nothing

        lIncome.BranchID = pBranchID
        lIncome.BankAccountID = pBankAccountID
        ' TypeOfIncome "V", PaymentStatus "P" and a blank AdjustmentType are fixed for every
        ' record made here. Only the caller's values vary.
        lIncome.TypeOfIncome = "V"c
        lIncome.Ref = pRef
        lIncome.InvoiceDate = pDate
        lIncome.ClientName = pClientName
        ' The client is resolved from pClientID and the name just stored, with the income's
        ' ClientID, IncomeType and Department passed in the later positions.
        GetSupplierIDByName(pClientID, lIncome.ClientName, "Client", lIncome.ClientID, lIncome.IncomeType, lIncome.Department)
        ' No VAT is split out, so net and gross both equal the amount. For example, 120.00 gives
        ' net 120.00, VAT 0 and gross 120.00.
        lIncome.ValueNet = pAmount
        lIncome.ValueVAT = 0
        lIncome.ValueGross = pAmount
        ' Invoice, payment and banked dates are all the single transaction date.
        lIncome.PaymentDate = pDate
        lIncome.BankedDate = pDate
        lIncome.PaymentStatus = "P"c
        lIncome.PaymentMethod = pPaymentMethod
        lIncome.AdjustmentType = " "c
        lIncome.ISOCurrencyCode = pISOCurrencyCode
        ' With auto-reconcile on, the record is stamped as reconciled now by the logged-in user.
        ' Otherwise the reconciliation fields stay unset.
        If pAutoReconcile Then
            lIncome.Reconciled = True
            lIncome.ReconciledDate = Now
            lIncome.ReconciledUser = gUser.ID
        End If
        lIncome.Notes = pNotes

        ' Added under the current user with the "Batch" marker, the default currency and the
        ' "Client" type.
        lIncome.Add(gUser.ID, gInsightPathCurrent, "Batch", gDefault_ISOCurrencyCode, "Client")

        Return lIncome.ID

    End Function

    ''' <summary>
    ''' Stores one bank-statement line of an import batch, linked to an expense and/or income ID,
    ''' and optionally marks it reconciled.
    ''' </summary>
    Public Sub WriteBankTransaction(pUserID As String, pImportBatchNumber As Integer, pBranchID As Integer, pBankAccountID As Integer, pAccountNumber As String, pDate As Date, pSequence As Integer, pType As String,
                                    pNarrative1 As String, pNarrative2 As String, pNarrative3 As String, pNarrative4 As String, pNarrative5 As String,
                                    pValue As Decimal, pLinkedExpenseID As Integer, pLinkedIncomeID As Integer, pISOCurrencyCode As String, pOrgID As String, pAutoReconcile As Boolean)


        ' The five narrative fields and the value are copied as given, with no trimming or sign
        ' checks here.
        Dim lBankTransaction As New BankTransaction
        lBankTransaction.BranchID = pBranchID
        lBankTransaction.BankAccountID = pBankAccountID
        lBankTransaction.AccountNumber = pAccountNumber
        lBankTransaction.LinkedExpenseID = pLinkedExpenseID
        lBankTransaction.LinkedIncomeID = pLinkedIncomeID
        lBankTransaction.Narrative1 = pNarrative1
        lBankTransaction.Narrative2 = pNarrative2
        lBankTransaction.Narrative3 = pNarrative3
        lBankTransaction.Narrative4 = pNarrative4
        lBankTransaction.Narrative5 = pNarrative5
        lBankTransaction.TransactionDate = pDate
        lBankTransaction.TransactionSequence = pSequence
        lBankTransaction.TransactionType = pType
        lBankTransaction.TransactionValue = pValue
        lBankTransaction.ISOCurrencyCode = pISOCurrencyCode
        ' LastUpdatedUser comes from pUserID, while the reconciliation stamp below uses the
        ' logged-in user, so the two can differ.
        lBankTransaction.LastUpdatedUser = pUserID
        lBankTransaction.ImportBatchNumber = pImportBatchNumber
        lBankTransaction.OrgID = pOrgID
        ' Same reconcile stamping as WriteCreditToDB, which lets a credit and its bank line be
        ' marked together when both are written with auto-reconcile.
        If pAutoReconcile Then
            lBankTransaction.Reconciled = True
            lBankTransaction.ReconciledDate = Now
            lBankTransaction.ReconciledUser = gUser.ID
        End If

        lBankTransaction.AddUpdate(True)

    End Sub

    ''' <summary>
    ''' Loads in public parameters which have to be loaded at LogOn
    ''' </summary>
    Public Function LoadParameters() As List(Of Parms)

        ' Starts as an empty list, so if loading fails the filtered return below yields an empty
        ' list.
        Dim lParms As New List(Of Parms)

        Try

            Dim lParm As Parms = Nothing
            ' Initialise is called before GetParameters reads the full parameter set.
            lParm.Initialise()

            lParms = lParm.GetParameters(True)

            ' The global branch and bank-account counts are the number of parameter rows under
            ' each code.
            gBranchListCount =
                (From p In lParms
                 Where p.Code = SOLMELIN.MyEnums.Parm_Branches).Count

            gBankAccountsCount =
                (From p In lParms
                 Where p.Code = SOLMELIN.MyEnums.Parm_BankAccounts).Count

            'The default Bank Account ID
            Dim lBankAccount As Parms = Nothing

            ' Looks for the bank-account parameter whose SubID is "DEFAULT". FirstOrDefault takes
            ' the first such row if several exist.
            lBankAccount = (From p In lParms
                            Where p.Code = SOLMELIN.MyEnums.Parm_BankAccounts And p.SubID = "DEFAULT").FirstOrDefault()

            ' Code is checked instead of testing for Nothing. This tells a real match from the
            ' default value that FirstOrDefault gives when no DEFAULT row exists, and in that case
            ' bank account 1 is used.
            If lBankAccount.Code = SOLMELIN.MyEnums.Parm_BankAccounts Then
                gDefaultBankAccountID = lBankAccount.ID
            Else
                gDefaultBankAccountID = 1
            End If

            'The default JobType
            Dim lJobType As Parms = Nothing

            ' Same DEFAULT lookup as the bank account, applied to the sale-type list.
            lJobType = (From p In lParms
                        Where p.Code = SOLMELIN.MyEnums.Parm_SaleTypeList And p.SubID = "DEFAULT").FirstOrDefault()

            ' A matching row supplies both the job-type ID and its description from CharValue.
            ' Otherwise "P" and "Professional Services" are used.
            If lJobType.Code = SOLMELIN.MyEnums.Parm_SaleTypeList Then
                gDefaultJobType = lJobType.ID
                gDefaultJobTypeDescription = lJobType.CharValue
            Else
                gDefaultJobType = "P"c
                gDefaultJobTypeDescription = "Professional Services"
            End If

            lParm = Nothing
        Catch lException As Exception
            ' Errors are reported under the "LoadJobTypes" label. The method still falls through
            ' to the return, which filters whatever lParms holds by then.
            UnhandledExceptionHandler(lException, "LoadJobTypes", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        End Try

        'Remove System Level Parms
        Return (From p In lParms
                Where p.Code <> 0 And p.Code <> SOLMELIN.MyEnums.Parm_SystemParameters).ToList

    End Function

    ''' <summary>
    ''' Runs uspCreateMultiInvoiceTables for the jobs in pJobList and returns True when the
    ''' procedure completes without an exception.
    ''' </summary>
    Public Function CreateMultiInvoiceTables(pBranchID As Integer, pInvoiceDate As Date, pJobList As String, pGeneratedInvoicesPaidStatus As Char,
                                             pUserID As String, pUpdateJobHeaderInvoiceDetails As Boolean) As Boolean

        Dim lSQLConnection As New SqlConnection(gConn)
        Dim lSQLCommand As SqlCommand

        lSQLCommand = lSQLConnection.CreateCommand
        lSQLCommand.CommandText = "uspCreateMultiInvoiceTables"
        lSQLCommand.CommandType = CommandType.StoredProcedure
        lSQLCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        lSQLCommand.Parameters.Add("@InvoiceDate", SqlDbType.DateTime).Value = pInvoiceDate
        ' The job list travels as one VarChar(5000) string, so the whole list must fit in 5000
        ' characters.
        lSQLCommand.Parameters.Add("@JobList", SqlDbType.VarChar, 5000).Value = pJobList
        ' The single-character paid status goes to a parameter spelled
        ' @GeneratedInvoicePaidStatus, singular, which is the name the procedure receives.
        lSQLCommand.Parameters.Add("@GeneratedInvoicePaidStatus", SqlDbType.Char, 1).Value = pGeneratedInvoicesPaidStatus
        lSQLCommand.Parameters.Add("@UpdateJobHeaderInvoiceDetails", SqlDbType.Bit).Value = pUpdateJobHeaderInvoiceDetails
        lSQLCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        Try
            lSQLConnection.Open()

            lSQLCommand.ExecuteNonQuery()
        Catch lException As Exception
            UnhandledExceptionHandler(lException, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            ' Finally still runs after this Return False, so the connection is closed on the
            ' failure path too.
            Return False
        Finally
            lSQLConnection.Close()
            lSQLConnection.Dispose()
            lSQLConnection = Nothing

            lSQLCommand.Dispose()
            lSQLCommand = Nothing
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Runs uspAutoReconcileCheques for one branch and bank account. It returns False only when an
    ''' exception was reported, and True otherwise.
    ''' </summary>
    Public Function AutoReconcileCheques(pBranchID As Integer, pBankAccountID As Integer) As Boolean

        Dim lSQLConnection As New SqlConnection(gConn)
        Dim lSQLCommand As SqlCommand

        lSQLCommand = lSQLConnection.CreateCommand
        lSQLCommand.CommandText = "uspAutoReconcileCheques"
        lSQLCommand.CommandType = CommandType.StoredProcedure
        lSQLCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        lSQLCommand.Parameters.Add("@BankAccountID", SqlDbType.Int).Value = pBankAccountID

        Try
            lSQLConnection.Open()

            lSQLCommand.ExecuteNonQuery()
        Catch lException As Exception
            UnhandledExceptionHandler(lException, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            Return False
        Finally
            lSQLConnection.Close()
            lSQLConnection.Dispose()
            lSQLConnection = Nothing

            lSQLCommand.Dispose()
            lSQLCommand = Nothing
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Returns the parent ID that uspGetExpenseParentID reports for an expense, or 0 when the call
    ''' fails.
    ''' </summary>
    Public Function GetExpenseParentID(pExpenseID As Integer) As Integer

        Dim lParentID As Integer = 0

        Dim lSQLConnection As New SqlConnection(gConn)
        Dim lSQLCommand As SqlCommand

        lSQLCommand = lSQLConnection.CreateCommand
        lSQLCommand.CommandText = "uspGetExpenseParentID"
        lSQLCommand.CommandType = CommandType.StoredProcedure
        lSQLCommand.Parameters.Add("@ExpenseID", SqlDbType.Int).Value = pExpenseID
        ' The parent ID comes back through an output parameter, not a result set, which is why
        ' ExecuteNonQuery is enough.
        lSQLCommand.Parameters.Add("@ParentID", SqlDbType.Int).Direction = ParameterDirection.Output

        Try
            lSQLConnection.Open()

            lSQLCommand.ExecuteNonQuery()

            ' This reads the output value only after ExecuteNonQuery has finished. A failure
            ' anywhere in the try, including this conversion to Integer, is reported and gives 0.
            lParentID = lSQLCommand.Parameters("@ParentID").Value
        Catch lException As Exception
            UnhandledExceptionHandler(lException, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            Return 0
        Finally
            lSQLConnection.Close()
            lSQLConnection.Dispose()
            lSQLConnection = Nothing

            lSQLCommand.Dispose()
            lSQLCommand = Nothing
        End Try

        Return lParentID

    End Function

    ''' <summary>
    ''' Asks uspLockRecord to lock a named entity for pUserID and returns the procedure's code. It
    ''' returns -1 on an exception and -9 when another user holds the lock. In that case the holder
    ''' comes back through pLockUser, and the user is told or, at a high enough level, offered a
    ''' forced unlock.
    ''' </summary>
    Public Function TryLockEntity(pBranchID As Integer, pUserID As String, pEntityName As String, ByRef pLockUser As String, pDisplayBranchMessage As Boolean) As Integer

        Dim lSQLConnection As New SqlConnection(gConn)
        Dim lSQLCommand As SqlCommand

        Dim lReturnCode As Integer

        lSQLCommand = lSQLConnection.CreateCommand
        ' The command type is set again to StoredProcedure once the procedure name is set below.
        ' Only the last setting counts when the command runs.
        lSQLCommand.CommandType = CommandType.Text
        lSQLCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        lSQLCommand.Parameters.Add("@RecordType", SqlDbType.NVarChar, 10).Value = "Entity"
        ' The record type is "Entity" and the record ID is NULL, so the lock is keyed on the
        ' entity name rather than on a record.
        lSQLCommand.Parameters.Add("@RecordID", SqlDbType.Int).Value = DBNull.Value
        lSQLCommand.Parameters.Add("@EntityName", SqlDbType.NVarChar, 50).Value = pEntityName
        lSQLCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        ' @Returncode and @LockUser are filled by the procedure and read back after execution.
        lSQLCommand.Parameters.Add("@Returncode", SqlDbType.Int).Direction = ParameterDirection.Output
        lSQLCommand.Parameters.Add("@LockUser", SqlDbType.NVarChar, 10).Direction = ParameterDirection.Output


        lSQLCommand.CommandText = "uspLockRecord"
        lSQLCommand.CommandType = CommandType.StoredProcedure

        Try

            lSQLConnection.Open()
            lSQLCommand.ExecuteNonQuery()

            lReturnCode = lSQLCommand.Parameters("@ReturnCode").Value
            ' A NULL lock user becomes Nothing, which shows as empty text in the messages below.
            If lSQLCommand.Parameters("@LockUser").Value Is DBNull.Value Then
                pLockUser = Nothing
            Else
                pLockUser = lSQLCommand.Parameters("@LockUser").Value
            End If

        Catch lException As Exception
            ' -1 marks a failed call, so it can never be confused with the -9
            ' locked-by-another-user case.
            lReturnCode = -1
            UnhandledExceptionHandler(lException, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            lSQLConnection.Close()
            lSQLConnection.Dispose()
            lSQLConnection = Nothing
            lSQLCommand.Dispose()
            lSQLCommand = Nothing
        End Try

        ' Only -9 triggers any UI. Every other code goes straight back to the caller.
        If lReturnCode = -9 Then
            Dim lTitle As String
            Dim lText As String

            ' The flag changes only the wording, branch versus form, not the locking itself.
            If pDisplayBranchMessage Then
                lTitle = "Branch Locked by Another User"
                lText = "Can't Change Branch. "
            Else
                lTitle = "Form Locked by Another User"
                lText = "Can not open form. "
            End If

            ' Only users whose access level is at least "8" are offered the forced unlock.
            ' Everyone else just gets the informational message.
            If gUser.AccessLevel >= "8" Then
                If XtraMessageBox.Show(lText & "It is being used by user " + pLockUser + "." & Environment.NewLine &
                                       "If you are sure that the user is not using the data you can force an Unlock. Only use this if you are sure that user " + pLockUser + " isn't using this data " & Environment.NewLine &
                                       "Unlocking it whilst user " + pLockUser + " is still using the data will result in you or user " + pLockUser + " losing their changes" & Environment.NewLine &
                                       "Please use this with care as unlocking whilst user " + pLockUser + " is working on this data WILL result in leaving the data in a inconsistent state",
                                       lTitle + ". Unlock?",
                                       MessageBoxButtons.YesNo, MessageBoxIcon.Error) = Windows.Forms.DialogResult.Yes Then
                    ' After a forced unlock, UnLockEntity's code replaces -9, so the caller
                    ' receives the unlock result rather than the original lock result.
                    lReturnCode = UnLockEntity(pBranchID, pUserID, pEntityName)
                    If lReturnCode < 0 Then
                        XtraMessageBox.Show("Unable to Unlock data")
                    End If
                End If
            Else
                ' This user is shown who holds the lock, and -9 is returned unchanged.
                XtraMessageBox.Show(lText + Environment.NewLine &
                                    "This data is being used by user: " + pLockUser,
                                    lTitle,
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If

        Return lReturnCode

    End Function

    ''' <summary>
    ''' Calls uspUnLockRecord for a named entity and returns the procedure's code, or -1 on an
    ''' exception.
    ''' </summary>
    Public Function UnLockEntity(pBranchID As Integer, pUserID As String, pEntityName As String) As Integer

        Dim lSQLConnection As New SqlConnection(gConn)
        Dim lSQLCommand As SqlCommand

        Dim lReturnCode As Integer

        lSQLCommand = lSQLConnection.CreateCommand
        lSQLCommand.CommandType = CommandType.Text
        lSQLCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        lSQLCommand.Parameters.Add("@RecordType", SqlDbType.NVarChar, 10).Value = "Entity"
        lSQLCommand.Parameters.Add("@RecordID", SqlDbType.Int).Value = DBNull.Value
        lSQLCommand.Parameters.Add("@EntityName", SqlDbType.NVarChar, 50).Value = pEntityName
        ' Unlike TryLockEntity, no @UserID or @LockUser is sent. Only the branch, record type,
        ' NULL record ID and entity name identify what to release.
        lSQLCommand.Parameters.Add("@Returncode", SqlDbType.Int).Direction = ParameterDirection.Output


        lSQLCommand.CommandText = "uspUnLockRecord"
        lSQLCommand.CommandType = CommandType.StoredProcedure

        Try

            lSQLConnection.Open()
            lSQLCommand.ExecuteNonQuery()

            lReturnCode = lSQLCommand.Parameters("@ReturnCode").Value
        Catch lException As Exception
            lReturnCode = -1
            UnhandledExceptionHandler(lException, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            lSQLConnection.Close()
            lSQLConnection.Dispose()
            lSQLConnection = Nothing
            lSQLCommand.Dispose()
            lSQLCommand = Nothing
        End Try

        Return lReturnCode

    End Function

    ''' <summary>
    ''' Returns the first occurrence of a recurrence pattern that starts on or after the later of
    ''' the pattern's own start and pRecurrenceStartDate, as long as it falls no later than the
    ''' pattern's end.
    ''' </summary>
    Public Function CalculateDuedate(pRecurrenceInfo As String, pRecurrenceStartDate As Date) As Date

        ' When the recurrence XML is Nothing, or the first occurrence lies past the end, no Return
        ' runs and the function gives the default Date value.
        If Not pRecurrenceInfo Is Nothing Then
            ' A throwaway storage only hosts a pattern appointment so the recurrence XML can be
            ' loaded and evaluated. Nothing is saved.
            Dim lStorage As SchedulerStorage = New SchedulerStorage
            Dim lAppointment As DevExpress.XtraScheduler.Appointment = lStorage.CreateAppointment(AppointmentType.Pattern)

            lAppointment.RecurrenceInfo.FromXml(pRecurrenceInfo)

            ' The end is captured before the start is moved, so the cut-off test uses the
            ' pattern's original end.
            Dim lEndDate As Date = lAppointment.RecurrenceInfo.End

            ' The start moves forward only. The comparison uses the date part of
            ' pRecurrenceStartDate, but the full value, time included, becomes the new start.
            If pRecurrenceStartDate.Date > lAppointment.RecurrenceInfo.Start Then

                lAppointment.RecurrenceInfo.Start = pRecurrenceStartDate

            End If

            ' Occurrence 0 from the calculator is the first occurrence counted from the possibly
            ' moved start, which is what makes it the next due date.
            Dim calc As OccurrenceCalculator = OccurrenceCalculator.CreateInstance(lAppointment.RecurrenceInfo)
            If calc.CalcOccurrenceStartTime(0) <= lEndDate Then

                'calc the next occurence from the original start date
                Return calc.CalcOccurrenceStartTime(0)

            End If
        End If

    End Function

End Module
