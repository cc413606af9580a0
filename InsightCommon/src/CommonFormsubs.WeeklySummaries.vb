' Fills two weekly summary structures for one branch and date range. Each function runs a stored
' procedure and reads its result sets in a fixed order, turning each row into a MemoEntry and
' adding it to the list that matches the set's position. Both functions follow the same steps:
' create the structure with empty lists, add the parameters, open the connection, and walk the
' reader one result set at a time. Any exception goes to ErrorHandler.UnhandledExceptionHandler
' and is not rethrown. The connection and command are always released in Finally, and the function
' then returns whatever was filled before the failure.
Imports System.Data.SqlClient

Imports NorteVo
Imports SOLMELIN
Imports FluentFTP
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraEditors

Partial Public Module CommonFormsubs

#Region "Sales"


#Region "Week Ending Reports - VatRatesID Version"

    ''' <summary>
    ''' Calls uspGetWeeklySalesSummary2Data.
    ''' Populates sales summary data WeeklySalesSummary2Data structure with values from
    ''' database using stored procedure.
    ''' </summary>
    ''' <param name="pBranchID">The Branch ID.</param>
    ''' <param name="pStartDate">The week start date.</param>
    ''' <param name="pEndDate">The week end date.</param>
    ''' <param name="pFormMode">Batch or Adjust or View mode.</param>
    ''' <param name="pTypeOfIncome">The type of income 'R' for Rx or 'N' for non-Rx. There are no Zero Rated in the Weekly Sales Summary.</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function GetWeeklySalesSummary2Data(ByVal pBranchID As Integer, ByVal pStartDate As Date, ByVal pEndDate As Date, ByVal pFormMode As String, ByVal pTypeOfIncome As Char) As WeeklySalesSummary2Data
        ' The lists are created before the database call. If the query throws or returns no rows,
        ' callers still get empty lists rather than Nothing.
        Dim lWeeklySalesSummary2Data As New WeeklySalesSummary2Data
        lWeeklySalesSummary2Data.BranchID = pBranchID
        lWeeklySalesSummary2Data.StartDate = pStartDate
        lWeeklySalesSummary2Data.EndDate = pEndDate
        lWeeklySalesSummary2Data.StartFloatEntries = New List(Of MemoEntry)
        lWeeklySalesSummary2Data.PayoutEntries = New List(Of MemoEntry)
        lWeeklySalesSummary2Data.CashSaleEntries = New List(Of MemoEntry)
        lWeeklySalesSummary2Data.CouponEntries = New List(Of MemoEntry)
        lWeeklySalesSummary2Data.CardSaleEntries = New List(Of MemoEntry)
        lWeeklySalesSummary2Data.CashInHandEntries = New List(Of MemoEntry)
        lWeeklySalesSummary2Data.EndFloatEntries = New List(Of MemoEntry)
        lWeeklySalesSummary2Data.CollectedEntries = New List(Of MemoEntry)
        ' PaidPrescriptions is filled from the ninth result set by its own loop, not by the
        ' eight-set loop below.
        lWeeklySalesSummary2Data.PaidPrescriptions = New List(Of MemoEntry)

        Dim lConn As New SqlConnection(gConn)
        Dim lCmd As SqlCommand = lConn.CreateCommand
        lCmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        ' .Date drops the time of day, so a value of 14:30 on a given day is sent as midnight of
        ' that day. The same applies to the end date.
        lCmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = pStartDate.Date
        lCmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = pEndDate.Date
        lCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = gUser.ID
        lCmd.Parameters.Add("@TypeOfIncome", SqlDbType.NChar, 1).Value = pTypeOfIncome
        ' Only the exact string "Batch" sends "N". Every other mode, including Adjust and View,
        ' sends "Y".
        If pFormMode = "Batch" Then
            lCmd.Parameters.Add("@ConfirmedEntry", SqlDbType.NChar, 1).Value = "N"
        Else
            lCmd.Parameters.Add("@ConfirmedEntry", SqlDbType.NChar, 1).Value = "Y"
        End If
        ' The global gSystemViewAdjustments decides whether adjustments are requested. It does not
        ' depend on pFormMode.
        lCmd.Parameters.Add("@ViewAdjustments", SqlDbType.Bit).Value = gSystemViewAdjustments
        lCmd.CommandType = System.Data.CommandType.StoredProcedure
        lCmd.CommandText = "uspGetWeeklySalesSummary2Data"
        Try
            lConn.Open()
            ' The procedure must return its result sets in this order: the eight memo sets, then
            ' paid prescriptions, then cash invoices, then cash PAYE. Reordering them in the
            ' procedure would put rows into the wrong lists.
            Dim lDataReader As SqlDataReader = lCmd.ExecuteReader

            '1 Start Float
            '2 Payout Entries
            '3 Cash Sales
            '4 Coupons
            '5 Card Sales
            '6 Cash In Hand
            '7 End Float
            '8 Collected
            For lTableNumber As Integer = 1 To 8 Step 1    ' tables 1 to 8.
                ' Every row of the current set is read, and an empty set adds nothing. The columns
                ' are read by position: 0 net, 1 VAT, 2 gross, 3 description, 4 last updated, 5
                ' user, 6 currency, 7 entry date.
                While lDataReader.Read
                    ' Using runtime validation to check the field-types during Read().
                    Dim ltEntry As New MemoEntry
                    ' A NULL money column becomes 0, so later totals can add entries without null
                    ' checks. NULL text and date columns become Nothing instead.
                    If Not lDataReader.IsDBNull(0) Then
                        ltEntry.NetAmount = lDataReader.GetSqlMoney(0)
                    Else
                        ltEntry.NetAmount = 0
                    End If
                    If Not lDataReader.IsDBNull(1) Then
                        ltEntry.VATAmount = lDataReader.GetSqlMoney(1)
                    Else
                        ltEntry.VATAmount = 0
                    End If
                    If Not lDataReader.IsDBNull(2) Then
                        ltEntry.GrossAmount = lDataReader.GetSqlMoney(2)
                    Else
                        ltEntry.GrossAmount = 0
                    End If
                    If Not lDataReader.IsDBNull(3) Then
                        ltEntry.Description = lDataReader.GetString(3)
                    Else
                        ltEntry.Description = Nothing
                    End If
                    If Not lDataReader.IsDBNull(4) Then
                        ltEntry.LastUpdated = lDataReader.GetDateTime(4)
                    Else
                        ltEntry.LastUpdated = Nothing
                    End If
                    If Not lDataReader.IsDBNull(5) Then
                        ltEntry.UserID = lDataReader.GetString(5)
                    Else
                        ltEntry.UserID = Nothing
                    End If
                    If Not lDataReader.IsDBNull(6) Then
                        ' A NULL currency falls back to gDefault_ISOCurrencyCode, so every entry
                        ' carries a currency code.
                        ltEntry.ISOCurrencyCode = lDataReader.GetString(6)
                    Else
                        ltEntry.ISOCurrencyCode = gDefault_ISOCurrencyCode
                    End If
                    If Not lDataReader.IsDBNull(7) Then
                        ltEntry.EntryDate = lDataReader.GetDateTime(7)
                    Else
                        ltEntry.EntryDate = Nothing
                    End If
                    ' The loop counter picks the target list. For example, rows of the third
                    ' result set go to CashSaleEntries and rows of the eighth go to
                    ' CollectedEntries.
                    Select Case lTableNumber
                        Case 1
                            lWeeklySalesSummary2Data.StartFloatEntries.Add(ltEntry)
                        Case 2
                            lWeeklySalesSummary2Data.PayoutEntries.Add(ltEntry)
                        Case 3
                            lWeeklySalesSummary2Data.CashSaleEntries.Add(ltEntry)
                        Case 4
                            lWeeklySalesSummary2Data.CouponEntries.Add(ltEntry)
                        Case 5
                            lWeeklySalesSummary2Data.CardSaleEntries.Add(ltEntry)
                        Case 6
                            lWeeklySalesSummary2Data.CashInHandEntries.Add(ltEntry)
                        Case 7
                            lWeeklySalesSummary2Data.EndFloatEntries.Add(ltEntry)
                        Case 8
                            lWeeklySalesSummary2Data.CollectedEntries.Add(ltEntry)
                    End Select
                End While
                ' This advances to the next result set after each memo set. After the eighth pass
                ' the reader sits on the paid prescriptions set read below.
                lDataReader.NextResult()
            Next

            ' This set has only three columns: net, gross and transfer date. VATAmount,
            ' Description, UserID and ISOCurrencyCode keep their MemoEntry defaults.
            Do While lDataReader.Read
                Dim ltEntry As New MemoEntry     ' paid prescriptions.
                If Not lDataReader.IsDBNull(0) Then
                    ltEntry.NetAmount = lDataReader.GetSqlMoney(0)
                Else
                    ltEntry.NetAmount = 0
                End If
                If Not lDataReader.IsDBNull(1) Then
                    ltEntry.GrossAmount = lDataReader.GetSqlMoney(1)
                Else
                    ltEntry.GrossAmount = 0
                End If
                If Not lDataReader.IsDBNull(2) Then
                    ltEntry.EntryDate = lDataReader.GetDateTime(2)  ' tfr date
                Else
                    ltEntry.EntryDate = Nothing
                End If
                lWeeklySalesSummary2Data.PaidPrescriptions.Add(ltEntry)
            Loop
            lDataReader.NextResult()

            ' Each non-NULL row overwrites CashInvoices, so the last non-NULL value wins. If there
            ' are no rows or only NULLs, the structure's default is left in place. This set is
            ' read with GetDecimal rather than GetSqlMoney.
            Do While lDataReader.Read    ' cash invoices.
                If Not lDataReader.IsDBNull(0) Then
                    lWeeklySalesSummary2Data.CashInvoices = lDataReader.GetDecimal(0)
                End If
            Loop
            lDataReader.NextResult()
            ' The eleventh result set fills CashPAYE the same way as CashInvoices: the last
            ' non-NULL value wins, and an empty or all-NULL set leaves the default.
            Do While lDataReader.Read     ' cash PAYE
                If Not lDataReader.IsDBNull(0) Then
                    lWeeklySalesSummary2Data.CashPAYE = lDataReader.GetDecimal(0)
                End If
            Loop

            ' On success the reader is closed here, before Finally closes the connection.
            lDataReader.Close()
            lDataReader = Nothing

        Catch ex As Exception
            ' A failure anywhere in opening, reading or type conversion is passed to the handler
            ' and not rethrown. A field read with the wrong type, such as GetString on a non-text
            ' column, also lands here. Execution then continues to the return, so callers receive
            ' the structure filled up to the point of failure.
            Call ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            ' This runs on both the success and the error path, so the connection and command are
            ' released in either case.
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCmd.Dispose()
            lCmd = Nothing
        End Try
        ' The structure is returned whether or not the query succeeded.
        Return lWeeklySalesSummary2Data
    End Function

    ''' <summary>
    ''' Calls uspGetWeeklyDispensingSummaryData.
    ''' Returns a WeeklyDispensingSummaryData structure.
    ''' </summary>
    ''' <param name="pBranchID">The Branch ID.</param>
    ''' <param name="pStartDate">The week start date.</param>
    ''' <param name="pEndDate">The week end date.</param>
    ''' <returns>A WeeklyDispensingSummaryData structure is returned.</returns>
    ''' <remarks></remarks>
    Public Function GetWeeklyDispensingSummaryData(ByVal pBranchID As Integer, ByVal pStartDate As Date, ByVal pEndDate As Date) As WeeklyDispensingSummaryData

        ' Same steps as GetWeeklySalesSummary2Data, with five lists that are created up front so
        ' they are never Nothing on return.
        Dim lWeeklyDispensingSummaryData As New WeeklyDispensingSummaryData
        lWeeklyDispensingSummaryData.BranchID = pBranchID
        lWeeklyDispensingSummaryData.StartDate = pStartDate
        lWeeklyDispensingSummaryData.EndDate = pEndDate
        lWeeklyDispensingSummaryData.ExemptPaperEntries = New List(Of MemoEntry)
        lWeeklyDispensingSummaryData.ExemptEPS2Entries = New List(Of MemoEntry)
        lWeeklyDispensingSummaryData.PaidPaperEntries = New List(Of MemoEntry)
        lWeeklyDispensingSummaryData.PaidEPS2Entries = New List(Of MemoEntry)
        lWeeklyDispensingSummaryData.NoChargeEntries = New List(Of MemoEntry)

        Dim lConn As New SqlConnection(gConn)
        Dim lCmd As SqlCommand = lConn.CreateCommand
        ' Only branch, dates and user are sent. This procedure takes no income type, confirmation
        ' flag or adjustments flag.
        lCmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        ' As in the sales function, .Date removes the time of day from both dates before they are
        ' sent.
        lCmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = pStartDate.Date
        lCmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = pEndDate.Date
        lCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = gUser.ID
        lCmd.CommandType = System.Data.CommandType.StoredProcedure
        lCmd.CommandText = "uspGetWeeklyDispensingSummaryData"
        Try
            lConn.Open()
            ' The procedure must return the five dispensing sets in the order listed below.
            Dim lDataReader As SqlDataReader = lCmd.ExecuteReader

            ' 1 Exempt Paper
            ' 2 Exempt EPS2
            ' 3 Paid Paper
            ' 4 Paid EPS2
            ' 5 Dispensing EPS124
            For lTableNumber As Integer = 1 To 5 Step 1
                ' The rows use the same eight-column layout, with the same NULL defaults, as the
                ' sales memo sets.
                While lDataReader.Read
                    ' Using runtime validation to check the field-types during Read().
                    Dim ltEntry As New MemoEntry
                    If Not lDataReader.IsDBNull(0) Then
                        ltEntry.NetAmount = lDataReader.GetSqlMoney(0)
                    Else
                        ltEntry.NetAmount = 0
                    End If
                    If Not lDataReader.IsDBNull(1) Then
                        ltEntry.VATAmount = lDataReader.GetSqlMoney(1)
                    Else
                        ltEntry.VATAmount = 0
                    End If
                    If Not lDataReader.IsDBNull(2) Then
                        ltEntry.GrossAmount = lDataReader.GetSqlMoney(2)
                    Else
                        ltEntry.GrossAmount = 0
                    End If
                    If Not lDataReader.IsDBNull(3) Then
                        ltEntry.Description = lDataReader.GetString(3)
                    Else
                        ltEntry.Description = Nothing
                    End If
                    If Not lDataReader.IsDBNull(4) Then
                        ltEntry.LastUpdated = lDataReader.GetDateTime(4)
                    Else
                        ltEntry.LastUpdated = Nothing
                    End If
                    If Not lDataReader.IsDBNull(5) Then
                        ltEntry.UserID = lDataReader.GetString(5)
                    Else
                        ltEntry.UserID = Nothing
                    End If
                    If Not lDataReader.IsDBNull(6) Then
                        ltEntry.ISOCurrencyCode = lDataReader.GetString(6)
                    Else
                        ltEntry.ISOCurrencyCode = gDefault_ISOCurrencyCode
                    End If
                    If Not lDataReader.IsDBNull(7) Then
                        ltEntry.EntryDate = lDataReader.GetDateTime(7)
                    Else
                        ltEntry.EntryDate = Nothing
                    End If

                    ' The fifth result set, labelled as dispensing in the list above, goes to
                    ' NoChargeEntries.
                    Select Case lTableNumber
                        Case 1
                            lWeeklyDispensingSummaryData.ExemptPaperEntries.Add(ltEntry)
                        Case 2
                            lWeeklyDispensingSummaryData.ExemptEPS2Entries.Add(ltEntry)
                        Case 3
                            lWeeklyDispensingSummaryData.PaidPaperEntries.Add(ltEntry)
                        Case 4
                            lWeeklyDispensingSummaryData.PaidEPS2Entries.Add(ltEntry)
                        Case 5
                            lWeeklyDispensingSummaryData.NoChargeEntries.Add(ltEntry)

                    End Select
                End While
                ' After the fifth pass the reader has moved past all five dispensing sets.
                lDataReader.NextResult()
            Next

            ' This extra call moves on by one more result set without reading any rows from it.
            lDataReader.NextResult()

            lDataReader.Close()
            lDataReader = Nothing

        Catch ex As Exception
            ' Errors are handled as in the sales function: they are passed to the handler and not
            ' rethrown, so a partly filled structure is returned.
            Call ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCmd.Dispose()
            lCmd = Nothing
        End Try
        ' The dispensing structure is returned whether or not the query succeeded.
        Return lWeeklyDispensingSummaryData
    End Function


#End Region

#End Region

End Module
