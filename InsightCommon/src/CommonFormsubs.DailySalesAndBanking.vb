' Reads and saves a branch's daily sales summary, creates organisations or people from just a
' name, and checks imported bank lines against what is already stored. Each database function
' builds its own SqlConnection from gConn, sets its parameters, runs one stored procedure, and
' closes and disposes the connection and command in Finally whether or not the call failed. Errors
' are passed to ErrorHandler.UnhandledExceptionHandler rather than rethrown, so callers get a
' default result (False, an empty list or a partly filled summary) instead of an exception. Apart
' from those globals (connection string, current user, defaults), no state is shared between
' calls, so the functions can be called in any order. The summary is written back with
' UpdateDailySalesSummaryData using the same DailySalesSummaryData shape that
' GetDailySalesSummaryData fills.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.Windows
Imports System.Collections.Generic
Imports DevExpress.Spreadsheet
Imports DevExpress.XtraSpreadsheet
Imports DevExpress.XtraSpreadsheet.Localization
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraDataLayout
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraGrid.Views.BandedGrid.ViewInfo
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Layout
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports DevExpress.XtraRichEdit
Imports FluentFTP
Imports InsightCommon.CommonConstants
Imports InsightCommon.AppEnums
Imports InsightCommon.AppStructs
Imports SOLMELIN
Imports NorteVo

Partial Public Module CommonFormsubs

#Region "Daily Sales Summary06 Entry Subs"

    ''' <summary>
    ''' Seeds all seven MemoEntry slots before querying. If the procedure returns fewer rows or
    ''' result sets, or the read fails part way, every slot still holds an entry rather than
    ''' Nothing.
    ''' </summary>
    Public Function GetDailySalesSummaryData(ByVal pBranchID As Integer, ByVal pDate As Date) As DailySalesSummaryData

        Dim lDailySalesSummaryData As DailySalesSummaryData
        lDailySalesSummaryData = New DailySalesSummaryData
        With lDailySalesSummaryData
            .BranchID = pBranchID
            .Date = pDate
            .StartFloat = New MemoEntry
            .CashPayouts = New MemoEntry
            .CashSale = New MemoEntry
            .CouponSale = New MemoEntry
            .CardSale = New MemoEntry
            .CashInHand = New MemoEntry
            .EndFloat = New MemoEntry
        End With

        Dim lSQLConnection As New SqlConnection(gConn)
        Dim lSQLCommand As SqlCommand = lSQLConnection.CreateCommand
        lSQLCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        lSQLCommand.Parameters.Add("@Date", SqlDbType.DateTime).Value = pDate
        lSQLCommand.Parameters.Add("@ViewAdjustments", SqlDbType.Bit).Value = gSystemViewAdjustments
        lSQLCommand.CommandType = CommandType.StoredProcedure
        lSQLCommand.CommandText = "uspGetDailySalesSummaryData"

        Try
            lSQLConnection.Open()
            Dim lSQLDataReader As SqlDataReader = lSQLCommand.ExecuteReader
            ' lCount is the number of the current result set, not a row counter. Each row read is
            ' stored in the slot for that set. When a set runs out, the reader moves to the next
            ' set and lCount goes up. For example, one row in set 1 goes to StartFloat; the next
            ' Read fails, so NextResult runs and lCount becomes 2. The loop ends once lCount
            ' passes 14. Only sets 1 to 7 are mapped; rows in sets 8 to 14 are read and dropped.
            ' If a set has several rows, the last one overwrites the earlier ones.
            Dim lCount As Integer = 1
            While lCount <= 14
                If lSQLDataReader.Read Then
                    Dim lMemoEntry As MemoEntry
                    lMemoEntry = New MemoEntry
                    With lMemoEntry
                        ' Columns are read by position, so the procedure's column order (net, VAT,
                        ' gross, description, last updated, user, currency, entry date) must match
                        ' these indexes in every mapped result set.
                        If Not lSQLDataReader.IsDBNull(0) Then .NetAmount = lSQLDataReader.GetSqlMoney(0)
                        If Not lSQLDataReader.IsDBNull(1) Then .VATAmount = lSQLDataReader.GetSqlMoney(1)
                        If Not lSQLDataReader.IsDBNull(2) Then .GrossAmount = lSQLDataReader.GetSqlMoney(2)
                        If Not lSQLDataReader.IsDBNull(3) Then .Description = lSQLDataReader.GetString(3)
                        If Not lSQLDataReader.IsDBNull(4) Then .LastUpdated = lSQLDataReader.GetDateTime(4)
                        If Not lSQLDataReader.IsDBNull(5) Then .UserID = lSQLDataReader.GetString(5)
                        ' A null currency falls back to the application default, so
                        ' ISOCurrencyCode is always set on an entry that came from a row.
                        If Not lSQLDataReader.IsDBNull(6) Then .ISOCurrencyCode = lSQLDataReader.GetString(6) Else .ISOCurrencyCode = gDefault_ISOCurrencyCode
                        If Not lSQLDataReader.IsDBNull(7) Then .EntryDate = lSQLDataReader.GetDateTime(7)
                    End With

                    Select Case lCount
                        Case 1 : lDailySalesSummaryData.StartFloat = lMemoEntry
                        Case 2 : lDailySalesSummaryData.CashPayouts = lMemoEntry
                        Case 3 : lDailySalesSummaryData.CashSale = lMemoEntry
                        Case 4 : lDailySalesSummaryData.CouponSale = lMemoEntry
                        Case 5 : lDailySalesSummaryData.CardSale = lMemoEntry
                        Case 6 : lDailySalesSummaryData.CashInHand = lMemoEntry
                        Case 7 : lDailySalesSummaryData.EndFloat = lMemoEntry

                    End Select
                Else
                    ' The return value of NextResult is ignored. When the procedure returns fewer
                    ' than 14 sets, Read keeps failing and lCount still climbs to 15, so the loop
                    ' ends either way.
                    lSQLDataReader.NextResult()
                    lCount += 1
                End If
            End While
            lSQLDataReader.Close()
            lSQLDataReader = Nothing

        Catch ex As Exception
            ' After an error the partly filled summary is still returned. Slots not yet reached
            ' keep the blank entries created above.
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            lSQLConnection.Close()
            lSQLConnection.Dispose()
            lSQLConnection = Nothing
            lSQLCommand.Dispose()
            lSQLCommand = Nothing
        End Try

        Return lDailySalesSummaryData

    End Function

    Public Function UpdateDailySalesSummaryData(ByVal pDailySalesSummaryData As DailySalesSummaryData, ByVal pUserID As String, ByVal pISOCurrencyCode As String, ByVal pBaseISOCurrencyCode As String) As Boolean

        Dim lSQLConnection As New SqlConnection(gConn)
        Dim lSQLCommand As SqlCommand = lSQLConnection.CreateCommand
        lSQLCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = pDailySalesSummaryData.BranchID
        lSQLCommand.Parameters.Add("@Date", SqlDbType.DateTime).Value = pDailySalesSummaryData.Date
        lSQLCommand.Parameters.Add("@StartFloat", SqlDbType.Money).Value = pDailySalesSummaryData.StartFloat.GrossAmount
        lSQLCommand.Parameters.Add("@CashPayouts", SqlDbType.Money).Value = pDailySalesSummaryData.CashPayouts.GrossAmount
        ' These two parameters take text from the Description fields, not amounts, so they are
        ' typed as short VarChar rather than Money.
        lSQLCommand.Parameters.Add("@VATRatio", SqlDbType.VarChar, 10).Value = pDailySalesSummaryData.CashSale.Description
        lSQLCommand.Parameters.Add("@IncomeEntryID", SqlDbType.VarChar, 10).Value = pDailySalesSummaryData.CouponSale.Description
        lSQLCommand.Parameters.Add("@CashSale", SqlDbType.Money).Value = pDailySalesSummaryData.CashSale.GrossAmount
        lSQLCommand.Parameters.Add("@CouponSale", SqlDbType.Money).Value = pDailySalesSummaryData.CouponSale.GrossAmount
        lSQLCommand.Parameters.Add("@CardSale", SqlDbType.Money).Value = pDailySalesSummaryData.CardSale.GrossAmount
        lSQLCommand.Parameters.Add("@CashInHand", SqlDbType.Money).Value = pDailySalesSummaryData.CashInHand.GrossAmount
        lSQLCommand.Parameters.Add("@EndFloat", SqlDbType.Money).Value = pDailySalesSummaryData.EndFloat.GrossAmount
        lSQLCommand.Parameters.Add("@Comments", SqlDbType.NVarChar, 255).Value = pDailySalesSummaryData.EndFloat.Description
        lSQLCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        lSQLCommand.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = pISOCurrencyCode
        lSQLCommand.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = pBaseISOCurrencyCode

        lSQLCommand.CommandText = "uspUpdateDailySalesSummaryData"
        lSQLCommand.CommandType = CommandType.StoredProcedure

        Try
            lSQLConnection.Open()
            lSQLCommand.ExecuteNonQuery()

        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            ' Return False inside Catch still runs the Finally block, so the connection is closed
            ' on failure too.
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

#End Region

    ''' <summary>
    ''' Creates an organisation record from just a type, name and alternative reference. Every other
    ''' field gets an empty string or an application default, and Org.Add then saves it. The result
    ''' is lOrg.ID as it stands after Add has run.
    ''' </summary>
    Public Function AddEntityNameOnly(ByVal pOrgType As String, ByVal pName As String, ByVal pAlternativeRef As String) As String

        Dim lOrg As Org
        lOrg = New Org
        With lOrg
            .Entity = pOrgType
            .Name = pName
            .AlternativeRef = pAlternativeRef
            ' Text fields are set to empty strings, not left unset, so every text field of the
            ' record has a defined value when Add runs.
            .AddressLine1 = "" : .AddressLine2 = "" : .AddressLine3 = "" : .AddressLine4 = "" : .AddressLine5 = ""
            .Postcode = "" : .Phone = "" : .Fax = "" : .HomePage = "" : .EmailAddress = ""
            .VATRegistered = False : .VATNo = ""
            ' New name-only records always start as Active.
            .Notes = "" : .Status = "Active"
            .Sector = "" : .SubSector = "" : .Source = ""
            .ISOCurrencyCode = gDefault_ISOCurrencyCode : .ISOCountryCode = gDefault_ISOCountryCode : .ISOLanguageCode = gDefault_ISOLanguageCode
            .TemplateType = "1"c
            .PaymentTerms = 0
            ' The current user is recorded as the sales person, and the same ID is passed to Add
            ' below.
            .SalesPerson = gUser.ID
        End With

        lOrg.Add(gUser.ID, gInsightPathCurrent)

        AddEntityNameOnly = lOrg.ID

    End Function

    ''' <summary>
    ''' Overload that creates a person rather than an organisation. The phone argument is stored as
    ''' Mobile, not as a landline. Returns lPerson.ID after ThirdParty.Add has run.
    ''' </summary>
    Public Function AddEntityNameOnly(ByVal pPersonType As String, ByVal pTitle As String, ByVal pForename As String, ByVal pSurname As String, ByVal pPhone As String, ByVal pEmailAddress As String, ByVal pPersonAddressLines As AddressLines) As String

        Dim lPerson As ThirdParty
        lPerson = New ThirdParty
        With lPerson
            .TypeOfPerson = pPersonType
            .Title = pTitle
            .Forename = pForename
            .Surname = pSurname
            .Mobile = pPhone
            .EmailAddress = pEmailAddress
            .Status = "Active"
            .ISOCurrencyCode = gDefault_ISOCurrencyCode : .ISOCountryCode = gDefault_ISOCountryCode : .ISOLanguageCode = gDefault_ISOLanguageCode
            .TemplateType = "1"c
            .PaymentTerms = 0
            .SalesPerson = gUser.ID
        End With
        If pPersonAddressLines.AddressLine1 <> Nothing Then
            lPerson.AddressLine1 = pPersonAddressLines.AddressLine1
            lPerson.AddressLine2 = pPersonAddressLines.AddressLine2
            lPerson.AddressLine3 = pPersonAddressLines.AddressLine3
            lPerson.AddressLine4 = pPersonAddressLines.AddressLine4
            lPerson.AddressLine5 = pPersonAddressLines.AddressLine5
            lPerson.Postcode = pPersonAddressLines.Postcode
        End If


        ' Unlike the organisation overload, Add also receives the staff path.
        lPerson.Add(gUser.ID, gInsightPathCurrent, gInsightStaffPathCurrent)

        AddEntityNameOnly = lPerson.ID

    End Function

#Region "Import Bank Transactions Subs"
    Public Function BankTransactionsInDateRange(ByVal pBankAccountID As Integer, ByVal pStartDate As Date, ByVal pEndDate As Date) As Boolean

        Dim lTotalRecs As Integer = 0

        Dim lSQLConnection As New SqlConnection(gConn)
        Dim lSQLCommand As SqlCommand = lSQLConnection.CreateCommand
        lSQLCommand.Parameters.Add("@BankAccountID", SqlDbType.Int).Value = pBankAccountID
        ' In Visual Basic, comparing a Date with Nothing tests for Date.MinValue. An unset start
        ' date is therefore sent as database null. A set date is sent with its time part removed
        ' by .Date.
        If pStartDate = Nothing Then
            lSQLCommand.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            lSQLCommand.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = pStartDate.Date
        End If
        ' Same rule for the end date: an unset date becomes null; otherwise only the calendar day
        ' is sent.
        If pEndDate = Nothing Then
            lSQLCommand.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            lSQLCommand.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = pEndDate.Date
        End If
        ' The count comes back through this output parameter rather than a result set, which is
        ' why ExecuteNonQuery is used.
        lSQLCommand.Parameters.Add("@TotalRecs", SqlDbType.Int).Direction = ParameterDirection.Output

        lSQLCommand.CommandText = "uspCheckBankTransactionsInDateRange"
        lSQLCommand.CommandType = CommandType.StoredProcedure

        Try
            lSQLConnection.Open()
            lSQLCommand.ExecuteNonQuery()
            ' CInt of a DBNull output throws. If the procedure leaves @TotalRecs null, that
            ' exception is caught below and the function returns False.
            lTotalRecs = CInt(lSQLCommand.Parameters("@TotalRecs").Value)

        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            lSQLConnection.Close()
            lSQLConnection.Dispose()
            lSQLConnection = Nothing
            lSQLCommand.Dispose()
            lSQLCommand = Nothing
        End Try

        If lTotalRecs > 0 Then
            Return True
        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' Checks whether an imported line with this account, day, narrative and amount already exists.
    ''' Any count above zero means it does. On error the count stays 0, so the line is reported as
    ''' not yet on the database.
    ''' </summary>
    Public Function BankTransactionAlreadyOnDatabase(ByVal pBankAccountID As Integer, ByVal pDate As Date, ByVal pNarrative As String, ByVal pAmount As Decimal) As Boolean

        Dim lTotalRecs As Integer = 0

        Dim lSQLConnection As New SqlConnection(gConn)
        Dim lSQLCommand As SqlCommand = lSQLConnection.CreateCommand
        lSQLCommand.Parameters.Add("@BankAccountID", SqlDbType.Int).Value = pBankAccountID
        ' An unset date is sent as null and a set date without its time, as in
        ' BankTransactionsInDateRange.
        If pDate = Nothing Then
            lSQLCommand.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            lSQLCommand.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = pDate.Date
        End If
        lSQLCommand.Parameters.Add("@Narrative1", SqlDbType.NVarChar, 100).Value = pNarrative
        lSQLCommand.Parameters.Add("@TransactionValue", SqlDbType.Money).Value = pAmount
        lSQLCommand.Parameters.Add("@TotalRecs", SqlDbType.Int).Direction = ParameterDirection.Output

        lSQLCommand.CommandText = "uspCheckBankTransactionExists"
        lSQLCommand.CommandType = CommandType.StoredProcedure

        Try
            lSQLConnection.Open()
            lSQLCommand.ExecuteNonQuery()
            lTotalRecs = CInt(lSQLCommand.Parameters("@TotalRecs").Value)

        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            lSQLConnection.Close()
            lSQLConnection.Dispose()
            lSQLConnection = Nothing
            lSQLCommand.Dispose()
            lSQLCommand = Nothing
        End Try

        If lTotalRecs > 0 Then
            Return True
        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' The procedure picks expense candidates for the branch by payment date, within
    ''' pImportDateDaysVariance days, and gross value. Each row is then kept only if its supplier
    ''' name is similar enough to the name from the import file. On error the list holds only the
    ''' expenses accepted before the failure.
    ''' </summary>
    Public Function GetExpenseEntriesForDateValue(ByVal pBranchID As Integer, ByVal pPaymentDate As DateTime, ByVal pValueGross As Decimal, ByVal pImportDateDaysVariance As Integer, ByVal pImportFileOrgName As String) As List(Of Expense)

        Dim lStringUtils As New StringUtils
        Dim lExpenses As New List(Of Expense)

        Dim lSQLConnection As New SqlConnection(gConn)
        Dim lSQLCommand As SqlCommand = lSQLConnection.CreateCommand
        lSQLCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        lSQLCommand.Parameters.Add("@PaymentDate", SqlDbType.DateTime).Value = pPaymentDate
        lSQLCommand.Parameters.Add("@ValueGross", SqlDbType.Decimal).Value = pValueGross
        lSQLCommand.Parameters.Add("@ImportDateDaysVariance", SqlDbType.Int).Value = pImportDateDaysVariance

        lSQLCommand.CommandType = CommandType.StoredProcedure
        lSQLCommand.CommandText = "uspGetExpenseForDateValue"

        Try

            lSQLConnection.Open()
            Dim lSQLDataReader As SqlDataReader = lSQLCommand.ExecuteReader
            ' The column list below has 13 names, but 14 columns are read by position; index 13 is
            ' BankAccountID. The procedure's select order must keep to these indexes.
            While lSQLDataReader.Read
                'E.ID, E.Type, E.Ref, E.InvoiceDate, ISNULL(E.SupplierName,'') AS SupplierName, E.ValueNet, E.ValueVAT, E.ValueGross, E.PaymentMethod, E.PaymentRef, E.PaymentDate, E.Department, E.DateAdded
                Dim lExpense As Expense
                lExpense = New Expense
                With lExpense
                    .ID = lSQLDataReader.GetInt32(0)
                    ' BranchID comes from the argument rather than from a column, since the
                    ' procedure already filters on it.
                    .BranchID = pBranchID
                    If Not lSQLDataReader.IsDBNull(1) Then .PurchaseType = lSQLDataReader.GetString(1)
                    If Not lSQLDataReader.IsDBNull(2) Then .Ref = lSQLDataReader.GetString(2)
                    If Not lSQLDataReader.IsDBNull(3) Then .InvoiceDate = lSQLDataReader.GetDateTime(3)
                    If Not lSQLDataReader.IsDBNull(4) Then .SupplierName = lSQLDataReader.GetString(4)
                    If Not lSQLDataReader.IsDBNull(5) Then .ValueNet = lSQLDataReader.GetSqlMoney(5)
                    If Not lSQLDataReader.IsDBNull(6) Then .ValueVAT = lSQLDataReader.GetSqlMoney(6)
                    If Not lSQLDataReader.IsDBNull(7) Then .ValueGross = lSQLDataReader.GetSqlMoney(7)
                    If Not lSQLDataReader.IsDBNull(8) Then .PaymentMethod = lSQLDataReader.GetString(8)
                    If Not lSQLDataReader.IsDBNull(9) Then .PaymentRef = lSQLDataReader.GetString(9)
                    If Not lSQLDataReader.IsDBNull(10) Then .PaymentDate = lSQLDataReader.GetDateTime(10)
                    If Not lSQLDataReader.IsDBNull(11) Then .Department = lSQLDataReader.GetString(11)
                    If Not lSQLDataReader.IsDBNull(12) Then .DateAdded = lSQLDataReader.GetDateTime(12)
                    If Not lSQLDataReader.IsDBNull(13) Then .BankAccountID = lSQLDataReader.GetInt32(13)

                    ' Similarity must be strictly above 0.35, so a score of exactly 0.35 is
                    ' rejected. A row rejected here is built but not added, so the list holds only
                    ' name matches, in the order the procedure returned them.
                    If lStringUtils.StringSimilarity(pImportFileOrgName, .SupplierName) > 0.35 Then lExpenses.Add(lExpense)
                End With

            End While
            lSQLDataReader.Close()
            lSQLDataReader = Nothing

        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            lSQLConnection.Close()
            lSQLConnection.Dispose()
            lSQLConnection = Nothing
            lSQLCommand.Dispose()
            lSQLCommand = Nothing
        End Try

        Return lExpenses

    End Function
    ''' <summary>
    ''' Works like GetExpenseEntriesForDateValue for income records, comparing the import name with
    ''' the client name. Unlike the expense version, BranchID is not set on each Income.
    ''' </summary>
    Public Function GetIncomeEntriesForDateValue(ByVal pBranchID As Integer, ByVal pPaymentDate As DateTime, ByVal pValueGross As Decimal, ByVal pImportDateDaysVariance As Integer, ByVal pImportFileOrgName As String) As List(Of Income)

        Dim lStringUtils As New StringUtils
        Dim lIncomes As New List(Of Income)

        Dim lSQLConnection As New SqlConnection(gConn)
        Dim lSQLCommand As SqlCommand = lSQLConnection.CreateCommand
        lSQLCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        lSQLCommand.Parameters.Add("@PaymentDate", SqlDbType.DateTime).Value = pPaymentDate
        lSQLCommand.Parameters.Add("@ValueGross", SqlDbType.Decimal).Value = pValueGross
        lSQLCommand.Parameters.Add("@ImportDateDaysVariance", SqlDbType.Int).Value = pImportDateDaysVariance

        lSQLCommand.CommandType = CommandType.StoredProcedure
        lSQLCommand.CommandText = "uspGetIncomeForDateValue"

        Try

            lSQLConnection.Open()
            Dim lSQLDataReader As SqlDataReader = lSQLCommand.ExecuteReader
            ' As with expenses, column 13 (BankAccountID) is read beyond the 13 names listed in
            ' the comment below.
            While lSQLDataReader.Read
                'I.ID,I.Type, I.Ref, I.InvoiceDate, ISNULL(I.ClientName,'') AS ClientName, I.ValueNet, I.ValueVAT, I.ValueGross, I.PaymentMethod, I.PaymentRef, I.PaymentDate, I.Department, I.DateAdded
                Dim lIncome As Income
                lIncome = New Income
                With lIncome
                    .ID = lSQLDataReader.GetInt32(0)
                    If Not lSQLDataReader.IsDBNull(1) Then .IncomeType = lSQLDataReader.GetString(1)
                    If Not lSQLDataReader.IsDBNull(2) Then .Ref = lSQLDataReader.GetString(2)
                    If Not lSQLDataReader.IsDBNull(3) Then .InvoiceDate = lSQLDataReader.GetDateTime(3)
                    If Not lSQLDataReader.IsDBNull(4) Then .ClientName = lSQLDataReader.GetString(4)
                    If Not lSQLDataReader.IsDBNull(5) Then .ValueNet = lSQLDataReader.GetSqlMoney(5)
                    If Not lSQLDataReader.IsDBNull(6) Then .ValueVAT = lSQLDataReader.GetSqlMoney(6)
                    If Not lSQLDataReader.IsDBNull(7) Then .ValueGross = lSQLDataReader.GetSqlMoney(7)
                    If Not lSQLDataReader.IsDBNull(8) Then .PaymentMethod = lSQLDataReader.GetString(8)
                    If Not lSQLDataReader.IsDBNull(9) Then .PaymentRef = lSQLDataReader.GetString(9)
                    If Not lSQLDataReader.IsDBNull(10) Then .PaymentDate = lSQLDataReader.GetDateTime(10)
                    If Not lSQLDataReader.IsDBNull(11) Then .Department = lSQLDataReader.GetString(11)
                    If Not lSQLDataReader.IsDBNull(12) Then .DateAdded = lSQLDataReader.GetDateTime(12)
                    If Not lSQLDataReader.IsDBNull(13) Then .BankAccountID = lSQLDataReader.GetInt32(13)

                    ' Same strict 0.35 threshold as for expenses. Rows scoring 0.35 or less are
                    ' not returned.
                    If lStringUtils.StringSimilarity(pImportFileOrgName, .ClientName) > 0.35 Then lIncomes.Add(lIncome)
                End With

            End While
            lSQLDataReader.Close()
            lSQLDataReader = Nothing

        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            lSQLConnection.Close()
            lSQLConnection.Dispose()
            lSQLConnection = Nothing
            lSQLCommand.Dispose()
            lSQLCommand = Nothing
        End Try

        Return lIncomes

    End Function

    Public Function DebitAlreadyOnDatabase(ByVal pMode As String, ByVal pBranchID As Integer, ByVal pBankAccountID As Integer, ByVal pPaymentDate As Date, ByVal pInvoiceDate As Date, ByVal pNarrative As String, ByVal pAmount As Decimal, ByVal pOrgID As String, ByVal pOrgName As String) As Boolean

        Dim lTotalRecs As Integer = 0

        Dim lSQLConnection As New SqlConnection(gConn)
        Dim lSQLCommand As SqlCommand = lSQLConnection.CreateCommand

        lSQLCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        lSQLCommand.Parameters.Add("@BankAccountID", SqlDbType.Int).Value = pBankAccountID
        ' An unset payment date (Date.MinValue) is sent as null; otherwise only the day is sent.
        If pPaymentDate = Nothing Then
            lSQLCommand.Parameters.Add("@PaymentDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            lSQLCommand.Parameters.Add("@PaymentDate", SqlDbType.DateTime).Value = pPaymentDate.Date
        End If
        lSQLCommand.Parameters.Add("@ValueGross", SqlDbType.Money).Value = pAmount

        If pMode = "Standard" Then
            ' Only "Standard" mode sends @InvoiceDate and @Ref. Import mode never sends them.
            If pInvoiceDate = Nothing Then
                lSQLCommand.Parameters.Add("@InvoiceDate", SqlDbType.DateTime).Value = DBNull.Value
            Else
                lSQLCommand.Parameters.Add("@InvoiceDate", SqlDbType.DateTime).Value = pInvoiceDate.Date
            End If

            ' Comparing a string with Nothing also matches "", so an empty narrative is sent as
            ' null rather than as an empty string.
            If pNarrative = Nothing Then
                lSQLCommand.Parameters.Add("@Ref", SqlDbType.NVarChar, 1024).Value = DBNull.Value
            Else
                lSQLCommand.Parameters.Add("@Ref", SqlDbType.NVarChar, 1024).Value = pNarrative
            End If
            lSQLCommand.CommandText = "uspCheckExpenseExists"

        ElseIf pMode = "Import" Then
            ' Empty or missing organisation ID and name are sent as null in the same way. The 10
            ' and 100 sizes set the declared length of these parameters.
            If pOrgID = Nothing Then
                lSQLCommand.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = DBNull.Value
            Else
                lSQLCommand.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = pOrgID
            End If
            If pOrgName = Nothing Then
                lSQLCommand.Parameters.Add("@OrgName", SqlDbType.NVarChar, 100).Value = DBNull.Value
            Else
                lSQLCommand.Parameters.Add("@OrgName", SqlDbType.NVarChar, 100).Value = pOrgName
            End If
            lSQLCommand.CommandText = "uspCheckExpenseExistsImport"

        End If
        ' The output parameter is added after the mode branch, so both procedures receive it;
        ' stored procedure parameters are matched by name, not position.
        lSQLCommand.Parameters.Add("@TotalRecs", SqlDbType.Int).Direction = ParameterDirection.Output

        lSQLCommand.CommandType = CommandType.StoredProcedure

        Try
            lSQLConnection.Open()
            lSQLCommand.ExecuteNonQuery()
            lTotalRecs = CInt(lSQLCommand.Parameters("@TotalRecs").Value)

        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            lSQLConnection.Close()
            lSQLConnection.Dispose()
            lSQLConnection = Nothing
            lSQLCommand.Dispose()
            lSQLCommand = Nothing
        End Try

        ' A count above zero means at least one matching expense exists. An error leaves the count
        ' at 0 and gives False.
        If lTotalRecs > 0 Then
            Return True
        Else
            Return False
        End If


    End Function

#End Region

End Module
