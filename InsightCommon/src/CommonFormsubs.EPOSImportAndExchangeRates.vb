' Turns EPOS daily sales into income records, runs pay-rate and currency stored procedures, keeps
' the global financial-year calendar covering a given date, and calls the VAT API to fetch
' obligations and submit returns. Each database routine opens its own SqlConnection from gConn,
' runs one stored procedure, and then closes and disposes the connection and command in Finally,
' so no connection is shared between calls. The VAT methods share the global HMRC settings and
' OAuth tokens. They load settings when these are missing and authorise when no access token is
' held. On an unauthorised reply they refresh the tokens, store them through
' UpdateHMRCAuthorisationsinDB and retry exactly once. GetFinYearDateIndex reads and extends
' gFinancialCalendar, whose year list is built by inserting at the front and appending at the
' back, so its first and last entries bound the covered range.
Imports System.Data.SqlClient
Imports System.Math
Imports System.Windows.Forms
Imports DevExpress.XtraEditors
Imports NorteVo

Partial Public Module CommonFormsubs
#Region "Import Sales Data"

    ''' <summary>
    ''' Creates one income entry for each day from pStartDate for pNumberofDays days, but only for
    ''' days that have a memo entry. The amounts come from that day's department sale. It returns
    ''' True when the loop completes, and any failure is rethrown to the caller. Example: a start on
    ''' Monday, 7 days, and memo entries for Monday to Saturday only gives six income entries, with
    ''' Sunday skipped.
    ''' </summary>
    Public Function ImportAndSaveEPOSSalesData(pBranchId As Integer, pStartDate As Date, pNumberofDays As Integer, pNetSalesEntries As List(Of MemoEntry), pDeptSaleEntries As List(Of DeptSale)) As Boolean
        Try

            ' Running net, VAT and gross figures for the current day. They are reset to zero for
            ' each day that is saved, so a day with no department sale is saved with zero amounts
            ' rather than the previous day's figures.
            Dim ValueofSalesDeptNet As Decimal = 0
            Dim ValueofSalesDeptVat As Decimal = 0
            Dim ValueofSalesDeptGross As Decimal = 0

            ' Loop for each day in Memo file.
            For x As Integer = 0 To pNumberofDays - 1

                ' Day x of the range; x = 0 is pStartDate itself.
                Dim SaleDate As Date = pStartDate.AddDays(x)
                ' -999999 is a sentinel meaning no memo entry was found for this day.
                Dim NetSales As Decimal = -999999
                ' Fast path for a week of entries: with exactly 7 entries the x-th is tried first,
                ' and the linear scan runs only if its date differs. AndAlso means the indexer is
                ' evaluated only when the count is 7.
                If pNetSalesEntries.Count = 7 AndAlso pNetSalesEntries(x).EntryDate = SaleDate Then
                    NetSales = pNetSalesEntries(x).GrossAmount
                Else
                    ' Get this Days Net sales value
                    For Each item As MemoEntry In pNetSalesEntries
                        ' The first entry for the date wins, and later duplicates for the same day
                        ' are ignored.
                        If item.EntryDate = SaleDate Then
                            NetSales = item.GrossAmount
                            Exit For
                        End If
                    Next
                End If

                ' NetSales only decides whether the day is saved; its value is never written to
                ' the income entry.
                If NetSales <> -999999 Then
                    ValueofSalesDeptNet = 0
                    ValueofSalesDeptVat = 0
                    ValueofSalesDeptGross = 0

                    ' Same 7-entry fast path as the memo lookup. It falls back to a scan for the
                    ' first DeptSale with this date.
                    If pDeptSaleEntries.Count = 7 AndAlso pDeptSaleEntries(x).SaleDate = SaleDate Then
                        ValueofSalesDeptNet = pDeptSaleEntries(x).ValueNet
                        ValueofSalesDeptVat = pDeptSaleEntries(x).ValueVAT
                        ValueofSalesDeptGross = pDeptSaleEntries(x).ValueGross
                    Else
                        ' Get this Days Department Sales value
                        For Each item As DeptSale In pDeptSaleEntries
                            If item.SaleDate = SaleDate Then
                                ValueofSalesDeptNet = item.ValueNet
                                ValueofSalesDeptVat = item.ValueVAT
                                ValueofSalesDeptGross = item.ValueGross
                                Exit For
                            End If
                        Next
                    End If

                    ' ====================================================================================================
                    ' Now save each days sales as a single income entry
                    ' ====================================================================================================

                    Dim pIncome As Income = Nothing
                    ' Every imported day gets the same fixed classification, client and reference
                    ' values. Only the dates, amounts, user and audit fields vary from day to day.
                    pIncome.ID = 0
                    pIncome.BranchID = pBranchId
                    pIncome.TypeOfIncome = "V"
                    pIncome.IncomeType = "Sales"
                    pIncome.Ref = "Imported from EPOS"
                    pIncome.InvoiceDate = SaleDate
                    pIncome.ClientName = "Sales"
                    pIncome.ClientID = "SALES  001"
                    pIncome.VATRate = 0
                    pIncome.NonVat = False
                    pIncome.ECSupply = False

                    ' Rounded to 2 places with AwayFromZero, so a midpoint moves away from zero:
                    ' 12.345 becomes 12.35 and -12.345 becomes -12.35, where the default banker's
                    ' rounding would give 12.34.
                    pIncome.ValueNet = Math.Round(ValueofSalesDeptNet, 2, MidpointRounding.AwayFromZero)
                    pIncome.ValueVAT = Math.Round(ValueofSalesDeptVat, 2, MidpointRounding.AwayFromZero)
                    pIncome.ValueGross = Math.Round(ValueofSalesDeptGross, 2, MidpointRounding.AwayFromZero)

                    pIncome.PaymentDate = SaleDate
                    pIncome.PaymentStatus = "P"
                    pIncome.PaymentMethod = "O"
                    pIncome.DateAdded = Now
                    pIncome.UserId = gUser.ID
                    pIncome.AdjustmentType = " "
                    pIncome.Department = "Total Sales"
                    pIncome.Flag = " "
                    pIncome.ISOCurrencyCode = InsightSettings.gDefault_ISOCurrencyCode
                    pIncome.BankAccountID = gDefaultBankAccountID
                    ' The entry is saved as already reconciled. ReconciledDate equals DateAdded,
                    ' and the importing user is the ReconciledUser.
                    pIncome.Reconciled = True
                    pIncome.ReconciledDate = pIncome.DateAdded
                    pIncome.ReconciledUser = gUser.ID

                    ' Each day is saved by its own Add call as soon as it is built, so a failure
                    ' on a later day leaves the earlier days stored.
                    pIncome.Add(gUser.ID, gInsightPathCurrent, "Single", InsightSettings.gDefault_ISOCurrencyCode, Nothing)

                End If
            Next
        Catch ex As Exception
            ' The rethrow keeps the original stack trace and leaves handling to the caller.
            Throw
        End Try
        Return True
    End Function

#End Region

#Region "Batch Update Pay Rates"
    ''' <summary>
    ''' Runs uspBatchUpdatePayRates for a branch and returns its result sets in a DataSet named
    ''' after the procedure. The four boolean flags are passed straight through as bit parameters.
    ''' Only "Update" mode reserves a new batch number; any other mode sends 0.
    ''' </summary>
    Public Function BatchUpdatePayRates(ByVal pBranchID As Integer, ByVal pMode As String, ByVal pUserID As String, ByVal pChangeOT1 As Boolean, ByVal pChangeOT2 As Boolean, ByVal pChangeOT3 As Boolean, ByVal pChangeOT4 As Boolean) As DataSet
        Dim ds As DataSet = Nothing
        Dim BatchNumber As Integer = 0
        ' The batch number is reserved before the command is built or run.
        If pMode = "Update" Then BatchNumber = CommonFormsubs.GetNextNumber(SOLMELIN.MyEnums.Parm_LastPayratesUpdateBatchNumber)
        Dim cn As SqlConnection = New SqlConnection(gConn)
        Dim cmd As SqlCommand = cn.CreateCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "uspBatchUpdatePayRates"
        cmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        cmd.Parameters.Add("@BatchNumber", SqlDbType.Int).Value = BatchNumber
        cmd.Parameters.Add("@Mode", SqlDbType.NVarChar, 10).Value = pMode
        cmd.Parameters.Add("@ChangeOT1", SqlDbType.Bit).Value = pChangeOT1
        cmd.Parameters.Add("@ChangeOT2", SqlDbType.Bit).Value = pChangeOT2
        cmd.Parameters.Add("@ChangeOT3", SqlDbType.Bit).Value = pChangeOT3
        cmd.Parameters.Add("@ChangeOT4", SqlDbType.Bit).Value = pChangeOT4
        cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        Try
            ' Fill opens the closed connection itself and closes it afterwards, so no explicit
            ' Open is needed; the Finally block closes it again regardless.
            Dim da As SqlDataAdapter = New SqlDataAdapter(cmd)
            ds = New DataSet(cmd.CommandText)
            da.Fill(ds)
        Catch ex As Exception
            Throw
        Finally
            ' The connection and command are released on success and failure alike. On failure the
            ' exception still propagates after this cleanup and no DataSet is returned.
            cn.Close()
            cn.Dispose()
            cn = Nothing
            cmd.Dispose()
            cmd = Nothing
        End Try

        Return ds
    End Function
#End Region

#Region "Currency Maintenance"

    ''' <summary>
    ''' Get Exchange Rate from list held in memory
    ''' </summary>
    Public Function GetExchangeRateFromCache(ByVal pExchangeRates As List(Of ExchangeRate), ByVal pBaseISOCurrencyCode As String, ByVal pISOCurrencyCode As String, ByVal pEffectiveDate As Date) As Decimal
        ' Get Rate from memory
        Dim Rate As Decimal = 1
        ' The default rate of 1 means amounts pass through unconverted whenever no usable cached
        ' rate exists.
        Try
            ' A match needs the base currency, the currency and an exactly equal EffectiveDate,
            ' including any time part. There is no fallback to the nearest earlier date. When
            ' nothing matches, reading Rate either yields zero or throws, and both paths end with
            ' 1.
            Rate = pExchangeRates.Where(Function(f) f.BaseISOCurrencyCode = pBaseISOCurrencyCode And f.ISOCurrencyCode = pISOCurrencyCode And f.EffectiveDate = pEffectiveDate).FirstOrDefault.Rate
            ' A stored rate of 0 is treated as missing, so this function never returns zero.
            If Rate = 0 Then Rate = 1
        Catch ex As Exception
            ' Any failure, including an empty list or a list that is Nothing, falls back to 1
            ' instead of raising an error.
            Rate = 1
        End Try
        Return Rate
    End Function

    ''' <summary>
    ''' Asks the database for a single rate through the output parameter of uspGetExchangeRate.
    ''' Unlike GetExchangeRateFromCache, a failure here returns 0 rather than 1, after the error is
    ''' reported through the shared error handler.
    ''' </summary>
    Public Function GetExchangeRate(pBaseISOCurrencyCode As String, pISOCurrencyCode As String, pEffectiveDate As Date) As Decimal
        Dim Rate As Decimal = 0.00D
        Dim cn As SqlConnection = New SqlConnection(gConn)
        Dim cmd As SqlCommand = cn.CreateCommand
        cmd.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = pBaseISOCurrencyCode
        cmd.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = pISOCurrencyCode
        cmd.Parameters.Add("@EffectiveDate", SqlDbType.DateTime).Value = pEffectiveDate
        ' The output is declared as decimal(7,4), so it holds at most three integer digits and
        ' four decimal places, up to 999.9999.
        Dim prm As SqlParameter = cmd.Parameters.Add("@ExchangeRate", SqlDbType.Decimal)
        prm.Precision = 7
        prm.Scale = 4
        prm.Direction = ParameterDirection.Output
        cmd.CommandText = "uspGetExchangeRate"
        cmd.CommandType = CommandType.StoredProcedure
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            ' The output value is converted implicitly to Decimal. If that conversion fails, the
            ' exception is caught below and Rate stays 0.
            Rate = cmd.Parameters.Item("@ExchangeRate").Value
        Catch ex As Exception
            ' The error is reported and swallowed here, not rethrown.
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, InsightSettings.gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            cmd.Dispose()
            cmd = Nothing
        End Try
        Return Rate
    End Function

    ''' <summary>
    ''' Loads every row from uspReadExchangeRates into a list of the kind GetExchangeRateFromCache
    ''' searches. Columns are read by position, so the procedure must return ID, base code, code,
    ''' effective date and rate in that order with matching types. A NULL in any column throws,
    ''' because the typed getters reject DBNull. Failures are rethrown after cleanup, so the caller
    ''' gets an exception rather than a partial list.
    ''' </summary>
    Public Function ReadExchangeRates() As List(Of ExchangeRate)
        Dim rates As List(Of ExchangeRate) = New List(Of ExchangeRate)
        Dim cn As SqlConnection = New SqlConnection(gConn)
        Dim cmd As SqlCommand = cn.CreateCommand
        cmd.CommandText = "uspReadExchangeRates"
        cmd.CommandType = CommandType.StoredProcedure
        Try
            cn.Open()
            Dim reader As SqlDataReader = cmd.ExecuteReader
            While reader.Read
                Dim pExchangeRate As New ExchangeRate
                pExchangeRate.ID = reader.GetInt32(0)
                pExchangeRate.BaseISOCurrencyCode = reader.GetString(1)
                pExchangeRate.ISOCurrencyCode = reader.GetString(2)
                pExchangeRate.EffectiveDate = reader.GetDateTime(3)
                pExchangeRate.Rate = reader.GetDecimal(4)
                rates.Add(pExchangeRate)
            End While
            ' The reader is closed before the Finally block closes its connection.
            reader.Close()
        Catch ex As Exception
            Throw
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            cmd.Dispose()
            cmd = Nothing
        End Try
        Return rates
    End Function

    ''' <summary>
    ''' Runs uspUpdateBaseCurrencyValues for the given user and reads no result. Any error reaches
    ''' the caller after the connection and command are released.
    ''' </summary>
    Public Sub UpdateBaseCurrencyValues(pUserID As String)
        Dim cn As SqlConnection = New SqlConnection(gConn)
        Dim cmd As SqlCommand = cn.CreateCommand
        cmd.CommandText = "uspUpdateBaseCurrencyValues"
        cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        cmd.CommandType = CommandType.StoredProcedure

        Try
            cn.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            cmd.Dispose()
            cmd = Nothing
        End Try
        Return
    End Sub
#End Region

    ' ====================================================================================================================
    ' FINANCIAL DATE ROUTINES
    ' ====================================================================================================================

    ''' <summary>
    ''' Get Financial Year Index Value for passed date
    ''' </summary>
#Region "Financial Date Routines"
    ''' <summary>
    ''' Returns the position in gFinancialCalendar.FinancialYearDates of the year that contains
    ''' pDate. Before that, it offers to create missing years before the first or after the last
    ''' set-up year. Declining either offer returns -1. Example: with 2020/2021, 2021/2022 and
    ''' 2022/2023 set up, a date in the second year returns 1.
    ''' </summary>
    Public Function GetFinYearDateIndex(ByVal pDate As Date) As Integer

        ' this function is used to ensure that we have set up the full range of financial dates for the entry date used.
        ' if not then prompts user to set them up first.

        ' if the passed enty date does not fit into the currently set years then try to add the intermediary years.
        Dim idx As Integer = -1
        Try
            ' check dateentered against the Financial dates and return an index of which year they are in, otherwise add new date set and return last index.

            If pDate.Date < gFinancialCalendar.FinancialYearDates.Item(0).YearStart Then
                ' Reached only when the date falls before the first year. A single Yes extends the
                ' calendar back as many years as needed.
                If XtraMessageBox.Show("Previous Years Financial Dates Not Set Up. Copy this Years dates ? ", "Auto-Create Financial Dates?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    ' Each pass builds a year one year earlier than the current first entry and
                    ' inserts it at the front, where it becomes Item(0). The loop therefore ends
                    ' once the first year starts on or before the date. Example: a first year
                    ' starting 2022-04-06 and a date of 2020-05-01 take two passes, creating years
                    ' starting 2021-04-06 and 2020-04-06.
                    Do Until pDate.Date >= gFinancialCalendar.FinancialYearDates.Item(0).YearStart
                        Dim pDates As New FinancialDates
                        pDates = gFinancialCalendar.FinancialYearDates.Item(0)
                        pDates.YearStart = pDates.YearStart.AddYears(-1)
                        pDates.YearEnd = pDates.YearEnd.AddYears(-1)
                        pDates.Q1Start = pDates.Q1Start.AddYears(-1)
                        pDates.Q2Start = pDates.Q2Start.AddYears(-1)
                        pDates.Q3Start = pDates.Q3Start.AddYears(-1)
                        pDates.Q4Start = pDates.Q4Start.AddYears(-1)
                        ' The name is built from the start and end years: a start of 2020-04-06
                        ' and an end of 2021-04-05 give "2020/2021".
                        pDates.YearName = pDates.YearStart.Year.ToString & "/" & pDates.YearEnd.Year.ToString
                        ' The new year is persisted before it is put into the in-memory list.
                        pDates.Add(gUser.ID)
                        gFinancialCalendar.FinancialYearDates.Insert(0, pDates)
                        ' Inserting at the front shifts every existing index by one, so the
                        ' current-year index moves with it and still points at the same year.
                        gFinancialCalendar.CurrentYearIdx += 1
                    Loop
                Else
                    XtraMessageBox.Show("Previous Years Financial Dates Not Set Up. Please Setup using the Tools -> Dates Option", "Financial Dates Not Setup", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    ' Declining leaves the calendar unchanged and returns -1 without checking the
                    ' future range.
                    Return idx
                End If
            End If

            ' This check runs after the backward extension, against the last entry's YearEnd.
            If pDate.Date > gFinancialCalendar.FinancialYearDates.Item(gFinancialCalendar.FinancialYearDates.Count - 1).YearEnd Then
                ' date is not within the set years so need to offer the option here to copy the end date back...
                If XtraMessageBox.Show("Future Years Financial Dates Not Set Up. Copy this Years dates ? ", "Auto-Create Financial Dates?", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.Yes Then
                    ' Mirrors the backward loop: each appended year becomes the last entry, so the
                    ' loop ends once the last year ends on or after the date. Appending shifts no
                    ' indexes, so CurrentYearIdx is left alone.
                    Do Until pDate.Date <= gFinancialCalendar.FinancialYearDates.Item(gFinancialCalendar.FinancialYearDates.Count - 1).YearEnd
                        Dim pDates As New FinancialDates
                        pDates = gFinancialCalendar.FinancialYearDates.Item(gFinancialCalendar.FinancialYearDates.Count - 1)
                        pDates.YearStart = pDates.YearStart.AddYears(1)
                        pDates.YearEnd = pDates.YearEnd.AddYears(1)
                        pDates.Q1Start = pDates.Q1Start.AddYears(1)
                        pDates.Q2Start = pDates.Q2Start.AddYears(1)
                        pDates.Q3Start = pDates.Q3Start.AddYears(1)
                        pDates.Q4Start = pDates.Q4Start.AddYears(1)
                        pDates.YearName = pDates.YearStart.Year.ToString & "/" & pDates.YearEnd.Year.ToString
                        pDates.Add(gUser.ID)
                        gFinancialCalendar.FinancialYearDates.Add(pDates)
                    Loop
                Else
                    XtraMessageBox.Show("Future Years Financial Dates Not Set Up. Please Setup using the Tools -> Dates Option", "Financial Dates Not Setup", MessageBoxButtons.OK, MessageBoxIcon.Information)
                    Return idx
                End If
            End If

            ' idx starts at -1 and is incremented before each test, so it ends at the zero-based
            ' position of the first year whose inclusive start-to-end range contains the date. If
            ' no year contains it, the loop runs to the end and idx is the last index.
            For Each pFinancialDates As FinancialDates In gFinancialCalendar.FinancialYearDates
                idx += 1
                If pDate.Date >= pFinancialDates.YearStart And pDate.Date <= pFinancialDates.YearEnd Then Exit For
            Next
            Return idx

        Catch ex As Exception
            ' The error is reported and swallowed, and whatever idx holds at that point is
            ' returned.
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            Return idx
        End Try
    End Function
#End Region

#Region "VAT Return"

    ''' <summary>
    ''' This returns Nothing when settings are missing, authorisation is declined or an unexpected
    ''' error occurs. A second authorisation refusal also returns Nothing.
    ''' </summary>
    Public Function GetObligations(pStartDate As Date, pEndDate As Date, pStatus As String, pScreenWidth As Integer, pScreenHeight As Integer, pFormWidth As Integer, pFormHeight As Integer) As SOLMELIN.HMRC.VAT.obligationsResponse
        ' One API instance serves both the first call and the retry.
        Dim API = New SOLMELIN.HMRC.VAT.VATAPI

        ' ***************************************************************************************************************************************************
        ' Check if we are authorised to access MTD HMRC Information - to carry out this we require a Access Token and a Current Fraud Prevention Header File.
        ' ***************************************************************************************************************************************************

        If gHMRC_UserID = Nothing OrElse gHMRC_VRN = Nothing Then LoadHMRCmtdSettings()

        ' Settings are reloaded only when the user ID or VRN is missing, then checked again, so a
        ' value that is still missing stops the call here. In VB a string compares equal to
        ' Nothing when it is Nothing or empty, so an empty value counts as missing.
        If gHMRC_VRN = Nothing Or gHMRC_UserID = Nothing Then
            XtraMessageBox.Show("VAT User ID and VRN not setup in VAT Settigns pages. Please setup before continuing", "VAT Settings not setup", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        Dim obligationsResponse As New SOLMELIN.HMRC.VAT.obligationsResponse

        ' ************************************************************************************************************************************
        ' Check if we are authorised to access MTD HMRC Information - to carry out this we require a Access Token - if not started oAuth process
        ' ************************************************************************************************************************************
        If gHMRCAuthorisationAccessToken = Nothing Then If HMRCAuthorise() = False Then Return Nothing

        ' When no access token is held, HMRCAuthorise runs first, and a False result returns
        ' Nothing. A token that is present but expired only shows up when the call below raises
        ' UnauthorisedException.
        Try
            ' On the test system the date range is forced to a fixed window and the status filter
            ' is cleared, whatever the caller passed. The retry below uses the same overridden
            ' values.
            If gTestSystem Then
                pStartDate = New Date(2018, 6, 1)
                pEndDate = New Date(2018, 12, 31)
                pStatus = Nothing
            End If

            ' The same argument list is repeated in the retry below, so any change here must be
            ' made in both calls.
            obligationsResponse = API.obligations(
                gTestSystem,
                "QUARTERLY_ONE_MET",
                gmtdBASE_URL,
                gHMRCAuthorisationAccessToken,
                gHMRCAuthorisationRefreshToken,
                gHMRC_VRN, pStartDate,
                pEndDate,
                pStatus,
                Nothing,
                gDeviceUserGUID,
                gAppName, gAppVersionMajor & "." & gAppVersionMinor,
                gSerialNumber,
                pScreenWidth, pScreenHeight,
                pFormWidth, pFormHeight
            )

        Catch ex As SOLMELIN.HMRC.UnauthorisedException
            ' ************************************************************************************************************************************
            ' Check if we are authorised to access MTD HMRC Information - to carry out this we require a Access Token - if not start oAuth process
            ' ************************************************************************************************************************************
            Try
                ' Reached only on an unauthorised reply. It first tries to refresh with the stored
                ' refresh token; on success both tokens are replaced in memory and saved through
                ' UpdateHMRCAuthorisationsinDB, so later calls use them.
                Dim API2 = New SOLMELIN.oAuth.oAuthAPI()
                Dim response As SOLMELIN.oAuth.tokenResponse = API2.RefreshToken(gHMRCAuthorisationRefreshToken, gmtdBASE_URL, gmtdCLIENT_ID, gmtdCLIENT_SECRET, gmtdCALLBACK_URL)
                gHMRCAuthorisationAccessToken = response.access_token
                gHMRCAuthorisationRefreshToken = response.refresh_token
                UpdateHMRCAuthorisationsinDB(gHMRCAuthorisationAccessToken, gHMRCAuthorisationRefreshToken)
            Catch
                ' Any failure of the refresh, including the database update, falls back to the
                ' full HMRCAuthorise flow, and a False result ends the call with Nothing.
                If HMRCAuthorise() = False Then Return Nothing
            End Try
            ' This is the only retry. A second refusal returns Nothing.
            Try
                ' The retry uses whatever tokens the globals now hold. Its own failures are caught
                ' here and never reach the outer handlers.
                obligationsResponse = API.obligations(
                   gTestSystem,
                   "QUARTERLY_ONE_MET",
                   gmtdBASE_URL,
                   gHMRCAuthorisationAccessToken,
                   gHMRCAuthorisationRefreshToken,
                   gHMRC_VRN,
                   pStartDate,
                   pEndDate,
                   pStatus,
                   Nothing,
                   gDeviceUserGUID,
                    gAppName,
                    gAppVersionMajor & "." & gAppVersionMinor,
                  gSerialNumber,
                   pScreenWidth, pScreenHeight,
                   pFormWidth, pFormHeight
                )
            Catch eax As SOLMELIN.HMRC.UnauthorisedException
                ' Accesstoken is broken or expired. Submit Failed
                obligationsResponse = Nothing
            Catch exc As Exception
                ' ************************************************
                ' Unhandled exception so capture for bug squashing......
                ' ************************************************
                ErrorHandler.UnhandledExceptionHandler(exc, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
                ' Both retry failure paths return Nothing. An unexpected error is reported first,
                ' while a second refusal is not reported and leaves the stored tokens as they are,
                ' unlike in SubmitVATReturn.
                obligationsResponse = Nothing
            End Try
        Catch ex As Exception
            ' ************************************************
            ' Unhandled exception so capture for bug squashing......
            ' ************************************************
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            ' Any other failure of the first call is reported and returns Nothing, with no retry.
            obligationsResponse = Nothing
        End Try

        Return obligationsResponse

    End Function

    ''' <summary>
    ''' Submits pVATReturn for the configured VRN and returns the API's response, or Nothing. It
    ''' uses the same settings check, authorisation, token refresh and single retry as
    ''' GetObligations. Unlike GetObligations, it has no test-system override, so the return is sent
    ''' exactly as passed.
    ''' </summary>
    Public Function SubmitVATReturn(pVATReturnID As Integer, pVATReturnFromDate As Date, pVATReturnToDate As Date, pVATReturn As SOLMELIN.HMRC.VAT.returnsRequest, pScreenWidth As Integer, pScreenHeight As Integer, pFormWidth As Integer, pFormHeight As Integer) As SOLMELIN.HMRC.VAT.returnsResponse
        Dim API = New SOLMELIN.HMRC.VAT.VATAPI
        Dim pVATReturnResult As New SOLMELIN.HMRC.VAT.returnsResponse

        ' ***************************************************************************************************************************************************
        ' Check if we are authorised to access MTD HMRC Information - to carry out this we require a Access Token and a Current Fraud Prevention Header File.
        ' ***************************************************************************************************************************************************

        If gHMRC_UserID = Nothing OrElse gHMRC_VRN = Nothing Then LoadHMRCmtdSettings()

        If gHMRC_VRN = Nothing Or gHMRC_UserID = Nothing Then
            XtraMessageBox.Show("VAT User ID and VRN not setup in VAT Settigns pages. Please setup before continuing", "VAT Settings not setup", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        ' ************************************************************************************************************************************
        ' Check if we are authorised to access MTD HMRC Information - to carry out this we require a Access Token - if not started oAuth process
        ' ************************************************************************************************************************************
        If gHMRCAuthorisationAccessToken = Nothing Then If HMRCAuthorise() = False Then Return Nothing

        ' The missing-settings and missing-token checks above run before this block, exactly as in
        ' GetObligations.
        Try

            pVATReturnResult = API.submitVATReturn(
               gTestSystem,
               Nothing,
               gmtdBASE_URL,
               gHMRCAuthorisationAccessToken,
               gHMRCAuthorisationRefreshToken,
               gHMRC_VRN,
               pVATReturn,
               Nothing,
               gDeviceUserGUID,
                gAppName,
                gAppVersionMajor & "." & gAppVersionMinor,
               gSerialNumber,
               pScreenWidth, pScreenHeight,
               pFormWidth, pFormHeight
            )

        Catch ex As SOLMELIN.HMRC.UnauthorisedException
            ' ************************************************************************************************************************************
            ' Check if we are authorised to access MTD HMRC Information - to carry out this we require a Access Token - if not start oAuth process
            ' ************************************************************************************************************************************
            Try
                Dim API2 = New SOLMELIN.oAuth.oAuthAPI()
                ' The refresh reads the refresh token through InsightSettings. On success the new
                ' token pair is stored in memory and in the database before the retry.
                Dim response As SOLMELIN.oAuth.tokenResponse = API2.RefreshToken(InsightSettings.gHMRCAuthorisationRefreshToken, gmtdBASE_URL, gmtdCLIENT_ID, gmtdCLIENT_SECRET, gmtdCALLBACK_URL)
                InsightSettings.gHMRCAuthorisationAccessToken = response.access_token
                InsightSettings.gHMRCAuthorisationRefreshToken = response.refresh_token
                UpdateHMRCAuthorisationsinDB(gHMRCAuthorisationAccessToken, gHMRCAuthorisationRefreshToken)
            Catch
                ' When the refresh fails, a declined HMRCAuthorise ends the submission with
                ' Nothing before any retry.
                If HMRCAuthorise() = False Then Return Nothing
            End Try
            Try
                ' The single retry, using the refreshed or newly authorised tokens.
                pVATReturnResult = API.submitVATReturn(
                 gTestSystem,
                    Nothing,
                    gmtdBASE_URL,
                    gHMRCAuthorisationAccessToken,
                   gHMRCAuthorisationRefreshToken,
                    gHMRC_VRN,
                    pVATReturn,
                    Nothing,
                    gDeviceUserGUID,
                    gAppName,
                    gAppVersionMajor & "." & gAppVersionMinor,
                   gSerialNumber,
                    pScreenWidth, pScreenHeight,
                    pFormWidth, pFormHeight
                )
            Catch eax As SOLMELIN.HMRC.UnauthorisedException
                ' Accesstoken is broken or expired. Submit Failed
                gHMRCAuthorisationAccessToken = Nothing
                ' After a second refusal both tokens are cleared in memory and in the database.
                ' The next call then finds no access token and goes straight to HMRCAuthorise
                ' instead of reusing the rejected tokens.
                gHMRCAuthorisationRefreshToken = Nothing
                UpdateHMRCAuthorisationsinDB(gHMRCAuthorisationAccessToken, gHMRCAuthorisationRefreshToken)
                pVATReturnResult = Nothing
            Catch exc As Exception
                ' ************************************************
                ' Unhandled exception so capture for bug squashing......
                ' ************************************************
                ErrorHandler.UnhandledExceptionHandler(exc, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
                ' An unexpected failure on the retry is reported and returns Nothing, and the
                ' tokens are kept.
                pVATReturnResult = Nothing
            End Try

        Catch ex As Exception
            ' ************************************************
            ' Unhandled exception so capture for bug squashing......
            ' ************************************************
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            ' A failure of the first call other than an unauthorised reply is reported and returns
            ' Nothing, with no retry.
            pVATReturnResult = Nothing
        End Try
        ' After a second refusal this is Nothing.
        Return pVATReturnResult
    End Function
#End Region

End Module
