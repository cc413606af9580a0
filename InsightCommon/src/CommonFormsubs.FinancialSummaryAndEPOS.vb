' Gathers financial data for the forms in five ways: a stored-procedure query picked by entry
' type, an SMTP notification sender, an invoice-line VAT calculator, and three readers that pull
' daily till figures from external 3POS and ITS databases into a WeeklySalesSummaryData. The
' methods share module-level globals (gConn, gUser, gParameters and the SMTP settings) rather than
' state of their own. The external readers find a per-branch connection string in gParameters by
' ID "ConnectionString" and a system SubID, then run query text stored in the project resources.
' Every database method opens its own connection and closes it in a Finally block, so no
' connection outlives a call. Failures in the summary query go to the shared error handler, while
' the point-of-sale readers rethrow to their callers.
Partial Public Module CommonFormsubs

    ''' <summary>
    ''' Returns the entries of one kind for a branch and date range by choosing a stored procedure
    ''' from PType and passing it the same fixed parameter set every time. Blank search filters are
    ''' sent as NULL. The result is Nothing if anything fails before the DataSet is created, because
    ''' the Catch block swallows the error after reporting it.
    ''' </summary>
    Public Function GetFinancialSummaryEntriesDataSet(ByVal pBranchID As Integer, ByVal PType As String, ByVal pFormMode As String, ByVal pCashOnly As String, ByVal pSearchName As String, ByVal pSearchValue As String, ByVal pSearchRef As String, ByVal pStartDate As Date, ByVal pEndDate As Date) As DataSet
        Dim pDs As DataSet = Nothing

        'Create the connection object
        Dim dbConn As New SqlClient.SqlConnection(gConn)
        Dim dbCmd As SqlClient.SqlCommand = dbConn.CreateCommand

        dbCmd.CommandType = CommandType.StoredProcedure


        Try
            ' An unrecognised PType leaves CommandText empty, so the Fill below fails inside the
            ' Try and is reported by the error handler.
            If PType = "Income" Then
                dbCmd.CommandText = "uspGetIncomeEntries"
            ElseIf PType = "MoneyReceived" Then
                dbCmd.CommandText = "uspGetPaymentsReceived"
            ElseIf PType = "Expenditure" Then
                dbCmd.CommandText = "uspGetExpenseEntries"
            ElseIf PType = "Search" Then
                dbCmd.CommandText = "uspGetEntriesBySearchCriteria"
            ElseIf PType = "Unpaid" Then
                dbCmd.CommandText = "uspGetExpenseEntriesUnpaid"
            ElseIf PType = "NoInvoiceDate" Then
                dbCmd.CommandText = "uspGetExpenseEntriesNoInvoiceDate"
            ElseIf PType = "Flagged" Then
                dbCmd.CommandText = "uspGetFlaggedEntries"
            End If

            dbCmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
            ' Only the date part is sent, so a start of 14:30 on a day becomes midnight of that
            ' day; the range is whole days on both ends.
            dbCmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = pStartDate.Date
            dbCmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = pEndDate.Date

            ' In VB an empty string compares equal to Nothing, but the explicit check keeps the
            ' intent clear; either way the procedure receives NULL and can treat the filter as
            ' unused.
            If pSearchName Is Nothing OrElse pSearchName = "" Then
                dbCmd.Parameters.Add("@SearchName", SqlDbType.NVarChar, 50).Value = DBNull.Value
            Else
                ' Single quotes are doubled before the value is passed, so "O'Neil" reaches the
                ' procedure as "O''Neil".
                dbCmd.Parameters.Add("@SearchName", SqlDbType.NVarChar, 50).Value = pSearchName.Replace("'", "''")
            End If

            If pSearchValue Is Nothing OrElse pSearchValue = "" Then
                dbCmd.Parameters.Add("@SearchValue", SqlDbType.Money).Value = DBNull.Value
            Else
                ' Convert.ToDecimal parses with the current culture, so "12.50" becomes 12.50 on a
                ' point-decimal system; text that is not a number throws a FormatException, which
                ' lands in the Catch block.
                dbCmd.Parameters.Add("@SearchValue", SqlDbType.Money).Value = Convert.ToDecimal(pSearchValue)
            End If

            If pSearchRef Is Nothing OrElse pSearchRef = "" Then
                dbCmd.Parameters.Add("@SearchRef", SqlDbType.NVarChar, 50).Value = DBNull.Value
            Else
                dbCmd.Parameters.Add("@SearchRef", SqlDbType.NVarChar, 50).Value = pSearchRef
            End If

            dbCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = gUser.ID

            '19may2021 - include Import as a possible Form Mode value
            If pFormMode = "Batch" Or pFormMode = "Import" Then
                ' Batch and Import modes ask for unconfirmed entries ("N"); any other mode,
                ' including Nothing, asks for confirmed ones ("Y").
                dbCmd.Parameters.Add("@ConfirmedEntry", SqlDbType.NChar, 1).Value = "N"
            Else
                dbCmd.Parameters.Add("@ConfirmedEntry", SqlDbType.NChar, 1).Value = "Y"
            End If

            dbCmd.Parameters.Add("@ViewAdjustments", SqlDbType.Bit).Value = gSystemViewAdjustments

            If gUsePaymentDateInFinancialSummary = True Then
                ' The global Boolean is turned into an explicit bit value for the procedure.
                dbCmd.Parameters.Add("@UsePaymentDate", SqlDbType.Bit).Value = 1
            Else
                dbCmd.Parameters.Add("@UsePaymentDate", SqlDbType.Bit).Value = 0
            End If

            ' The adapter opens the closed connection itself for the Fill and closes it again, so
            ' no explicit Open is needed here.
            Dim sdadb As New SqlClient.SqlDataAdapter(dbCmd)

            ' The DataSet is named after the procedure, and it is created before Fill runs, so if
            ' Fill fails the caller still gets this empty DataSet instead of Nothing.
            pDs = New DataSet(dbCmd.CommandText)

            sdadb.Fill(pDs)

        Catch ex As System.Exception
            ' The error is reported through the shared handler together with user, application and
            ' SMTP details, and is not rethrown; the method then returns whatever pDs holds at
            ' that point.
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True,
                                    gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor,
                                          gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)

        Finally
            ' Runs whether or not the query worked; closing a connection the adapter has already
            ' closed does no harm.
            dbConn.Close()
            dbConn.Dispose()
            dbConn = Nothing

            dbCmd.Dispose()
            dbCmd = Nothing
        End Try

        Return pDs
    End Function

    ''' <summary>
    ''' Sends a plain-text email from the current user to one or more semicolon-separated addresses.
    ''' It quietly does nothing when the SMTP server or the recipient string is Nothing or empty,
    ''' since VB treats an empty string as equal to Nothing.
    ''' </summary>
    Public Sub SendEmailNotification(ByVal pSubject As String, ByVal pMessage As String, ByVal pRecipientEmailAddress As String)
        'exit if SMTP Server not setup
        If gSMTPServer = Nothing Then Exit Sub
        'exit if recipient email address not passed
        If pRecipientEmailAddress = Nothing Then Exit Sub

        Dim client As MailKit.Net.Smtp.SmtpClient

        If gSMTPLoggingEnabled = True Then
            ' With logging on, the SMTP conversation is appended to a file in the system path
            ' named from the user ID, the date as yyyyMMdd and the hour without padding, so each
            ' user gets a new log file every hour.
            client = New MailKit.Net.Smtp.SmtpClient(New MailKit.ProtocolLogger(gInsightSystemPath & "\SMTPlog_" & gUser.ID & System.DateTime.Now.ToString("yyyyMMdd") & System.DateTime.Now.Hour.ToString & ".txt", True))
        Else
            client = New MailKit.Net.Smtp.SmtpClient()
        End If

        ' The server certificate is accepted only when the SSL policy check reports no errors.
        client.ServerCertificateValidationCallback = Function(s, c, h, e) e = System.Net.Security.SslPolicyErrors.None

        Try
            ' The third argument is a Boolean, so gSMTPServerUseSSL chooses between an SSL
            ' connection and a plain one on the given port.
            client.Connect(gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL)

            'Note: only needed if the SMTP server requires authentication
            client.Authenticate(gEmailUserName, gEmailPassword)

            ' This is set after Connect and Authenticate, so the 30-minute limit covers the later
            ' Send and Disconnect and not the connection itself.
            client.Timeout = 1800000 'wait a max of 30 mins

            Dim message = New MimeKit.MimeMessage()

            ' The sender is the logged-in user's own address, trimmed, shown under the application
            ' and company name.
            message.From.Add(New MimeKit.MailboxAddress(gAppName & " " & gCompanyName, gUser.EmailAddress.Trim))

            Dim RecipientEmailAddressList() As String = pRecipientEmailAddress.Split(";"c)
            Dim i As Integer

            For i = 0 To RecipientEmailAddressList.Length - 1
                Dim pRecipientEmailAddress1 As String = RecipientEmailAddressList(i)
                pRecipientEmailAddress1 = pRecipientEmailAddress1.Trim
                If NorteVo.Validation.IsEmailAddress(pRecipientEmailAddress1) = True Then
                    ' Each recipient's display name is its own address.
                    message.To.Add(New MimeKit.MailboxAddress(pRecipientEmailAddress1, pRecipientEmailAddress1))
                End If
            Next

            message.Subject = pSubject

            Dim bodyBuilder = New MimeKit.BodyBuilder()

            bodyBuilder.TextBody = pMessage

            ' Only TextBody is set, so the message is plain text with no HTML part or attachments.
            message.Body = bodyBuilder.ToMessageBody()

            ' This method has no Catch block, so connection, authentication and send errors reach the
            ' caller.
            client.Send(message)

            ' Disconnect runs only when Send worked; the client is still disposed in Finally when
            ' any step throws.
            client.Disconnect(True)
        Finally
            client.Dispose()
        End Try
    End Sub

    ''' <summary>
    ''' Works out the net, VAT and gross values of one invoice line and returns them through the
    ''' ByRef parameters. Every result is rounded away from zero to pVATPrecision decimals, which
    ''' must be between 0 and 28 or Math.Round throws.
    ''' </summary>
    Public Sub CalculateInvoiceLineValues(ByVal pQuantity As Decimal, ByVal pUnitPrice As Decimal, ByVal pMinimumCharge As Decimal, ByVal pTaxIncludedInSellingPrice As Boolean, ByVal pVATRate As Decimal, ByRef pValueNET As Decimal, ByRef pValueVAT As Decimal, ByRef pValueGross As Decimal, ByVal pVATPrecision As Integer)
        'override unit price - if unit price is < minimum charge then use minimum charge
        If pMinimumCharge <> 0 Then
            ' The minimum applies to the unit price, not the line total: with unit price 5,
            ' minimum 8 and quantity 3, the line is priced at 8 each, so 24 in all; a minimum of 0
            ' turns the rule off.
            If pUnitPrice < pMinimumCharge Then
                pUnitPrice = pMinimumCharge
            End If
        End If

        If pTaxIncludedInSellingPrice = True Then
            'example: value=120 vatrate=20%
            'net = value/1.2
            'vat = value-net

            Dim pNetUnitPrice As Decimal = pUnitPrice / (1 + (pVATRate / 100))
            ' Worked example: unit price 10, quantity 3, VAT 20, precision 2 gives a net unit
            ' price of 8.3333..., a line net of 24.9999... that rounds to 25.00, VAT 30 - 25 =
            ' 5.00 and gross 30.00.
            pValueNET = pNetUnitPrice * pQuantity
            pValueNET = Math.Round(pValueNET, pVATPrecision, MidpointRounding.AwayFromZero)

            ' VAT is the remainder of the inclusive total minus the rounded net, so net plus VAT
            ' always equals the price times quantity, rounded to the same precision.
            pValueVAT = (pUnitPrice * pQuantity) - pValueNET
            pValueVAT = Math.Round(pValueVAT, pVATPrecision, MidpointRounding.AwayFromZero)

            pValueGross = pValueNET + pValueVAT
            pValueGross = Math.Round(pValueGross, pVATPrecision, MidpointRounding.AwayFromZero)

        Else
            'example: value=120 vatrate=20% gross=144
            'net = value
            'vat = value*0.2 (value x vatrate)

            Dim pNetUnitPrice As Decimal = pUnitPrice
            pValueNET = pNetUnitPrice * pQuantity
            pValueNET = Math.Round(pValueNET, pVATPrecision, MidpointRounding.AwayFromZero)

            ' VAT is worked out from the already rounded net: unit price 9.99 and quantity 3 give
            ' net 29.97, VAT 5.994 rounded to 5.99 and gross 35.96.
            pValueVAT = pValueNET * (pVATRate / 100)
            pValueVAT = Math.Round(pValueVAT, pVATPrecision, MidpointRounding.AwayFromZero)

            pValueGross = pValueNET + pValueVAT
            pValueGross = Math.Round(pValueGross, pVATPrecision, MidpointRounding.AwayFromZero)

        End If
    End Sub

    ''' <summary>
    ''' Reads the 3POS daily sales rows for a branch and date range. For each row it adds one entry
    ''' to each of seven MemoEntry lists and one DeptSale, all carrying that row's date, so item n
    ''' of every list refers to the same row. It throws if the branch has no 3POS connection string,
    ''' and any database error goes back to the caller.
    ''' </summary>
    Function Get3POSDataForWeek(ByVal pBranchID As Integer, ByVal pStartDate As Date, ByVal pEndDate As Date, ByVal pISOCurrencyCode As String) As WeeklySalesSummaryData
        Dim pWSData As New WeeklySalesSummaryData
        pWSData.BranchID = pBranchID
        pWSData.StartDate = pStartDate
        pWSData.EndDate = pEndDate
        pWSData.ChequeEntries = New List(Of MemoEntry)
        pWSData.AccountEntries = New List(Of MemoEntry)
        pWSData.CouponEntries = New List(Of MemoEntry)
        pWSData.CashSaleEntries = New List(Of MemoEntry)
        pWSData.CardSaleEntries = New List(Of MemoEntry)
        pWSData.ZReadEntries = New List(Of MemoEntry)
        pWSData.AccountPaymentEntries = New List(Of MemoEntry)
        pWSData.NetSalesEntries = New List(Of MemoEntry)
        pWSData.DeptSaleEntries = New List(Of DeptSale)

        ' Takes the first parameter row for this branch with ID "ConnectionString" and SubID
        ' "3POS"; its TextValue is the connection string and its CharValue is sent to the query as
        ' the location name.
        Dim pConnectionParm As Parms = gParameters.FirstOrDefault(Function(parm) parm.ID = "ConnectionString" AndAlso parm.SubID = "3POS" AndAlso parm.BranchID = pBranchID)

        'exit if no connection string entered
        If pConnectionParm.TextValue = Nothing Then Throw New System.Exception("3POS Connection Parameters not setup")

        'create 3POS DB connection
        Dim tPOSConn As New SqlClient.SqlConnection(pConnectionParm.TextValue)
        Dim tPOSCmd As SqlClient.SqlCommand = tPOSConn.CreateCommand
        ' The SQL comes from the project resource named 3POSDailySales, so changing the query
        ' means changing that resource, and its column order must match the ordinals read below.
        tPOSCmd.CommandText = My.Resources.ResourceManager.GetObject("3POSDailySales").ToString
        tPOSCmd.CommandType = CommandType.Text
        tPOSCmd.CommandTimeout = 180 'allow 3 mins to run in case big data
        ' AddWithValue infers the SQL types from the .NET values, so the dates go as DateTime with
        ' their time parts kept, unlike the summary query which keeps only the date.
        tPOSCmd.Parameters.AddWithValue("@StartDate", pStartDate)
        tPOSCmd.Parameters.AddWithValue("@EndDate", pEndDate)
        tPOSCmd.Parameters.AddWithValue("@LocationID", pConnectionParm.SubID)
        tPOSCmd.Parameters.AddWithValue("@LocationName", pConnectionParm.CharValue)

        Try
            'start transaction data
            tPOSConn.Open()

            'populate local data tables
            Dim dr As SqlClient.SqlDataReader = tPOSCmd.ExecuteReader()
            Dim pSaleDate As Date
            Dim pZRead As Decimal
            Dim pCoupons As Decimal
            Dim pChecks As Decimal
            Dim pCash As Decimal
            Dim pCards As Decimal
            Dim pAccounts As Decimal

            While dr.Read
                If Not dr.IsDBNull(0) Then
                    pSaleDate = dr.GetDateTime(0)
                Else
                    ' A NULL date becomes Nothing, which for a Date is its minimum value, and the
                    ' entries for that row are still added with that date.
                    pSaleDate = Nothing
                End If

                If Not dr.IsDBNull(1) Then
                    pZRead = dr.GetDecimal(1) 'gross
                Else
                    pZRead = 0 'gross
                End If

                ' Column layout per row: 0 sale date, 1 Z-read gross, 2 Z-read VAT, 3 cash, 4
                ' cards, 5 accounts, 6 and 7 coupons, 8 cheques.
                Dim pZReadVAT As Decimal
                If Not dr.IsDBNull(2) Then
                    pZReadVAT = dr.GetDecimal(2) 'VAT
                Else
                    pZReadVAT = 0 'VAT
                End If

                If Not dr.IsDBNull(3) Then
                    pCash = dr.GetDecimal(3) 'gross
                Else
                    pCash = 0 'gross
                End If

                If Not dr.IsDBNull(4) Then
                    pCards = dr.GetDecimal(4) 'gross
                Else
                    pCards = 0 'gross
                End If

                If Not dr.IsDBNull(5) Then
                    pAccounts = dr.GetDecimal(5) 'gross
                Else
                    pAccounts = 0 'gross
                End If

                ' Coupons is reset each row and then built from two columns, so 12.00 in column 6
                ' and 3.50 in column 7 give 15.50; a NULL column adds nothing.
                pCoupons = 0
                If Not dr.IsDBNull(6) Then
                    pCoupons += dr.GetDecimal(6) 'gross
                End If

                If Not dr.IsDBNull(7) Then
                    pCoupons += dr.GetDecimal(7) 'gross
                End If

                If Not dr.IsDBNull(8) Then
                    pChecks = dr.GetDecimal(8) 'gross
                Else
                    pChecks = 0 'gross
                End If

                ' Tender entries carry the amount as both net and gross with zero VAT; VAT is kept
                ' only on the DeptSale record below.
                Dim EntryMe As MemoEntry
                EntryMe = New MemoEntry
                EntryMe.BranchID = pBranchID
                EntryMe.TypeOfEntry = "Cheque"
                EntryMe.Description = "Cheque Sales"
                EntryMe.ISOCurrencyCode = pISOCurrencyCode
                EntryMe.EntryDate = pSaleDate
                EntryMe.NetAmount = pChecks
                EntryMe.VATAmount = 0
                EntryMe.GrossAmount = pChecks
                pWSData.ChequeEntries.Add(EntryMe)

                EntryMe = New MemoEntry
                EntryMe.BranchID = pBranchID
                EntryMe.TypeOfEntry = "Account"
                EntryMe.Description = "Account Sales"
                EntryMe.ISOCurrencyCode = pISOCurrencyCode
                EntryMe.EntryDate = pSaleDate
                EntryMe.NetAmount = pAccounts
                EntryMe.VATAmount = 0
                EntryMe.GrossAmount = pAccounts
                pWSData.AccountEntries.Add(EntryMe)

                EntryMe = New MemoEntry
                EntryMe.BranchID = pBranchID
                EntryMe.TypeOfEntry = "Coupon"
                EntryMe.Description = "Coupon Sales"
                EntryMe.ISOCurrencyCode = pISOCurrencyCode
                EntryMe.EntryDate = pSaleDate
                EntryMe.NetAmount = pCoupons
                EntryMe.VATAmount = 0
                EntryMe.GrossAmount = pCoupons
                pWSData.CouponEntries.Add(EntryMe)

                EntryMe = New MemoEntry
                EntryMe.BranchID = pBranchID
                EntryMe.TypeOfEntry = "CashSale"
                EntryMe.Description = "Cash Sales"
                EntryMe.ISOCurrencyCode = pISOCurrencyCode
                EntryMe.EntryDate = pSaleDate
                EntryMe.NetAmount = pCash
                EntryMe.VATAmount = 0
                EntryMe.GrossAmount = pCash
                pWSData.CashSaleEntries.Add(EntryMe)

                EntryMe = New MemoEntry
                EntryMe.BranchID = pBranchID
                EntryMe.TypeOfEntry = "CardSale"
                EntryMe.Description = "Card Sales"
                EntryMe.ISOCurrencyCode = pISOCurrencyCode
                EntryMe.EntryDate = pSaleDate
                EntryMe.NetAmount = pCards
                EntryMe.VATAmount = 0
                EntryMe.GrossAmount = pCards
                pWSData.CardSaleEntries.Add(EntryMe)

                EntryMe = New MemoEntry
                EntryMe.BranchID = pBranchID
                EntryMe.TypeOfEntry = "NetSales"
                EntryMe.Description = "Net Sales"
                EntryMe.ISOCurrencyCode = pISOCurrencyCode
                EntryMe.EntryDate = pSaleDate
                ' Net sales is the Z-read minus its VAT: a Z-read of 1200 with VAT of 200 gives
                ' 1000.
                EntryMe.NetAmount = (pZRead - pZReadVAT)
                EntryMe.VATAmount = 0
                EntryMe.GrossAmount = (pZRead - pZReadVAT)
                pWSData.NetSalesEntries.Add(EntryMe)

                'add dummy AccPymtRcd row
                EntryMe = New MemoEntry
                EntryMe.BranchID = pBranchID
                EntryMe.TypeOfEntry = "AccPymtRcd"
                EntryMe.Description = "Account Payments Received"
                EntryMe.ISOCurrencyCode = pISOCurrencyCode
                EntryMe.EntryDate = pSaleDate
                EntryMe.NetAmount = 0
                EntryMe.VATAmount = 0
                EntryMe.GrossAmount = 0
                pWSData.AccountPaymentEntries.Add(EntryMe)

                'this is not a summary figure. This is purely referential for reconciliation/reporting purposes.
                Dim ZReadEntry As New MemoEntry
                ZReadEntry.EntryDate = pSaleDate
                ZReadEntry.NetAmount = (pZRead)
                ZReadEntry.VATAmount = 0
                ZReadEntry.GrossAmount = (pZRead)
                pWSData.ZReadEntries.Add(ZReadEntry)

                'create Dept Sale record for 3POS POSItems
                Dim pSale As New DeptSale
                pSale.BranchID = pBranchID
                pSale.ISOCurrencyCode = pISOCurrencyCode
                pSale.SaleDate = pSaleDate
                pSale.ValueGross = pZRead
                pSale.ValueVAT = pZReadVAT
                pSale.ValueNet = (pZRead - pZReadVAT)
                pWSData.DeptSaleEntries.Add(pSale)
            End While
            dr.Close()

        Catch ex As System.Exception
            ' Rethrows the original exception with its stack trace so the caller deals with it;
            ' the Finally block still releases the connection and command.
            Throw
        Finally
            'could raise an error if there is no username in SQL that matches the current domain user
            tPOSConn.Close()
            tPOSConn.Dispose()
            tPOSConn = Nothing
            tPOSCmd.Dispose()
            tPOSCmd = Nothing
        End Try

        Return pWSData
    End Function

    ''' <summary>
    ''' Reads the ITS daily Z-read rows for a branch and date range in two result sets. The first
    ''' fills seven MemoEntry lists position by position, one entry per row in each. The second
    ''' holds account payments by date, which fill the matching zero-valued payment entries. It
    ''' builds no DeptSaleEntries list; GetITSDailyDeptSalesWeek reads ITS department sales on its
    ''' own.
    ''' </summary>
    Function GetITSZReadsForWeek(ByVal pBranchID As Integer, ByVal pStartDate As Date, ByVal pEndDate As Date, ByVal pISOCurrencyCode As String) As WeeklySalesSummaryData
        Dim pWSData As New WeeklySalesSummaryData
        pWSData.BranchID = pBranchID
        pWSData.StartDate = pStartDate
        pWSData.EndDate = pEndDate
        pWSData.ChequeEntries = New List(Of MemoEntry)
        pWSData.AccountEntries = New List(Of MemoEntry)
        pWSData.CouponEntries = New List(Of MemoEntry)
        pWSData.CashSaleEntries = New List(Of MemoEntry)
        pWSData.CardSaleEntries = New List(Of MemoEntry)
        pWSData.ZReadEntries = New List(Of MemoEntry)
        pWSData.AccountPaymentEntries = New List(Of MemoEntry)
        pWSData.NetSalesEntries = New List(Of MemoEntry)

        ' Same lookup as the 3POS reader but with SubID "ITS"; here CharValue is sent to the query
        ' as the branch address.
        Dim pConnectionParm As Parms = gParameters.FirstOrDefault(Function(parm) parm.ID = "ConnectionString" AndAlso parm.SubID = "ITS" AndAlso parm.BranchID = pBranchID)

        'exit if no connection string entered
        If pConnectionParm.TextValue = Nothing Then Throw New System.Exception("ITS Connection Parameters not setup")

        'create ITS DB connection
        Dim tITSConn As New SqlClient.SqlConnection(pConnectionParm.TextValue)
        Dim tITSCmd As SqlClient.SqlCommand = tITSConn.CreateCommand
        tITSCmd.CommandText = My.Resources.ResourceManager.GetObject("ITSDailyZReads").ToString
        tITSCmd.CommandType = CommandType.Text
        tITSCmd.CommandTimeout = 180 'allow 3 mins to run in case big data
        tITSCmd.Parameters.AddWithValue("@StartDate", pStartDate)
        tITSCmd.Parameters.AddWithValue("@EndDate", pEndDate)
        tITSCmd.Parameters.AddWithValue("@BranchAddress", pConnectionParm.CharValue)

        Try
            'start transaction data
            tITSConn.Open()

            'populate local data tables
            Dim dr As SqlClient.SqlDataReader = tITSCmd.ExecuteReader()
            Dim pSaleDate As Date
            Dim pZRead As Decimal
            Dim pVouchers As Decimal
            Dim pChecks As Decimal
            Dim pCash As Decimal
            Dim pCards As Decimal
            Dim pAccounts As Decimal
            Dim pAccountPayRcvd As Decimal
            Dim pNetSales As Decimal

            ' Column layout differs from 3POS: 0 sale date, 1 cheques, 2 accounts, 3 vouchers
            ' (stored as coupons), 4 cash, 5 cards, 6 account payments, 7 net sales, 8 Z-read.
            While dr.Read
                If Not dr.IsDBNull(0) Then
                    pSaleDate = dr.GetDateTime(0)
                Else
                    pSaleDate = Nothing
                End If

                If Not dr.IsDBNull(1) Then
                    pChecks = dr.GetDecimal(1) 'gross
                Else
                    pChecks = 0 'gross
                End If

                If Not dr.IsDBNull(2) Then
                    pAccounts = dr.GetDecimal(2) 'gross
                Else
                    pAccounts = 0 'gross
                End If

                If Not dr.IsDBNull(3) Then
                    pVouchers = dr.GetDecimal(3) 'coupons
                Else
                    pVouchers = 0 'coupons
                End If

                If Not dr.IsDBNull(4) Then
                    pCash = dr.GetDecimal(4)
                Else
                    pCash = 0 'gross
                End If

                If Not dr.IsDBNull(5) Then
                    pCards = dr.GetDecimal(5)
                Else
                    pCards = 0 'gross
                End If

                If Not dr.IsDBNull(6) Then
                    pAccountPayRcvd = dr.GetDecimal(6)
                Else
                    pAccountPayRcvd = 0 'gross
                End If

                If Not dr.IsDBNull(7) Then
                    pNetSales = dr.GetDecimal(7)
                Else
                    pNetSales = 0 'gross
                End If

                If Not dr.IsDBNull(8) Then
                    pZRead = dr.GetDecimal(8) 'gross
                Else
                    pZRead = 0 'gross
                End If

                Dim EntryMe As MemoEntry
                EntryMe = New MemoEntry
                EntryMe.BranchID = pBranchID
                EntryMe.TypeOfEntry = "Cheque"
                EntryMe.Description = "Cheque Sales"
                EntryMe.ISOCurrencyCode = pISOCurrencyCode
                EntryMe.EntryDate = pSaleDate
                EntryMe.NetAmount = pChecks
                EntryMe.VATAmount = 0
                EntryMe.GrossAmount = pChecks
                pWSData.ChequeEntries.Add(EntryMe)

                EntryMe = New MemoEntry
                EntryMe.BranchID = pBranchID
                EntryMe.TypeOfEntry = "Account"
                EntryMe.Description = "Account Sales"
                EntryMe.ISOCurrencyCode = pISOCurrencyCode
                EntryMe.EntryDate = pSaleDate
                EntryMe.NetAmount = pAccounts
                EntryMe.VATAmount = 0
                EntryMe.GrossAmount = pAccounts
                pWSData.AccountEntries.Add(EntryMe)

                EntryMe = New MemoEntry
                EntryMe.BranchID = pBranchID
                EntryMe.TypeOfEntry = "Coupon"
                EntryMe.Description = "Coupon Sales"
                EntryMe.ISOCurrencyCode = pISOCurrencyCode
                EntryMe.EntryDate = pSaleDate
                EntryMe.NetAmount = pVouchers
                EntryMe.VATAmount = 0
                EntryMe.GrossAmount = pVouchers
                pWSData.CouponEntries.Add(EntryMe)

                EntryMe = New MemoEntry
                EntryMe.BranchID = pBranchID
                EntryMe.TypeOfEntry = "CashSale"
                EntryMe.Description = "Cash Sales"
                EntryMe.ISOCurrencyCode = pISOCurrencyCode
                EntryMe.EntryDate = pSaleDate
                EntryMe.NetAmount = pCash
                EntryMe.VATAmount = 0
                EntryMe.GrossAmount = pCash
                pWSData.CashSaleEntries.Add(EntryMe)

                EntryMe = New MemoEntry
                EntryMe.BranchID = pBranchID
                EntryMe.TypeOfEntry = "CardSale"
                EntryMe.Description = "Card Sales"
                EntryMe.ISOCurrencyCode = pISOCurrencyCode
                EntryMe.EntryDate = pSaleDate
                EntryMe.NetAmount = pCards
                EntryMe.VATAmount = 0
                EntryMe.GrossAmount = pCards
                pWSData.CardSaleEntries.Add(EntryMe)

                EntryMe = New MemoEntry
                EntryMe.BranchID = pBranchID
                EntryMe.TypeOfEntry = "NetSales"
                EntryMe.Description = "Net Sales"
                EntryMe.ISOCurrencyCode = pISOCurrencyCode
                EntryMe.EntryDate = pSaleDate
                ' ITS supplies net sales as its own column, so nothing is worked out from the
                ' Z-read here.
                EntryMe.NetAmount = pNetSales
                EntryMe.VATAmount = 0
                EntryMe.GrossAmount = pNetSales
                pWSData.NetSalesEntries.Add(EntryMe)

                'add AccPymtRcd row. Zero amounts are replaced below from the payments result set
                EntryMe = New MemoEntry
                EntryMe.BranchID = pBranchID
                EntryMe.TypeOfEntry = "AccPymtRcd"
                EntryMe.Description = "Account Payments Received"
                EntryMe.ISOCurrencyCode = pISOCurrencyCode
                EntryMe.EntryDate = pSaleDate
                EntryMe.NetAmount = pAccountPayRcvd
                EntryMe.VATAmount = 0
                EntryMe.GrossAmount = pAccountPayRcvd
                pWSData.AccountPaymentEntries.Add(EntryMe)

                'this is not a summary figure. This is purely referential for reconciliation/reporting purposes.
                Dim ZReadEntry As New MemoEntry
                ZReadEntry.EntryDate = pSaleDate
                ZReadEntry.NetAmount = (pZRead)
                ZReadEntry.VATAmount = 0
                ZReadEntry.GrossAmount = (pZRead)
                pWSData.ZReadEntries.Add(ZReadEntry)
            End While
            ' Moves the reader to the second result set of the query text, the payment rows read
            ' by the loop below.
            dr.NextResult()

            'account payments reconciled from Billing for ITS branches
            'move data to a list type in local pWSData object
            Dim EntryList As New List(Of MemoEntry)
            EntryList.AddRange(pWSData.AccountPaymentEntries)

            Dim ListIndex As Integer = 0
            Dim pPaymentDate As Date
            Dim pPayAmount As Decimal

            While dr.Read
                If Not dr.IsDBNull(0) Then
                    ' As with sale dates, a NULL payment date becomes the Date minimum value, so
                    ' it can only match an entry whose sale date was also NULL.
                    pPaymentDate = dr.GetDateTime(0)
                Else
                    pPaymentDate = Nothing
                End If

                If Not dr.IsDBNull(1) Then
                    pPayAmount = dr.GetDecimal(1) 'gross
                Else
                    pPayAmount = 0 'gross
                End If

                'look for entry date in data table that matches payment input date
                ListIndex = 0
                For Each item In pWSData.AccountPaymentEntries
                    ' An entry is updated only when its date equals the payment date and its gross
                    ' is zero, so days that already had an amount from the first result set keep
                    ' it.
                    If item.EntryDate = pPaymentDate And item.GrossAmount = 0 Then
                        'update PayEntry in list the index pointed to by ListIndex
                        item.NetAmount = pPayAmount
                        item.VATAmount = 0
                        item.GrossAmount = pPayAmount
                        ' For example, a payment of 250 dated the third day fills the third entry
                        ' with net and gross 250 and VAT 0.
                        EntryList(ListIndex) = item
                    End If
                    ListIndex += 1
                Next
            End While
            'replace list in pWSData object
            pWSData.AccountPaymentEntries = EntryList

            dr.Close()

        Catch ex As System.Exception
            Throw
        Finally
            'could raise an error if there is no username in SQL that matches the current domain user
            tITSConn.Close()
            tITSConn.Dispose()
            tITSConn = Nothing
            tITSCmd.Dispose()
            tITSCmd = Nothing
        End Try

        Return pWSData
    End Function

    ''' <summary>
    ''' Reads ITS department sales for a branch and date range, one DeptSale per row, taking gross,
    ''' VAT and net straight from the query without working any of them out. Unlike the Z-read
    ''' readers it does not throw when the connection string is missing.
    ''' </summary>
    Function GetITSDailyDeptSalesWeek(ByVal pBranchID As Integer, ByVal pISOCurrencyCode As String, ByVal pStartDate As Date, ByVal pEndDate As Date) As WeeklySalesSummaryData
        Dim pWSData As New WeeklySalesSummaryData
        pWSData.BranchID = pBranchID
        pWSData.StartDate = pStartDate
        pWSData.EndDate = pEndDate
        pWSData.DeptSaleEntries = New List(Of DeptSale)

        Dim pConnectionParm As Parms = gParameters.FirstOrDefault(Function(parm) parm.ID = "ConnectionString" AndAlso parm.SubID = "ITS" AndAlso parm.BranchID = pBranchID)

        'exit if no connection string entered
        If pConnectionParm.TextValue = Nothing Then
            ' With no connection string, a new empty WeeklySalesSummaryData is returned, so
            ' branch, dates and DeptSaleEntries are left at their defaults and callers get no list
            ' to loop over.
            pWSData = New WeeklySalesSummaryData
            Return pWSData
        End If

        'create ITS DB connection
        Dim tITSConn As New SqlClient.SqlConnection(pConnectionParm.TextValue)
        Dim tITSCmd As SqlClient.SqlCommand = tITSConn.CreateCommand
        ' No CommandTimeout is set here, so the SqlCommand default of 30 seconds applies, unlike
        ' the 180 seconds used by the Z-read queries.
        tITSCmd.CommandText = My.Resources.ResourceManager.GetObject("ITSDailyDeptSales").ToString
        tITSCmd.CommandType = CommandType.Text
        tITSCmd.Parameters.AddWithValue("@StartDate", pStartDate)
        tITSCmd.Parameters.AddWithValue("@EndDate", pEndDate)
        tITSCmd.Parameters.AddWithValue("@BranchAddress", pConnectionParm.CharValue)

        Try
            'start transaction data
            tITSConn.Open()

            'populate local data tables
            Dim dr As SqlClient.SqlDataReader = tITSCmd.ExecuteReader()
            Dim pSaleDate As Date
            Dim pValueGross As Decimal
            Dim pValueVAT As Decimal
            Dim pValueNet As Decimal

            ' Column layout: 0 sale date, 1 gross, 2 VAT, 3 net; each NULL amount becomes zero and
            ' a NULL date becomes the Date minimum value.
            While dr.Read
                If Not dr.IsDBNull(0) Then
                    pSaleDate = dr.GetDateTime(0)
                Else
                    pSaleDate = Nothing
                End If

                If Not dr.IsDBNull(1) Then
                    pValueGross = dr.GetDecimal(1)
                Else
                    pValueGross = 0
                End If

                If Not dr.IsDBNull(2) Then
                    pValueVAT = dr.GetDecimal(2)
                Else
                    pValueVAT = 0
                End If

                If Not dr.IsDBNull(3) Then
                    pValueNet = dr.GetDecimal(3)
                Else
                    pValueNet = 0
                End If

                ' Several rows can share a date, since each row becomes its own DeptSale and rows
                ' are never merged.
                Dim pDeptSale As New DeptSale
                pDeptSale.BranchID = pBranchID
                pDeptSale.ISOCurrencyCode = pISOCurrencyCode
                pDeptSale.SaleDate = pSaleDate
                pDeptSale.ValueGross = pValueGross
                pDeptSale.ValueVAT = pValueVAT
                pDeptSale.ValueNet = pValueNet
                pWSData.DeptSaleEntries.Add(pDeptSale)
            End While
            dr.Close()

        Catch ex As System.Exception
            Throw
        Finally
            'could raise an error if there is no username in SQL that matches the current domain user
            tITSConn.Close()
            tITSConn.Dispose()
            tITSConn = Nothing
            tITSCmd.Dispose()
            tITSCmd = Nothing
        End Try

        Return pWSData
    End Function

End Module
