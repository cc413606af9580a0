' Wraps stored procedure calls that hand out sequence numbers (general, cheque, invoice, credit
' note), look up or create a client section's active invoice, stamp invoice numbers onto jobs, and
' total cash payouts, income and sales over a date range for month-end work. Every database method
' opens its own SqlConnection from the shared gConn string, binds parameters, runs one stored
' procedure and reads back output parameters, a return value or one or two result sets. Most
' methods pass exceptions to ErrorHandler.UnhandledExceptionHandler with the shared user,
' application and mail settings and then carry on with whatever their result already holds, while
' the cheque and invoice number getters rethrow. CreateNewActiveInvoice builds on
' GetActiveInvoiceJobNumber: it first asks whether an active invoice exists and only when none
' does copies the linked contract job into a new one. The date-range methods cut both dates to
' midnight before sending them.
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Grid
Imports System.Text
Imports NorteVo

Partial Public Module CommonFormsubs

#Region " Addition and Removal from Active List Table"

    Public Function GetNextNumber(ByVal pParameterCode As Integer) As Integer
        Dim lNextNumber As Integer = 0
        Dim cn As SqlClient.SqlConnection
        cn = New SqlClient.SqlConnection(gConn)
        Dim SQLcmd As SqlCommand
        SQLcmd = cn.CreateCommand
        SQLcmd.Parameters.Add("@ParameterCode", SqlDbType.Int).Value = pParameterCode
        SQLcmd.Parameters.Add("@NextNumber", SqlDbType.Int).Direction = ParameterDirection.Output
        SQLcmd.CommandText = "uspGetNextNumber"
        SQLcmd.CommandType = CommandType.StoredProcedure
        Try
            cn.Open()
            SQLcmd.ExecuteNonQuery()
            ' CInt on a DBNull output would throw here and be caught below, which also gives 0.
            lNextNumber = CInt(SQLcmd.Parameters("@NextNumber").Value)

        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            ' Runs on both success and failure, releasing the connection and the command; every
            ' database method below repeats this cleanup.
            cn.Close()
            cn.Dispose()
            cn = Nothing
            SQLcmd.Dispose()
            SQLcmd = Nothing
        End Try
        Return lNextNumber
    End Function
    ''' <summary>
    ''' When pJob is linked to a contract (LinkedJobID &gt; 0) and no active invoice is found for
    ''' the job's branch, organisation, contract and client section, reads the contract job, turns
    ''' it into a new job and saves it with Add. Stock for each product line is drawn down as the
    ''' copy is built, and any shortfall is shown to the user before saving. Jobs with no linked
    ''' contract, or whose contract already has an active invoice, pass through with nothing
    ''' written.
    ''' </summary>
    Public Function CreateNewActiveInvoice(ByVal pJob As Job, ByVal pClientSalePerson As String, ByVal pClientPaymentTerms As Integer) As String

        Dim lStr As String = ""

        If pJob.LinkedJobID > 0 Then
            ' No client person is used in this lookup, so Nothing is passed and sent as DBNull. A
            ' result of 0 means none was found; a failed lookup also returns 0 and so leads into
            ' the creation branch.
            Dim lActiveJobNumber As Integer = GetActiveInvoiceJobNumber(pJob.BranchID, pJob.OrgId, Nothing, pJob.LinkedJobID, pJob.ClientSectionID)
            If lActiveJobNumber = 0 Then
                'We have no active invoices for this client section so make one.
                Dim lJob As New Job
                ' Read loads lJob using the contract's ID; the rest of this block rewrites what it
                ' loaded into a new job.
                lJob.Id = pJob.LinkedJobID
                lJob.Read(gUser.ID, gInsightPathCurrent)
                lJob.TypeOfJob = gDefaultJobType
                lJob.SaleType = gDefaultJobTypeDescription
                ' Order matters: the contract's ID must be copied into LinkedJobID before Id is
                ' cleared on the next line, otherwise the new job would lose its link to the
                ' contract.
                lJob.LinkedJobID = lJob.Id
                lJob.Id = 0
                ' Payments, invoice number and invoice date are cleared so the new job starts
                ' without the contract's payments or invoice details.
                lJob.JobPayments = Nothing
                ' Status 'A' is used when the dashboard's awaiting-invoice link is configured as
                ' "AwaitingInvoice", otherwise 'I'.
                If gDashboardAwaitingInvoiceLink = "AwaitingInvoice" Then
                    lJob.PaymentStatus = "A"c
                Else
                    lJob.PaymentStatus = "I"c
                End If
                lJob.InvoiceDetails.Number = 0
                lJob.InvoiceDetails.Date = Nothing
                ' A Nothing salesperson leaves the owner that was read from the contract in place.
                If Not pClientSalePerson Is Nothing Then
                    lJob.JobOwner = pClientSalePerson
                End If
                lJob.PaymentTerms = pClientPaymentTerms

                ' With month-name references on, Ref becomes a month name and year. A Date
                ' compared with Nothing is compared with its default (DateTime.MinValue), so this
                ' is true when no billing date has been set and the current date picks the month
                ' instead.
                If gUseMonthNameRefForJobs = True Then
                    If lJob.NextBillingDate = Nothing Then
                        'Invoice run hasn't yet occured so use current month for ref.
                        If Now.Day >= 5 Then 'Start new billing cycle
                            lJob.Ref = Now.ToString("MMMM") & " " & Now.ToString("yyyy")
                        Else 'Still using last months processing cycle I.E. Today is from 1-4 of the month so carry on using last months processing cycle until day 5 of this month
                            lJob.Ref = Now.AddMonths(-1).ToString("MMMM") & " " & Now.AddMonths(-1).ToString("yyyy")
                        End If
                    Else
                        ' A set billing date decides the month outright, whatever today's day of
                        ' the month is.
                        lJob.Ref = lJob.NextBillingDate.ToString("MMMM") & " " & lJob.NextBillingDate.ToString("yyyy")
                    End If
                End If

                lJob.Notes = ""
                Dim lAllocationErrors As String = ""
                If Not lJob.JobSections Is Nothing Then
                    ' Every section and detail line is reset for the copy; sections or detail
                    ' lists that are Nothing are skipped rather than treated as errors.
                    For Each lSection As JobSection In lJob.JobSections
                        lSection.ID = 0
                        If Not lSection.JobDetails Is Nothing Then
                            For Each lItem As JobDetail In lSection.JobDetails
                                Dim lLinkedJobDate As Date
                                ' Each line's InvoiceDate follows the same day-5 rule as Ref:
                                ' NextBillingDate when set, otherwise today from day 5 onward, or
                                ' the same day last month before that.
                                If lJob.NextBillingDate = Nothing Then
                                    'Use todays date or last months date depending on what day of the month it is.
                                    If Now.Day >= 5 Then 'Start new billing cycle
                                        lLinkedJobDate = Now
                                    Else 'Still using last months processing cycle I.E. Today is from 1-4 of the month
                                        lLinkedJobDate = Now.AddMonths(-1)
                                    End If
                                Else
                                    lLinkedJobDate = lJob.NextBillingDate
                                End If
                                lItem.InvoiceDate = lLinkedJobDate

                                ' Only lines with a product code touch stock; lines without one
                                ' keep their quantity unchanged and raise no shortfall.
                                If Not String.IsNullOrEmpty(lItem.ProductCode) Then
                                    'negative quantity to reduce values.
                                    Dim lQuantityAllocated As Decimal = UpdateStockLevelsonGridViewsandDB(lItem.ProductCode, lItem.Quantity * -1, lItem.StockItem, lJob.BranchID, lJob, Nothing, Nothing, Nothing, "Created Active Invoice From Contract " & pJob.LinkedJobID.ToString, False,
                                                                                                          lItem.ValueNet, lItem.ValueVAT, lItem.ValueGross, lItem.UnitPrice, lItem.VATRate)
                                    ' The stock call works in negative quantities for removal, so
                                    ' its result is negated back. Example: a line of 10 is sent as
                                    ' -10; if the call returns -6, lQuantityAllocated becomes 6, a
                                    ' shortfall line is recorded and the line's quantity drops to
                                    ' 6, so the saved job carries only what was allocated.
                                    lQuantityAllocated = lQuantityAllocated * -1
                                    If lItem.Quantity <> lQuantityAllocated Then
                                        lAllocationErrors = lAllocationErrors & "Item: " & lItem.InvoiceRef & " Original Quantity: " & lItem.Quantity.ToString & " Allocated Quantity:" & lQuantityAllocated.ToString & Environment.NewLine
                                        lItem.Quantity = lQuantityAllocated
                                    End If
                                End If

                                ' Zeroing each detail ID, like the section IDs above and the job
                                ' Id, keeps the contract's row identifiers off the copied lines.
                                lItem.ID = 0
                            Next
                        End If
                    Next
                End If
                ' In VB a string compared with Nothing is compared as an empty string, so this is
                ' true only when at least one shortfall line was appended. The message is
                ' informational; the job is still saved below with the reduced quantities.
                If lAllocationErrors <> Nothing Then
                    'Some stock items were insufficent to fulfill contract request.
                    XtraMessageBox.Show("Insufficent stock to allocate to job. The following lists the items where insufficent stock was available. " & Environment.NewLine & Environment.NewLine & lAllocationErrors, "Insufficent Stock on New Active Invoice", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If

                ' "Single" and gEnableMeasurements are passed through to Add unchanged.
                lJob.Add(gUser.ID, gInsightPathCurrent, "Single", gEnableMeasurements)
            End If

        End If

        Return lStr

    End Function

    Public Function GetActiveInvoiceJobNumber(ByVal pBranchID As Integer, ByVal pOrgId As String, ByVal pClientPersonID As String, ByVal pContractID As Integer, ByVal pClientSectionID As Integer) As Integer
        Dim lActiveJobNumber As Integer = 0
        Dim cn As SqlClient.SqlConnection
        cn = New SqlClient.SqlConnection(gConn)
        Dim SQLcmd As SqlCommand
        SQLcmd = cn.CreateCommand
        SQLcmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        ' For strings, = Nothing is also true for an empty string, so both Nothing and "" are sent
        ' as NULL.
        If pOrgId = Nothing Then
            SQLcmd.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            SQLcmd.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = pOrgId
        End If

        If pClientPersonID = Nothing Then
            SQLcmd.Parameters.Add("@ClientPersonID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            SQLcmd.Parameters.Add("@ClientPersonID", SqlDbType.NVarChar, 10).Value = pClientPersonID
        End If
        ' For an Integer, Nothing is 0, so a contract or client section ID of 0 is sent as NULL
        ' rather than as 0.
        If pContractID = Nothing Then
            SQLcmd.Parameters.Add("@ContractID", SqlDbType.Int).Value = DBNull.Value
        Else
            SQLcmd.Parameters.Add("@ContractID", SqlDbType.Int).Value = pContractID
        End If

        If pClientSectionID = Nothing Then
            SQLcmd.Parameters.Add("@ClientSectionID", SqlDbType.Int).Value = DBNull.Value
        Else
            SQLcmd.Parameters.Add("@ClientSectionID", SqlDbType.Int).Value = pClientSectionID
        End If

        SQLcmd.Parameters.Add("@ActiveJobNumber", SqlDbType.Int).Direction = ParameterDirection.Output
        SQLcmd.CommandText = "uspGetActiveInvoiceJobNumber"
        SQLcmd.CommandType = CommandType.StoredProcedure
        Try
            cn.Open()
            SQLcmd.ExecuteNonQuery()
            lActiveJobNumber = CInt(SQLcmd.Parameters("@ActiveJobNumber").Value)
        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            SQLcmd.Dispose()
            SQLcmd = Nothing
        End Try
        Return lActiveJobNumber

    End Function

    Public Function GetNextChequeNumber(ByVal pBranchID As Integer) As Integer
        Dim lNextNumber As Integer = 0

        Dim cn As SqlClient.SqlConnection
        cn = New SqlClient.SqlConnection(gConn)
        Dim SQLcmd As SqlCommand
        SQLcmd = cn.CreateCommand
        SQLcmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        SQLcmd.Parameters.Add("@NextNumber", SqlDbType.Int).Direction = ParameterDirection.Output
        SQLcmd.CommandText = "uspGetNextChequeNumber"
        SQLcmd.CommandType = CommandType.StoredProcedure
        Try
            cn.Open()
            SQLcmd.ExecuteNonQuery()
            lNextNumber = CInt(SQLcmd.Parameters("@NextNumber").Value)

        Catch ex As Exception
            Throw
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            SQLcmd.Dispose()
            SQLcmd = Nothing
        End Try
        Return lNextNumber
    End Function
    ''' <summary>
    ''' Stores pNextNumber as the branch's next cheque number. True is returned on every path,
    ''' including after an exception has gone to the error handler.
    ''' </summary>
    Public Function UpdateNextChequeNumber(ByVal pBranchID As Integer, ByVal pNextNumber As Integer) As Boolean
        Dim cn As SqlClient.SqlConnection
        cn = New SqlClient.SqlConnection(gConn)
        Dim SQLcmd As SqlCommand
        SQLcmd = cn.CreateCommand
        SQLcmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        SQLcmd.Parameters.Add("@NextNumber", SqlDbType.Int).Value = pNextNumber
        SQLcmd.CommandText = "uspUpdateNextChequeNumber"
        SQLcmd.CommandType = CommandType.StoredProcedure
        Try
            cn.Open()
            SQLcmd.ExecuteNonQuery()

        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            SQLcmd.Dispose()
            SQLcmd = Nothing
        End Try
        Return True
    End Function
    Public Function GetNextInvoiceNumber() As Integer
        Dim lNextInvoiceNumber As Integer = 0

        Dim cn As SqlClient.SqlConnection
        cn = New SqlClient.SqlConnection(gConn)
        Dim SQLcmd As SqlCommand
        SQLcmd = cn.CreateCommand
        SQLcmd.CommandText = "uspGetNextInvoiceNumber"
        SQLcmd.CommandType = CommandType.StoredProcedure
        SQLcmd.Parameters.Add("@return", SqlDbType.Int).Direction = ParameterDirection.ReturnValue
        Try
            cn.Open()
            SQLcmd.ExecuteNonQuery()
            lNextInvoiceNumber = CInt(SQLcmd.Parameters("@return").Value)

        Catch ex As Exception
            Throw
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            SQLcmd.Dispose()
            SQLcmd = Nothing
        End Try
        Return lNextInvoiceNumber
    End Function

    ''' <summary>
    ''' Writes the invoice number and date onto job pJobId. As with UpdateNextChequeNumber, True is
    ''' returned on every path, including after a handled exception.
    ''' </summary>
    Public Function UpdateJobwithInvoiceNumber(ByVal pJobId As Integer, ByVal pInvoiceNumber As Integer, ByVal pInvoiceDate As Date) As Boolean
        Dim cn As SqlClient.SqlConnection
        cn = New SqlClient.SqlConnection(gConn)
        Dim SQLcmd As SqlCommand
        SQLcmd = cn.CreateCommand
        SQLcmd.Parameters.Add("@JobID", SqlDbType.Int).Value = pJobId
        SQLcmd.Parameters.Add("@InvoiceNumber", SqlDbType.Int).Value = pInvoiceNumber
        SQLcmd.Parameters.Add("@InvoiceDate", SqlDbType.DateTime).Value = pInvoiceDate
        SQLcmd.CommandText = "uspUpdateJobWithInvoiceNumber"
        SQLcmd.CommandType = CommandType.StoredProcedure
        Try
            cn.Open()
            SQLcmd.ExecuteNonQuery()

        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            SQLcmd.Dispose()
            SQLcmd = Nothing
        End Try
        Return True

    End Function
    Public Function GetNextCreditNoteNumber(ByVal pMode As Char) As Integer
        Dim lNextCreditNumber As Integer = 0

        Dim cn As SqlClient.SqlConnection
        cn = New SqlClient.SqlConnection(gConn)
        Dim SQLcmd As SqlCommand
        SQLcmd = cn.CreateCommand
        SQLcmd.Parameters.Add("@Mode", SqlDbType.NChar, 1).Value = pMode
        SQLcmd.Parameters.Add("@NextCreditNoteNumber", SqlDbType.Int).Direction = ParameterDirection.Output
        SQLcmd.CommandText = "uspGetNextCreditNoteNumber"
        SQLcmd.CommandType = CommandType.StoredProcedure
        Try
            cn.Open()
            SQLcmd.ExecuteNonQuery()
            lNextCreditNumber = CInt(SQLcmd.Parameters("@NextCreditNoteNumber").Value)

        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            SQLcmd.Dispose()
            SQLcmd = Nothing
        End Try
        Return lNextCreditNumber
    End Function

#End Region

#Region " Monthly End Section"

    Public Function GetValueOfCashPayments(ByVal pBranchID As Integer, ByVal pStartDate As Date, ByVal pEndDate As Date, ByVal pFormMode As String, ByVal pPAYEOnly As Boolean) As Decimal
        Dim lValueOfCashPayments As Decimal = 0
        Dim cn As SqlClient.SqlConnection
        cn = New SqlClient.SqlConnection(gConn)
        Dim SQLcmd As SqlCommand
        SQLcmd = cn.CreateCommand
        SQLcmd.CommandText = "uspGetValueofCashPayouts"
        SQLcmd.CommandType = CommandType.StoredProcedure
        SQLcmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        ' .Date drops the time of day, so an end date of 14:30 is sent as midnight of that same
        ' day; how the range bounds are applied is up to the procedure.
        SQLcmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = pStartDate.Date
        SQLcmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = pEndDate.Date
        SQLcmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = gUser.ID
        SQLcmd.Parameters.Add("@PAYEOnly", SqlDbType.Bit).Value = pPAYEOnly

        ' Any form mode other than "Batch" asks for confirmed entries ("Y").
        If pFormMode = "Batch" Then
            SQLcmd.Parameters.Add("@ConfirmedEntry", SqlDbType.NChar, 1).Value = "N"
        Else
            SQLcmd.Parameters.Add("@ConfirmedEntry", SqlDbType.NChar, 1).Value = "Y"
        End If
        SQLcmd.Parameters.Add("@ViewAdjustments", SqlDbType.Bit).Value = gSystemViewAdjustments

        SQLcmd.Parameters.Add("@ValueOfCashPayouts", SqlDbType.Money).Direction = ParameterDirection.Output
        Try
            cn.Open()
            SQLcmd.ExecuteNonQuery()
            ' A NULL output leaves the result at 0 instead of failing inside CDec.
            If Not SQLcmd.Parameters("@ValueOfCashPayouts").Value Is DBNull.Value Then
                lValueOfCashPayments = CDec(SQLcmd.Parameters("@ValueOfCashPayouts").Value)
            End If
        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            SQLcmd.Dispose()
            SQLcmd = Nothing
        End Try
        Return lValueOfCashPayments
    End Function

    ''' <summary>
    ''' Totals income of type pTypeOfIncome for the branch and range. Net, VAT and gross come back
    ''' through the ByRef arguments; the function's own result is the integer from a row labelled
    ''' "Total Monthly Sales", or 0 when no such row appears.
    ''' </summary>
    Public Function GetIncomeByDates(ByVal pBranchID As Integer, ByVal pStartDate As Date, ByVal pEndDate As Date, ByVal pFormMode As String, ByVal pTypeOfIncome As Char, ByRef pNetValue As Decimal, ByRef pVATValue As Decimal, ByRef pGrossValue As Decimal) As Integer
        Dim lTotalMonthlySales As Integer = 0
        Dim cn As SqlClient.SqlConnection
        cn = New SqlClient.SqlConnection(gConn)
        Dim SQLcmd As SqlCommand
        SQLcmd = cn.CreateCommand
        SQLcmd.CommandText = "uspGetSalesByDates"
        SQLcmd.CommandType = CommandType.StoredProcedure
        SQLcmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        SQLcmd.Parameters.Add("@TypeOfIncome", SqlDbType.NChar, 1).Value = pTypeOfIncome
        SQLcmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = pStartDate.Date
        SQLcmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = pEndDate.Date
        If pFormMode = "Batch" Then
            SQLcmd.Parameters.Add("@ConfirmedEntry", SqlDbType.NChar, 1).Value = "N"
        Else
            SQLcmd.Parameters.Add("@ConfirmedEntry", SqlDbType.NChar, 1).Value = "Y"
        End If
        SQLcmd.Parameters.Add("@ViewAdjustments", SqlDbType.Bit).Value = gSystemViewAdjustments

        Try
            cn.Open()
            Dim SQLdataReader As SqlDataReader
            SQLdataReader = SQLcmd.ExecuteReader()
            ' Each row overwrites the ByRef totals, so with several rows the last non-NULL value
            ' per column wins; NULL columns or an empty result leave whatever value the caller
            ' passed in.
            Do While SQLdataReader.Read
                If Not SQLdataReader.IsDBNull(0) Then pNetValue = SQLdataReader.GetDecimal(0)
                If Not SQLdataReader.IsDBNull(1) Then pVATValue = SQLdataReader.GetDecimal(1)
                If Not SQLdataReader.IsDBNull(2) Then pGrossValue = SQLdataReader.GetDecimal(2)
                ' Rows may carry only three columns; column index 3 is read only when present, and
                ' the integer at index 4 is kept only when index 3 reads exactly "Total Monthly
                ' Sales".
                If SQLdataReader.FieldCount > 3 Then
                    If Not SQLdataReader.IsDBNull(3) Then
                        If SQLdataReader.GetString(3) = "Total Monthly Sales" Then
                            lTotalMonthlySales = SQLdataReader.GetInt32(4)
                        End If
                    End If
                End If
            Loop

        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            SQLcmd.Dispose()
            SQLcmd = Nothing
        End Try
        Return lTotalMonthlySales
    End Function

    ''' <summary>
    ''' Builds a summary list from two result sets: SaleType from the first set gets " (Invoices)"
    ''' appended, from the second " (Income)". pIncludeCashIncomePayments is passed straight to the
    ''' procedure. On failure the list holds whatever rows were added before the exception.
    ''' </summary>
    Public Function GetInvoicePaymentsByDates(ByVal pBranchID As Integer, ByVal pStartDate As Date, ByVal pEndDate As Date, ByVal pIncludeCashIncomePayments As Boolean) As List(Of InvoiceSummary)
        Dim lInvoiceSummaryList As New List(Of InvoiceSummary)
        Dim cn As SqlClient.SqlConnection
        cn = New SqlClient.SqlConnection(gConn)
        Dim SQLcmd As SqlCommand
        SQLcmd = cn.CreateCommand
        SQLcmd.CommandText = "uspGetInvoicePaymentsByDates"
        SQLcmd.CommandType = CommandType.StoredProcedure
        SQLcmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        SQLcmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = pStartDate.Date
        SQLcmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = pEndDate.Date
        SQLcmd.Parameters.Add("@ViewAdjustments", SqlDbType.Bit).Value = gSystemViewAdjustments
        SQLcmd.Parameters.Add("@IncludeCashIncomePayments", SqlDbType.Bit).Value = pIncludeCashIncomePayments

        Dim lInvoiceSummary As New InvoiceSummary
        Try
            cn.Open()
            Dim SQLdataReader As SqlDataReader
            SQLdataReader = SQLcmd.ExecuteReader()
            Do While SQLdataReader.Read
                ' NULL columns are skipped, so that field keeps the value it already held.
                If Not SQLdataReader.IsDBNull(0) Then lInvoiceSummary.SaleType = SQLdataReader.GetString(0) & " (Invoices)"
                If Not SQLdataReader.IsDBNull(1) Then lInvoiceSummary.ValueNet = SQLdataReader.GetDecimal(1)
                If Not SQLdataReader.IsDBNull(2) Then lInvoiceSummary.ValueVAT = SQLdataReader.GetDecimal(2)
                If Not SQLdataReader.IsDBNull(3) Then lInvoiceSummary.ValueGross = SQLdataReader.GetDecimal(3)
                lInvoiceSummaryList.Add(lInvoiceSummary)
            Loop
            ' NextResult moves to the second result set; if the procedure returns only one, the
            ' following loop reads no rows.
            SQLdataReader.NextResult()
            Do While SQLdataReader.Read
                If Not SQLdataReader.IsDBNull(0) Then lInvoiceSummary.SaleType = SQLdataReader.GetString(0) & " (Income)"
                If Not SQLdataReader.IsDBNull(1) Then lInvoiceSummary.ValueNet = SQLdataReader.GetDecimal(1)
                If Not SQLdataReader.IsDBNull(2) Then lInvoiceSummary.ValueVAT = SQLdataReader.GetDecimal(2)
                If Not SQLdataReader.IsDBNull(3) Then lInvoiceSummary.ValueGross = SQLdataReader.GetDecimal(3)
                lInvoiceSummaryList.Add(lInvoiceSummary)
            Loop
        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            SQLcmd.Dispose()
            SQLcmd = Nothing
        End Try
        Return lInvoiceSummaryList
    End Function


    ''' <summary>
    ''' Reads net, VAT and gross sales for the branch and range from the first result set and the
    ''' total of account payments received from the second. NULLs or missing rows leave the caller's
    ''' values unchanged, and on failure the values stay as far as reading had got before the error
    ''' handler was called.
    ''' </summary>
    Public Sub GetTotalDailySales(ByVal pBranchID As Integer, ByVal pStartDate As Date, ByVal pEndDate As Date, ByRef pNetValue As Decimal, ByRef pVATValue As Decimal, ByRef pGrossValue As Decimal, ByRef pTotalAccountPaymentsReceived As Decimal)
        Dim cn As SqlClient.SqlConnection
        cn = New SqlClient.SqlConnection(gConn)
        Dim SQLcmd As SqlCommand
        SQLcmd = cn.CreateCommand
        SQLcmd.CommandText = "uspGetTotalDailySales"
        SQLcmd.CommandType = CommandType.StoredProcedure
        SQLcmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        SQLcmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = pStartDate.Date
        SQLcmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = pEndDate.Date
        Try
            cn.Open()
            Dim SQLdataReader As SqlDataReader
            SQLdataReader = SQLcmd.ExecuteReader()
            Do While SQLdataReader.Read
                If Not SQLdataReader.IsDBNull(0) Then pNetValue = SQLdataReader.GetDecimal(0)
                If Not SQLdataReader.IsDBNull(1) Then pVATValue = SQLdataReader.GetDecimal(1)
                If Not SQLdataReader.IsDBNull(2) Then pGrossValue = SQLdataReader.GetDecimal(2)
            Loop
            SQLdataReader.NextResult()
            Do While SQLdataReader.Read
                If Not SQLdataReader.IsDBNull(0) Then pTotalAccountPaymentsReceived = SQLdataReader.GetDecimal(0)
            Loop
        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            SQLcmd.Dispose()
            SQLcmd = Nothing
        End Try
    End Sub
#End Region


End Module
