' Shared form helpers: stored-procedure readers that turn SQL Server result sets into lists of
' CustomerService, MemoEntry and DeptSale objects or a filled WeeklySalesSummaryData, string
' checks for hh:mm times and day/month/year dates, and date-range calculation from a base date.
' Each data method opens its own SqlConnection from gConn and maps columns by ordinal position. On
' an exception it passes the error to UnhandledExceptionHandler and still returns whatever it had
' built so far. VAT period dates are the one piece of shared state: SaveVATDateRange writes them
' as FROM and TO parameter records, and GetDateRanges looks for records with that code and those
' IDs in gParameters. The weekly summary reader relies on the procedure returning its result sets
' in one fixed order.
Imports System.Data.SqlClient
Imports InsightCommon.InsightSettings
Imports NorteVo.ErrorHandler

Partial Public Module CommonFormsubs
    

    ''' <summary>
    ''' Returns every customer service record the procedure yields for an organisation, one
    ''' CustomerService per row. The list is created before the query runs, so an empty or failed
    ''' query gives an empty or partial list, never Nothing.
    ''' </summary>
    Public Function GetCustomerServiceByOrg(pOrgID As String) As List(Of CustomerService)
        GetCustomerServiceByOrg = New List(Of CustomerService)
        Dim conn As New SqlConnection(gConn)
        Dim comm As SqlCommand = conn.CreateCommand()
        comm.CommandType = CommandType.StoredProcedure
        comm.CommandText = "uspGetCustomerServiceByOrg"
        ' The organisation ID is sent as fixed-length NChar(10), so shorter IDs reach the
        ' procedure padded to ten characters.
        comm.Parameters.Add("@OrgID", SqlDbType.NChar, 10).Value = pOrgID
        Try
            conn.Open()
            Dim dr As SqlDataReader = comm.ExecuteReader()
            While dr.Read()
                Dim m As New CustomerService
                ' Columns are read by position, so the procedure's column order must match this
                ' mapping exactly. A NULL column leaves the property at whatever default
                ' CustomerService gives it.
                If Not dr.IsDBNull(0) Then m.ID = dr.GetInt32(0)
                If Not dr.IsDBNull(1) Then m.Type = dr.GetString(1)
                If Not dr.IsDBNull(2) Then m.SubType = dr.GetString(2)
                If Not dr.IsDBNull(3) Then m.Priority = dr.GetInt32(3)
                If Not dr.IsDBNull(4) Then m.Status = dr.GetString(4)
                If Not dr.IsDBNull(5) Then m.OpenDate = dr.GetDateTime(5)
                If Not dr.IsDBNull(6) Then m.CloseDate = dr.GetDateTime(6)
                If Not dr.IsDBNull(7) Then m.OrgID = dr.GetString(7)
                If Not dr.IsDBNull(8) Then m.OrgContactID = dr.GetString(8)
                If Not dr.IsDBNull(9) Then m.RaisedBy = dr.GetString(9)
                If Not dr.IsDBNull(10) Then m.AllocatedTo = dr.GetString(10)
                If Not dr.IsDBNull(11) Then m.OtherRef = dr.GetString(11)
                If Not dr.IsDBNull(12) Then m.Subject = dr.GetString(12)
                If Not dr.IsDBNull(13) Then m.Details = dr.GetString(13)
                If Not dr.IsDBNull(14) Then m.ClosureDetails = dr.GetString(14)

                If Not dr.IsDBNull(15) Then m.LastUpdatedTime = dr.GetDateTime(15)
                If Not dr.IsDBNull(16) Then m.LastUpdatedUser = dr.GetString(16)
                ' Each row gets its own new object, so entries in the returned list never share
                ' state.
                GetCustomerServiceByOrg.Add(m)
            End While
            dr.Close()
            dr = Nothing
        Catch ex As Exception
            ' The error is handed off here and the method carries on to return the rows collected
            ' before the failure.
            UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, , gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            ' The Finally block runs on success and on error, so the connection is closed and the
            ' command disposed either way.
            conn.Close()
            conn.Dispose()
            conn = Nothing
            comm.Dispose()
            comm = Nothing
        End Try
        Return GetCustomerServiceByOrg

    End Function


    ''' <summary>
    ''' Returns True only for a string of the shape h:mm or hh:mm with numeric parts in range.
    ''' Worked example: "9:30" splits into two parts, trims to length 4, gives hours 9 and minutes
    ''' 30, and passes every check.
    ''' </summary>
    Public Function TimeValid(ptxtTime As String) As Boolean
        Dim strHour As String
        Dim strMinutes As String
        Dim iTemp As Integer
        Dim iHours As Integer
        Dim iMinutes As Integer
        'Check there are ONLY two time elements
        Dim arrTime() As String = ptxtTime.Split(":")
        ' Rejects anything with zero or several colons; "12:30:00" splits into three parts and
        ' fails here.
        If arrTime.Length <> 2 Then
            Return False
        End If
        'check structure is hh:mm
        If (Len(Trim(ptxtTime)) > 5) Or (Len(Trim(ptxtTime)) < 4) Then
            ' The trimmed length must be 4 or 5, which rules out entries such as "123:45".
            Return False
        End If
        strHour = arrTime(0)
        strMinutes = arrTime(1)
        ' An empty part is rejected before numeric conversion, so ":30" and "12:" both return
        ' False.
        If Trim(strMinutes) = "" Or Trim(strMinutes) = "" Then
            Return False
        End If
        If (IsNumeric(strHour) And IsNumeric(strMinutes)) = False Then
            Return False
        End If
        ' IsNumeric has already passed both parts, so these conversions are expected to succeed.
        iHours = CInt(strHour)
        iMinutes = CInt(strMinutes)
        ' Rejects negative hours and hours greater than 24.
        Select Case iHours
            Case Is < 0
                Return False
            Case Is > 24
                Return False
        End Select
        ' Rejects negative minutes and minutes greater than 60.
        Select Case iMinutes
            Case Is < 0
                Return False
            Case Is > 60
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Treats the string as day, then month, then year, and returns True when that combination
    ''' passes the length, numeric, month-length and year-range checks.
    ''' </summary>
    Public Function DateValid(ptxtDate As String) As Boolean
        'Only checks dates assuming they are in UK format
        Dim strDay As String, strMonth As String, strYear As String
        Dim iDay As Integer, iMonth As Integer, iYear As Integer
        ' Slash, hyphen and space are all accepted as separators, so "05/03/2024", "05-03-2024"
        ' and "05 03 2024" split the same way. Mixed separators such as "05/03-2024" also give
        ' three parts.
        Dim arrDate() As String = ptxtDate.Split("/"c, "-"c, " "c)
        ' Exactly three parts are required; "05/03" or a date with a time attached fails here.
        If arrDate.Length <> 3 Then
            Return False
        End If
        'Chcek structure of date
        If (Len(Trim(ptxtDate)) > 10) Or (Len(Trim(ptxtDate)) < 5) Then
            ' The trimmed length must be between 5 and 10 characters, for example from "1/1/24" up
            ' to "01/01/2024".
            Return False
        End If
        strDay = arrDate(0)
        strMonth = arrDate(1)
        strYear = arrDate(2)
        If Trim(strDay) = "" Or Trim(strMonth) = "" Or Trim(strYear) = "" Then
            Return False
        End If
        If (IsNumeric(strDay) And IsNumeric(strMonth) And IsNumeric(strYear)) = False Then
            Return False
        End If
        ' These string-to-integer assignments rely on implicit conversion, which is reached only
        ' after IsNumeric has passed all three parts.
        iDay = strDay
        iMonth = strMonth
        iYear = strYear
        Select Case iMonth
            Case Is <= 0
                Return False
            Case Is > 12
                Return False
            Case Else
        End Select
        ' Day limits depend on the month. For example, "31/04/2023" fails because April allows
        ' only 30 days.
        Select Case iMonth
            Case 1, 3, 5, 7, 8, 10, 12
                If iDay <= 0 Or iDay > 31 Then
                    Return False
                End If
            Case 4, 6, 9, 11
                If iDay <= 0 Or iDay > 30 Then
                    Return False
                End If
            Case 2
                ' February gets 29 days when the year divides by 4. For example, "29/02/2024"
                ' passes, while "29/02/2023" fails against the 28-day limit.
                If iYear Mod 4 = 0 Then
                    If iDay <= 0 Or iDay > 29 Then
                        Return False
                    End If
                Else
                    If iDay <= 0 Or iDay > 28 Then
                        Return False
                    End If
                End If
        End Select
        ' Years of 99 or less skip the range test, so two-digit years such as "24" are accepted as
        ' they stand. Four-digit years must fall between 1753 and 9998.
        If iYear > 99 Then
            If iYear < 1753 Or iYear > 9998 Then
                Return False
            End If
        End If
        strDay = Nothing
        strMonth = Nothing
        strYear = Nothing
        Return True

    End Function

    ''' <summary>
    ''' Sets pDateFrom and pDateTo through ByRef for the range named by pType, working from
    ''' pBaseDate. An unrecognised type leaves both dates exactly as the caller passed them.
    ''' </summary>
    Public Sub GetDateRanges(ByVal pBaseDate As Date, ByRef pType As String, ByRef pDateFrom As Date, ByRef pDateTo As Date)
        'Date param table holds it's own start/End dates so this routine is used to get other 
        'date range than this - presently returns dates for Financial Year, Week etc

        Select Case pType
            Case "VAT"
                'Does param already exist?
                For Each parm As Parms In gParameters.Where(Function(p) p.Code = SOLMELIN.MyEnums.Parm_VATPeriodDates).ToList
                    If parm.ID = "FROM" Then
                        pDateFrom = parm.CharValue
                    ElseIf parm.ID = "TO" Then
                        pDateTo = parm.CharValue
                    End If
                Next
            Case "Year"
                ' The financial-year start and end come from gFinancialCalendar for the year that
                ' contains pBaseDate.
                pDateFrom = gFinancialCalendar.GetFinancialYearDates(pBaseDate).YearStart
                pDateTo = gFinancialCalendar.GetFinancialYearDates(pBaseDate).YearEnd
                Exit Sub
            Case "Week"
                Dim DU As New NorteVo.DateUtils
                ' The week begins at the date GetWeekStartDate returns for gWeekStartDay. Adding
                ' six days gives an inclusive seven-day span.
                Dim iDate As Date = DU.GetWeekStartDate(gWeekStartDay, pBaseDate)
                pDateFrom = iDate
                pDateTo = iDate.AddDays(6)
                Exit Sub
            Case "CalendarMonth"
                ' Worked example: a base date of 15 Feb 2024 gives 1 Feb 2024. Adding one month
                ' gives 1 Mar, and stepping back one day gives 29 Feb, so month lengths and leap
                ' years come out right without a table.
                pDateFrom = New Date(pBaseDate.Year, pBaseDate.Month, 1)
                pDateTo = New Date(pBaseDate.Year, pBaseDate.Month, 1).AddMonths(1).AddDays(-1)
            Case "TimesheetReporting"
                Dim DU As New NorteVo.DateUtils
                ' The base date is first moved back by gTimesheetReportingDays and then snapped to
                ' a week start. The end date is that start plus the reporting days minus one. For
                ' example, with 14 days the range covers the 14 days beginning at that week start,
                ' inclusive.
                pDateFrom = DU.GetWeekStartDate(gWeekStartDay, pBaseDate.AddDays(gTimesheetReportingDays * -1))
                pDateTo = pDateFrom.AddDays(gTimesheetReportingDays - 1)
        End Select

    End Sub
    ''' <summary>
    ''' Stores the VAT period as two parameter records sharing one code, with ID FROM and ID TO, in
    ''' the form the VAT branch of GetDateRanges reads back.
    ''' </summary>
    Public Sub SaveVATDateRange(ByVal pDateFrom As Date, ByVal pDateTo As Date)
        Dim p As New Parms
        p.Code = SOLMELIN.MyEnums.Parm_VATPeriodDates
        p.ID = "FROM"
        ' Dates are saved as short date strings in the current culture, so reading them back only
        ' gives the same dates under the same culture settings.
        p.CharValue = pDateFrom.ToShortDateString()
        p.UpdateParmRecord(gUser.ID, True)
        ' The same Parms object is reused, so the FROM record must be written before ID and
        ' CharValue are overwritten for the TO record.
        p.ID = "TO"
        p.CharValue = pDateTo.ToShortDateString()
        p.UpdateParmRecord(gUser.ID, True)
        p = Nothing
    End Sub

    ''' <summary>
    ''' Runs the batch-completion procedure for one user. It returns the row count from
    ''' ExecuteNonQuery, or -1 when an exception is raised.
    ''' </summary>
    Public Function CompleteUserBatch(ByVal pUserID As String) As Integer
        'Completes the batch process for the given user
        Dim result As Integer
        Dim conn As New SqlConnection(gConn)
        Dim comm As SqlCommand = conn.CreateCommand()
        comm.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        comm.CommandText = "uspCompleteUserBatch"
        comm.CommandType = CommandType.StoredProcedure
        Try
            conn.Open()
            ' ExecuteNonQuery returns the number of rows the procedure reports as affected.
            result = comm.ExecuteNonQuery
        Catch ex As Exception
            UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, , gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            ' Setting -1 gives callers a non-count value to test after a failure that has already
            ' been passed to the handler.
            result = -1
        Finally
            conn.Close()
            conn.Dispose()
            conn = Nothing
            comm.Dispose()
            comm = Nothing
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Returns MemoEntry rows for one branch and entry type between two dates. The list is created
    ''' first, so a failure returns the rows read up to that point.
    ''' </summary>
    Public Function GetDetailsByDateRange(pBranchID As Integer, pTypeOfEntry As String, pStartDate As Date, pEndDate As Date) As List(Of MemoEntry)
        GetDetailsByDateRange = New List(Of MemoEntry)
        Dim conn As New SqlConnection(gConn)
        Dim comm As SqlCommand = conn.CreateCommand()
        comm.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        comm.Parameters.Add("@TypeOfEntry", SqlDbType.NVarChar, 10).Value = pTypeOfEntry
        ' Both dates are cut to midnight with .Date, so any time of day on the caller's values is
        ' not sent to the procedure.
        comm.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = pStartDate.Date
        comm.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = pEndDate.Date
        comm.CommandType = CommandType.StoredProcedure
        comm.CommandText = "BWHITE  0"
        Try
            conn.Open()
            Dim dr As SqlDataReader = comm.ExecuteReader()
            While dr.Read()
                Dim m As New MemoEntry

                ' The ID and branch columns are read without a NULL check, so the procedure must
                ' never return NULL in the first two columns.
                m.ID = dr.GetInt32(0)
                m.BranchID = dr.GetInt32(1)
                If Not dr.IsDBNull(2) Then m.TypeOfEntry = dr.GetString(2) Else m.TypeOfEntry = Nothing
                If Not dr.IsDBNull(3) Then m.EntryDate = dr.GetDateTime(3) Else m.EntryDate = Date.MinValue
                If Not dr.IsDBNull(4) Then m.NetAmount = dr.GetSqlMoney(4) Else m.NetAmount = 0.0
                If Not dr.IsDBNull(5) Then m.VATAmount = dr.GetSqlMoney(5) Else m.VATAmount = 0.0
                If Not dr.IsDBNull(6) Then m.GrossAmount = dr.GetSqlMoney(6) Else m.GrossAmount = 0.0
                If Not dr.IsDBNull(7) Then m.Description = dr.GetString(7) Else m.Description = Nothing
                If Not dr.IsDBNull(8) Then m.LastUpdated = dr.GetDateTime(8) Else m.LastUpdated = Date.MinValue
                If Not dr.IsDBNull(9) Then m.UserID = dr.GetString(9) Else m.UserID = Nothing
                ' A missing currency falls back to gDefault_ISOCurrencyCode rather than staying
                ' empty, so every entry carries a currency code.
                If Not dr.IsDBNull(10) Then m.ISOCurrencyCode = dr.GetString(10) Else m.ISOCurrencyCode = gDefault_ISOCurrencyCode
                ' Columns 11 to 14 are not read; organisation and debit flag come from columns 15
                ' and 16.
                If Not dr.IsDBNull(15) Then m.OrgID = dr.GetString(15) Else m.OrgID = Nothing
                If Not dr.IsDBNull(16) Then m.DebitTransaction = dr.GetBoolean(16) Else m.DebitTransaction = False
                GetDetailsByDateRange.Add(m)
            End While
            dr.NextResult()
            dr.Close()
            dr = Nothing
        Catch ex As Exception
            UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, , gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            conn.Close()
            conn.Dispose()
            conn = Nothing
            comm.Dispose()
            comm = Nothing
        End Try
        Return GetDetailsByDateRange
    End Function
    ''' <summary>
    ''' Builds the whole weekly sales summary for a branch and date range from one procedure call
    ''' that returns many result sets, consumed strictly in order. Every list and single entry is
    ''' created up front, so callers get empty collections and blank entries rather than Nothing
    ''' when data is missing or the call fails.
    ''' </summary>
    Public Function GetWeeklySalesSummaryData(pBranchID As Integer, pStartDate As Date, pEndDate As Date, pFormMode As String, pTypeOfIncome As Char) As WeeklySalesSummaryData

        GetWeeklySalesSummaryData = New WeeklySalesSummaryData

        GetWeeklySalesSummaryData.BranchID = pBranchID
        GetWeeklySalesSummaryData.StartDate = pStartDate
        GetWeeklySalesSummaryData.EndDate = pEndDate
        GetWeeklySalesSummaryData.PayoutEntries = New List(Of MemoEntry)
        GetWeeklySalesSummaryData.ChequeEntries = New List(Of MemoEntry)
        GetWeeklySalesSummaryData.AccountEntries = New List(Of MemoEntry)
        GetWeeklySalesSummaryData.AccountPaymentEntries = New List(Of MemoEntry)
        GetWeeklySalesSummaryData.CouponEntries = New List(Of MemoEntry)
        GetWeeklySalesSummaryData.CashInHandEntries = New List(Of MemoEntry)
        GetWeeklySalesSummaryData.CashSaleEntries = New List(Of MemoEntry)
        GetWeeklySalesSummaryData.CardSaleEntries = New List(Of MemoEntry)
        GetWeeklySalesSummaryData.CashInvoiceEntries = New List(Of MemoEntry)
        GetWeeklySalesSummaryData.NetSalesEntries = New List(Of MemoEntry)
        GetWeeklySalesSummaryData.TotalSale = New MemoEntry
        GetWeeklySalesSummaryData.CustomerAcc = New MemoEntry
        GetWeeklySalesSummaryData.Banked = New MemoEntry
        GetWeeklySalesSummaryData.ActCheques = New MemoEntry
        GetWeeklySalesSummaryData.ActAccount = New MemoEntry
        GetWeeklySalesSummaryData.ActCoupon = New MemoEntry
        GetWeeklySalesSummaryData.WEPayouts = New MemoEntry
        GetWeeklySalesSummaryData.DeptSaleEntries = New List(Of DeptSale)

        'used by weekly sales data form...
        Dim conn As New SqlConnection(gConn)
        Dim comm As SqlCommand = conn.CreateCommand()
        comm.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        comm.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = pStartDate.Date
        comm.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = pEndDate.Date
        comm.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = gUser.ID
        comm.Parameters.Add("@TypeOfIncome", SqlDbType.NChar, 1).Value = pTypeOfIncome
        ' Batch mode asks for unconfirmed entries with "N". Every other form mode, including an
        ' empty one, asks for confirmed entries with "Y".
        If pFormMode = "Batch" Then
            comm.Parameters.Add("@ConfirmedEntry", SqlDbType.NChar, 1).Value = "N"
        Else
            comm.Parameters.Add("@ConfirmedEntry", SqlDbType.NChar, 1).Value = "Y"
        End If
        comm.Parameters.Add("@ViewAdjustments", SqlDbType.Bit).Value = gSystemViewAdjustments
        comm.CommandType = CommandType.StoredProcedure
        comm.CommandText = "uspGetWeeklySalesSummaryData"
        Try
            conn.Open()

            ' From here the reader is advanced by position, so adding, removing or reordering a
            ' result set in the procedure shifts every mapping after it.
            Dim dr As SqlDataReader = comm.ExecuteReader()
            Dim resultSetCounter As Integer = 1
            ' The first ten result sets are lists. For each one, every row becomes a new
            ' MemoEntry, and resultSetCounter picks the target list. NextResult then moves to the
            ' following set even when the current one was empty.
            For resultSetCounter = 1 To 10
                While dr.Read()
                    Dim m As New MemoEntry
                    If Not dr.IsDBNull(0) Then m.NetAmount = dr.GetSqlMoney(0) Else m.NetAmount = 0.0
                    If Not dr.IsDBNull(1) Then m.VATAmount = dr.GetSqlMoney(1) Else m.VATAmount = 0.0
                    If Not dr.IsDBNull(2) Then m.GrossAmount = dr.GetSqlMoney(2) Else m.GrossAmount = 0.0
                    If Not dr.IsDBNull(3) Then m.Description = dr.GetString(3) Else m.Description = Nothing
                    If Not dr.IsDBNull(4) Then m.LastUpdated = dr.GetDateTime(4) Else m.LastUpdated = Date.MinValue
                    If Not dr.IsDBNull(5) Then m.UserID = dr.GetString(5) Else m.UserID = Nothing
                    If Not dr.IsDBNull(6) Then m.ISOCurrencyCode = dr.GetString(6) Else m.ISOCurrencyCode = gDefault_ISOCurrencyCode
                    If Not dr.IsDBNull(7) Then m.EntryDate = dr.GetDateTime(7) Else m.EntryDate = Date.MinValue

                    ' The set order differs from the initialisation order above: coupons are set
                    ' 4, while account payments are set 9.
                    Select Case resultSetCounter
                        Case 1
                            GetWeeklySalesSummaryData.PayoutEntries.Add(m)
                        Case 2
                            GetWeeklySalesSummaryData.ChequeEntries.Add(m)
                        Case 3
                            GetWeeklySalesSummaryData.AccountEntries.Add(m)
                        Case 4
                            GetWeeklySalesSummaryData.CouponEntries.Add(m)
                        Case 5
                            GetWeeklySalesSummaryData.CashInHandEntries.Add(m)
                        Case 6
                            GetWeeklySalesSummaryData.CashSaleEntries.Add(m)
                        Case 7
                            GetWeeklySalesSummaryData.CardSaleEntries.Add(m)
                        Case 8
                            GetWeeklySalesSummaryData.CashInvoiceEntries.Add(m)
                        Case 9
                            GetWeeklySalesSummaryData.AccountPaymentEntries.Add(m)
                        Case 10
                            GetWeeklySalesSummaryData.NetSalesEntries.Add(m)
                    End Select
                End While
                dr.NextResult()
            Next resultSetCounter

            ' The next seven sets each feed one summary figure, from TotalSale for set 1 through
            ' WEPayouts for set 7.
            For i As Integer = 1 To 7
                ' One MemoEntry is created per set, outside the row loop. With several rows, each
                ' row overwrites the same object, so the last row wins. With no rows, the property
                ' keeps the blank entry created at the start.
                Dim m As New MemoEntry
                While dr.Read()
                    If Not dr.IsDBNull(0) Then m.NetAmount = dr.GetSqlMoney(0) Else m.NetAmount = 0.0
                    If Not dr.IsDBNull(1) Then m.VATAmount = dr.GetSqlMoney(1) Else m.VATAmount = 0.0
                    If Not dr.IsDBNull(2) Then m.GrossAmount = dr.GetSqlMoney(2) Else m.GrossAmount = 0.0
                    If Not dr.IsDBNull(3) Then m.Description = dr.GetString(3) Else m.Description = Nothing
                    If Not dr.IsDBNull(4) Then m.LastUpdated = dr.GetDateTime(4) Else m.LastUpdated = Date.MinValue
                    If Not dr.IsDBNull(5) Then m.UserID = dr.GetString(5) Else m.UserID = Nothing
                    If Not dr.IsDBNull(6) Then m.ISOCurrencyCode = dr.GetString(6) Else m.ISOCurrencyCode = gDefault_ISOCurrencyCode
                    ' The property is assigned inside the row loop, so an empty set leaves it
                    ' untouched.
                    Select Case i
                        Case 1
                            GetWeeklySalesSummaryData.TotalSale = m
                        Case 2
                            GetWeeklySalesSummaryData.CustomerAcc = m
                        Case 3
                            GetWeeklySalesSummaryData.Banked = m
                        Case 4
                            GetWeeklySalesSummaryData.ActCheques = m
                        Case 5
                            GetWeeklySalesSummaryData.ActAccount = m
                        Case 6
                            GetWeeklySalesSummaryData.ActCoupon = m
                        Case 7
                            GetWeeklySalesSummaryData.WEPayouts = m
                    End Select
                End While

                dr.NextResult()
            Next i


            ' The eighteenth result set lists department sales, one DeptSale per row, with NULL
            ' money values read as zero and a missing currency set to the default.
            While dr.Read()
                Dim m As New DeptSale
                If Not dr.IsDBNull(0) Then m.SaleDate = dr.GetDateTime(0) Else m.SaleDate = Date.MinValue
                If Not dr.IsDBNull(1) Then m.DeptName = dr.GetString(1) Else m.DeptName = Nothing
                If Not dr.IsDBNull(2) Then m.ValueNet = dr.GetSqlMoney(2) Else m.ValueNet = 0.0
                If Not dr.IsDBNull(3) Then m.ValueVAT = dr.GetSqlMoney(3) Else m.ValueVAT = 0.0
                If Not dr.IsDBNull(4) Then m.ValueGross = dr.GetSqlMoney(4) Else m.ValueGross = 0.0
                If Not dr.IsDBNull(5) Then m.Adjustment = dr.GetSqlMoney(5) Else m.Adjustment = 0.0
                If Not dr.IsDBNull(6) Then m.ISOCurrencyCode = dr.GetString(6) Else m.ISOCurrencyCode = gDefault_ISOCurrencyCode

                GetWeeklySalesSummaryData.DeptSaleEntries.Add(m)
            End While
            dr.NextResult()

            ' The nineteenth set carries net, VAT and gross income totals. If it has several rows,
            ' the last one's values remain; if a column is NULL, the property keeps its prior
            ' value.
            While dr.Read()
                If Not dr.IsDBNull(0) Then GetWeeklySalesSummaryData.TotalSalesIncomeNET = dr.GetDecimal(0)
                If Not dr.IsDBNull(1) Then GetWeeklySalesSummaryData.TotalSalesIncomeVAT = dr.GetDecimal(1)
                If Not dr.IsDBNull(2) Then GetWeeklySalesSummaryData.TotalSalesIncomeGross = dr.GetDecimal(2)
            End While
            dr.NextResult()

            ' The twentieth and twenty-first sets each hold a single decimal: cash invoices, then
            ' cash PAYE.
            While dr.Read()
                If Not dr.IsDBNull(0) Then GetWeeklySalesSummaryData.CashInvoices = dr.GetDecimal(0)
            End While
            dr.NextResult()

            While dr.Read()
                If Not dr.IsDBNull(0) Then GetWeeklySalesSummaryData.CashPAYE = dr.GetDecimal(0)
            End While
            dr.NextResult()
            ' The final set supplies the week's notes and locked flag. It is the last one read, so
            ' no NextResult follows it before the reader closes.
            While dr.Read()
                If Not dr.IsDBNull(0) Then GetWeeklySalesSummaryData.WeekNotes = dr.GetString(0)
                If Not dr.IsDBNull(1) Then GetWeeklySalesSummaryData.WeekLocked = dr.GetBoolean(1)
            End While
            dr.Close()
            dr = Nothing
        Catch ex As Exception
            UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, , gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            conn.Close()
            conn.Dispose()
            conn = Nothing
            comm.Dispose()
            comm = Nothing
        End Try
        ' The object is returned whether or not the query succeeded, filled as far as the reader
        ' got before any error.
        Return GetWeeklySalesSummaryData
    End Function





End Module
