' Reads financial configuration into shared global variables and queries the database for
' financial entries, all as members of the CommonFormsubs module. The VAT rates, financial year
' calendar, default ISO codes and HMRC MTD settings are each loaded once into g-prefixed globals
' that other code reads later. LoadDefaultISOCodes should run before GetFinancialSummaryEntries,
' because that query falls back to gDefault_ISOCurrencyCode and gDefault_ISOCountryCode for null
' columns. In Batch mode the query also reads the current year from gFinancialCalendar, so
' LoadFinancialDates must have set a valid CurrentYearIdx first. Each query opens its own
' connection to a stored procedure and closes and disposes it in a Finally block; errors go to
' UnhandledExceptionHandler rather than being rethrown.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.Math
Imports System.Windows.Forms
Imports DevExpress.XtraEditors
Imports NorteVo.ErrorHandler
Imports NorteVo
Imports InsightCommon.InsightSettings

Partial Public Module CommonFormsubs

#Region "Load System Config"

    ''' <summary>
    ''' Loads VAT Rates For the current financial year
    ''' </summary>
    Public Sub LoadVATRates()
        Dim pConn As New SqlClient.SqlConnection(gConn)
        Dim pCmd As SqlCommand

        Dim pReader As SqlClient.SqlDataReader
        Dim pCount As Integer

        ' The command comes from the connection, so it is bound to pConn before pConn is opened
        ' inside the Try.
        pCmd = pConn.CreateCommand
        pCmd.CommandText = "uspGetVatRates"
        pCmd.CommandType = CommandType.StoredProcedure
        Try
            pCount = 1
            pConn.Open()
            pReader = pCmd.ExecuteReader()
            ' Only the first row fills the current Standard and Reduced rates. Every later row
            ' overwrites the Old rates, so with three rows the third row's values end up in the
            ' Old globals. A null column gives 0.
            While pReader.Read
                If pCount = 1 Then
                    If Not pReader.IsDBNull(2) Then gVATRate_Standard = pReader.GetDecimal(2) Else gVATRate_Standard = 0.0000D
                    If Not pReader.IsDBNull(3) Then gVATRate_Reduced = pReader.GetDecimal(3) Else gVATRate_Reduced = 0.0000D
                Else
                    If Not pReader.IsDBNull(2) Then gVATRate_StandardOld = pReader.GetDecimal(2) Else gVATRate_StandardOld = 0.0000D
                    If Not pReader.IsDBNull(3) Then gVATRate_ReducedOld = pReader.GetDecimal(3) Else gVATRate_ReducedOld = 0.0000D
                End If
                pCount = pCount + 1
            End While
            pReader.Close()

            ' The Zero, Exempt and EC rates are not read from the procedure and are set to 0 here.
            ' This is skipped if reading fails, so those globals then keep whatever values they
            ' held before.
            gVATRate_Zero = 0.0000D
            gVATRate_Exempt = 0.0000D
            gVATRate_EC = 0.0000D

        Catch ex As Exception
            UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            pConn.Close()
            pConn.Dispose() : pConn = Nothing
            pCmd.Dispose() : pCmd = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' COMMENTS:   This will load the financial year dates into array for quick access later
    ''' </summary>
    Public Sub LoadFinancialDates()
        Try
            ' A new calendar replaces the global on every call, so calling this again re-reads the
            ' stored years instead of adding to them.
            gFinancialCalendar = New FinancialCalendar
            gFinancialCalendar.Read()
            ' A negative CurrentYearIdx means none of the stored years contains today. The code
            ' then rolls the latest year forward, or asks the user to set up dates if no years
            ' exist at all.
            If gFinancialCalendar.CurrentYearIdx < 0 Then
                If gFinancialCalendar.FinancialYearDates.Count > 0 Then
                    ' Each pass takes the last year in the list, moves all its dates forward one
                    ' year, saves it with the user's ID and appends it. This repeats until a year
                    ' contains today. Example: if the latest stored year runs from April of Y to
                    ' March of Y+1 and today falls in Y+2, two passes are needed, and the new
                    ' YearName becomes "Y+2/Y+3".
                    While gFinancialCalendar.CurrentYearIdx < 0
                        'Create Next Years Financial Dates Based On Last Years
                        'Roll over to next year
                        Dim pFinancialYear As FinancialDates
                        pFinancialYear = New FinancialDates
                        pFinancialYear = gFinancialCalendar.FinancialYearDates.Item(gFinancialCalendar.FinancialYearDates.Count - 1)
                        pFinancialYear.YearStart = pFinancialYear.YearStart.AddYears(1)
                        pFinancialYear.YearEnd = pFinancialYear.YearEnd.AddYears(1)
                        pFinancialYear.Q1Start = pFinancialYear.Q1Start.AddYears(1)
                        pFinancialYear.Q2Start = pFinancialYear.Q2Start.AddYears(1)
                        pFinancialYear.Q3Start = pFinancialYear.Q3Start.AddYears(1)
                        pFinancialYear.Q4Start = pFinancialYear.Q4Start.AddYears(1)
                        pFinancialYear.YearName = pFinancialYear.YearStart.Year.ToString & "/" & pFinancialYear.YearEnd.Year.ToString
                        pFinancialYear.Add(gUser.ID)
                        gFinancialCalendar.FinancialYearDates.Add(pFinancialYear)
                        ' This is the loop's exit test: the index is set only when today's date
                        ' lies inside the new year's YearStart..YearEnd range, with both ends
                        ' included.
                        If Now.Date >= pFinancialYear.YearStart And Now.Date <= pFinancialYear.YearEnd Then
                            gFinancialCalendar.CurrentYearIdx = gFinancialCalendar.FinancialYearDates.Count - 1
                        End If
                    End While
                    XtraMessageBox.Show("This years financial dates setup based on last years dates. Please review and change if required", "Auto-Created Financial Dates", MessageBoxButtons.OK, MessageBoxIcon.Information)
                Else
                    XtraMessageBox.Show("This Years Financial Dates Not Set Up. Please Setup using the Tools -> Dates Option", "Financial Dates Not Setup", MessageBoxButtons.OK, MessageBoxIcon.Information)
                End If
            End If
        Catch ex As Exception
            UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        End Try
    End Sub

    ''' <summary>
    ''' COMMENTS:   This will load the default ISO Country And Currency code into variable
    ''' </summary>
    Public Sub LoadDefaultISOCodes()
        ' One Parms instance is reused for the country, currency and language lookups. Initialise
        ' is called between them before Code and SubID are set for the next lookup.
        Dim pParms As Parms

        pParms = New Parms
        pParms.Code = SOLMELIN.MyEnums.Parm_ISOCountryCodes
        pParms.SubID = "DEFAULT"
        pParms.GetParmRecord(False)
        ' Comparing a String to Nothing with = is also True for an empty string in VB. So a
        ' missing record and an empty ID both fall back to the hard-coded default.
        If pParms.ID = Nothing Then
            gDefault_ISOCountryCode = "GBR"
        Else
            gDefault_ISOCountryCode = pParms.ID
        End If
        pParms.Initialise()

        pParms.Code = SOLMELIN.MyEnums.Parm_ISOCurrencyCodes
        pParms.SubID = "DEFAULT"
        pParms.GetParmRecord(False)
        If pParms.ID = Nothing Then
            gDefault_ISOCurrencyCode = "GBP"
        Else
            gDefault_ISOCurrencyCode = pParms.ID
        End If
        pParms.Initialise()

        pParms.Code = SOLMELIN.MyEnums.Parm_ISOLanguageCodes
        pParms.SubID = "DEFAULT"
        pParms.GetParmRecord(False)
        If pParms.ID = Nothing Then
            gDefault_ISOLanguageCode = "ENG"
        Else
            gDefault_ISOLanguageCode = pParms.ID
        End If

    End Sub

    ''' <summary>
    ''' Loads the HMRC Settings For API interface
    ''' </summary>
    Public Sub LoadHMRCmtdSettings()
        Dim pParms As Parms

        ' The VAT scheme parameter with ID "1" holds the VRN, user and password in one TextValue,
        ' in the layout VRN::user||password.
        pParms = (From p In gParameters
                      Where p.Code = Parms.enumParameterType.VATScheme And p.ID = "1").FirstOrDefault
        If pParms.ID IsNot Nothing Then
            If pParms.TextValue IsNot Nothing Then
                If pParms.TextValue.Contains("::") Then
                    gHMRC_VRN = pParms.TextValue.Substring(0, pParms.TextValue.IndexOf("::"))
                    ' The user length is the position of "||" minus the VRN length minus 2.
                    ' Example: for "123::ab||cd", "::" is at 3, so the VRN is "123"; "||" is at 7,
                    ' so the user is 2 characters from index 5, giving "ab".
                    Dim pUser As String = pParms.TextValue.Substring(pParms.TextValue.IndexOf("::") + 2, pParms.TextValue.IndexOf("||") - gHMRC_VRN.Length - 2)
                    ' The password starts after VRN + "::" + user + "||", which is user length +
                    ' VRN length + 4. In the example that is 2 + 3 + 4 = 9, giving "cd". Empty
                    ' parts are not passed to DecryptString, so those globals keep their earlier
                    ' values.
                    Dim pPwd As String = pParms.TextValue.Substring(pUser.Length + gHMRC_VRN.Length + 4)
                    If Not String.IsNullOrEmpty(pUser) Then gHMRC_UserID = TDES.DecryptString(pUser)
                    If Not String.IsNullOrEmpty(pPwd) Then gHMRC_Password = TDES.DecryptString(pPwd)
                End If
            End If
        End If
        'HMRC Authorisation Tokens
        Try
            pParms = (From p In gParameters
                              Where p.Code = SOLMELIN.MyEnums.Parm_HMRCMTD And p.ID = "TOKEN").FirstOrDefault
            If pParms.ID IsNot Nothing Then
                If pParms.TextValue IsNot Nothing Then
                    If pParms.TextValue.Contains("::") Then
                        gHMRCAuthorisationAccessToken = TDES.DecryptString(pParms.TextValue.Substring(0, pParms.TextValue.IndexOf("::")))
                        gHMRCAuthorisationRefreshToken = TDES.DecryptString(pParms.TextValue.Substring(pParms.TextValue.IndexOf("::") + 2))
                    End If
                End If
            End If
        Catch ex As Exception
            ' Continue - Set Next MTD Global Vars
        End Try
        pParms = (From p In gParameters
                      Where p.Code = SOLMELIN.MyEnums.Parm_HMRCMTD And p.ID = "URL").FirstOrDefault
        ' The URL parameter uses CharValue for the base URL and TextValue for the callback URL.
        ' Both are set only when CharValue is present.
        If pParms.ID IsNot Nothing Then
            If pParms.CharValue IsNot Nothing Then
                gmtdBASE_URL = pParms.CharValue.Trim
                gmtdCALLBACK_URL = pParms.TextValue.Trim
            End If
        End If

        pParms = (From p In gParameters
                      Where p.Code = SOLMELIN.MyEnums.Parm_HMRCMTD And p.ID = "SERVER").FirstOrDefault
        If pParms.ID IsNot Nothing Then
            If pParms.CharValue IsNot Nothing Then
                gmtdSERVER_TOKEN = TDES.DecryptString(pParms.CharValue.Trim)
            End If
        End If

        pParms = (From p In gParameters
                      Where p.Code = SOLMELIN.MyEnums.Parm_HMRCMTD And p.ID = "CLIENT").FirstOrDefault
        ' The CLIENT parameter stores the client ID in CharValue and the client secret in
        ' TextValue. Each is trimmed and passed through TDES.DecryptString.
        If pParms.ID IsNot Nothing Then
            If pParms.CharValue IsNot Nothing Then
                gmtdCLIENT_ID = TDES.DecryptString(pParms.CharValue.Trim)
                gmtdCLIENT_SECRET = TDES.DecryptString(pParms.TextValue.Trim)
            End If
        End If

    End Sub

#End Region

    ''' <summary>
    ''' Select any entries (Wages Imports only for now) in the given Date Range to prevent edits/deletion
    ''' </summary>
    ''' <param name="pBranchID">The Branch being processed</param>
    ''' <param name="pStartDate"># The earliest date an entry may be edited</param>
    ''' <param name="pEndDate"># The latest date an entry may be edited</param>
    ''' <returns>True if any records found, else False</returns>
    ''' <remarks>If older items are being processed, not just the current Financial Year</remarks>
    Public Function WageImportsInDateRange(pBranchID As Integer, pStartDate As Date, pEndDate As Date) As Boolean
        ' The result depends only on the @TotalRecs output count from
        ' uspCheckWagesImportInDateRange; no rows are read.
        Dim pCmd As SqlClient.SqlCommand
        Dim pCount As Integer = 0
        Dim pConn As New SqlClient.SqlConnection(gConn)
        pCmd = pConn.CreateCommand

        pCmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        ' An unassigned Date equals Nothing (the minimum Date value) in VB. That case is sent as
        ' DBNull, so the range is left open on that side. Otherwise .Date drops the time so whole
        ' days are compared.
        If pStartDate = Nothing Then
            pCmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            pCmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = pStartDate.Date
        End If
        If pEndDate = Nothing Then
            pCmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            pCmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = pEndDate.Date
        End If


        ' Output parameter that the stored procedure fills with the number of matching wages
        ' imports.
        pCmd.Parameters.Add("@TotalRecs", SqlDbType.Int).Direction = ParameterDirection.Output
        pCmd.CommandText = "uspCheckWagesImportInDateRange"
        pCmd.CommandType = CommandType.StoredProcedure
        Try
            pConn.Open()
            pCmd.ExecuteNonQuery()
            ' If execution or the conversion of the output value fails, the handler runs and
            ' pCount stays 0, so the function returns False.
            pCount = CInt(pCmd.Parameters.Item("@TotalRecs").Value())
        Catch ex As Exception
            UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            pConn.Close()
            pConn.Dispose() : pConn = Nothing
            pCmd.Dispose() : pCmd = Nothing
        End Try

        ' Any count above zero means at least one import falls in the range and the entries should
        ' be protected.
        If pCount > 0 Then Return True Else Return False
    End Function

    ''' <summary>
    ''' Collects All Entries for the Financial Summary Report
    ''' </summary>
    ''' <param name="pBranchID">Branch To Collect For</param>
    ''' <param name="PType">Income/MoneyReceived/Expenditure/Search/Unpaid/NoInvoiceDate/Flagged</param>
    ''' <param name="pTypeOfExpenseEntries">Type Of Expense (All, Cash, NonCash)</param>
    ''' <param name="pFormMode">Show Batch Form Unconfimed or Edit Batch Confimed Only</param>
    ''' <param name="pStartDate">User-Selected Start Date</param>
    ''' <param name="pSearchName">User-Selected Name For Payee</param>
    ''' <param name="pSearchValueFrom">User-Selected Lower Value To Pass To stored Procedure</param>
    ''' <param name="pSearchValueTo">User-Selected Higher Value To Pass To stored Procedure</param>
    ''' <param name="pSearchRef">User-Selected Reference For Entry</param>
    ''' <param name="pSearchComments">User-Selected Comments For Entry</param>
    ''' <param name="pEndDate">User-Selected End Date</param>
    ''' <returns>Binding List</returns>
    ''' <remarks>Batch form only shows unconfirmed entries for edit. Edit Entries Only for Confirmed</remarks>
    Public Function GetFinancialSummaryEntries(pBranchID As Integer, PType As String, pFormMode As String, pTypeOfExpenseEntries As String,
                                               pSearchName As String, pSearchValueFrom As String, pSearchValueTo As String,
                                               pSearchRef As String, pSearchComments As String, pStartDate As Date, pEndDate As Date) As BindingList(Of Invoice)
        Dim pEntries As New BindingList(Of Invoice)
        Dim pCmd As SqlClient.SqlCommand
        Dim pConn As New SqlClient.SqlConnection(gConn)
        pCmd = pConn.CreateCommand
        pCmd.CommandType = CommandType.StoredProcedure

        ' PType picks one of seven stored procedures. Any other value leaves CommandText unset, so
        ' executing the command fails into the handler and an empty list is returned.
        If PType = "Income" Then
            pCmd.CommandText = "uspGetIncomeEntries"
        ElseIf PType = "MoneyReceived" Then
            pCmd.CommandText = "uspGetPaymentsReceived"
        ElseIf PType = "Expenditure" Then
            pCmd.CommandText = "uspGetExpenseEntries"
        ElseIf PType = "Search" Then
            pCmd.CommandText = "uspGetEntriesBySearchCriteria"
        ElseIf PType = "Unpaid" Then
            pCmd.CommandText = "uspGetExpenseEntriesUnpaid"
        ElseIf PType = "NoInvoiceDate" Then
            pCmd.CommandText = "uspGetExpenseEntriesNoInvoiceDate"
        ElseIf PType = "Flagged" Then
            pCmd.CommandText = "uspGetFlaggedEntries"
        End If
        pCmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        'Any Batch entry -need to get all from locked date to end of year
        'pStartDate and EndDate based on system selected dates in form
        If pFormMode = "Batch" Then
            pCmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = gLockedDate
            pCmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = gFinancialCalendar.FinancialYearDates.Item(gFinancialCalendar.CurrentYearIdx).YearEnd
        ElseIf pFormMode = "Import" Then
            pCmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = pStartDate.Date
            pCmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = pEndDate.Date
        Else
            pCmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = pStartDate.Date
            pCmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = pEndDate.Date
        End If
        If pSearchName Is Nothing OrElse pSearchName = "" Then
            pCmd.Parameters.Add("@SearchName", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            ' Single quotes are doubled before the name is passed as a parameter value.
            pCmd.Parameters.Add("@SearchName", SqlDbType.NVarChar, 50).Value = pSearchName.Replace("'", "''")
        End If
        ' A value bound is sent as null when it is blank, or when both bounds are "0.00". Example:
        ' From "0.00" with To "50.00" sends 0 and 50, but From "0.00" with To "0.00" sends null
        ' for both, so no value filter applies.
        If (pSearchValueFrom Is Nothing OrElse pSearchValueFrom = "") Or (pSearchValueFrom = "0.00" And pSearchValueTo = "0.00") Then
            pCmd.Parameters.Add("@SearchValueFrom", SqlDbType.Money).Value = DBNull.Value
        Else
            pCmd.Parameters.Add("@SearchValueFrom", SqlDbType.Money).Value = Convert.ToDecimal(pSearchValueFrom)
        End If
        If (pSearchValueTo Is Nothing OrElse pSearchValueTo = "") Or (pSearchValueFrom = "0.00" And pSearchValueTo = "0.00") Then
            pCmd.Parameters.Add("@SearchValueTo", SqlDbType.Money).Value = DBNull.Value
        Else
            pCmd.Parameters.Add("@SearchValueTo", SqlDbType.Money).Value = Convert.ToDecimal(pSearchValueTo)
        End If
        If pSearchRef Is Nothing OrElse pSearchRef = "" Then
            pCmd.Parameters.Add("@SearchRef", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            pCmd.Parameters.Add("@SearchRef", SqlDbType.NVarChar, 50).Value = pSearchRef
        End If
        If pSearchComments Is Nothing OrElse pSearchComments = "" Then
            pCmd.Parameters.Add("@SearchComments", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            pCmd.Parameters.Add("@SearchComments", SqlDbType.NVarChar, 50).Value = pSearchComments
        End If
        pCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = gUser.ID
        ' Batch and Import modes ask for unconfirmed entries (N). Every other form mode asks for
        ' confirmed entries only (Y).
        If pFormMode = "Batch" Or pFormMode = "Import" Then
            pCmd.Parameters.Add("@ConfirmedEntry", SqlDbType.NChar, 1).Value = "N"
        Else
            pCmd.Parameters.Add("@ConfirmedEntry", SqlDbType.NChar, 1).Value = "Y"
        End If
        pCmd.Parameters.Add("@ViewAdjustments", SqlDbType.Bit).Value = gSystemViewAdjustments
        ' Payment date is used only when the global option is on, the type is not Income, and it
        ' is not Expenditure with All entries. Example: Expenditure with Cash sends 1 when the
        ' option is on, but Expenditure with All sends 0.
        If gUsePaymentDateInFinancialSummary = True And PType <> "Income" And Not (PType = "Expenditure" And pTypeOfExpenseEntries = "All") Then
            pCmd.Parameters.Add("@UsePaymentDate", SqlDbType.Bit).Value = 1
        Else
            pCmd.Parameters.Add("@UsePaymentDate", SqlDbType.Bit).Value = 0
        End If

        Try
            Dim pIncome As Invoice
            Dim pNextResult As Boolean
            Dim reader As SqlDataReader
            pConn.Open()
            reader = pCmd.ExecuteReader()

            'Go through the rows
            pNextResult = True
            ' The outer loop walks every result set the procedure returns through NextResult. All
            ' rows from all sets are merged into one list.
            While pNextResult = True
                While reader.Read ' Note - imports and confirmed entries note used at this stage
                    pIncome = New Invoice
                    'Get the fields
                    If Not reader.IsDBNull(0) Then pIncome.Number = reader.GetInt32(0) Else pIncome.Number = 0
                    If Not reader.IsDBNull(1) Then pIncome.Date = reader.GetDateTime(1) Else pIncome.Date = Nothing
                    If Not reader.IsDBNull(2) Then pIncome.JobID = CStr(reader.GetInt32(2)) Else pIncome.JobID = Nothing
                    If Not reader.IsDBNull(3) Then pIncome.OrgID = reader.GetString(3) Else pIncome.OrgID = Nothing
                    If Not reader.IsDBNull(4) Then pIncome.PersonID = reader.GetString(4) Else pIncome.PersonID = Nothing
                    If Not reader.IsDBNull(5) Then pIncome.OrgName = reader.GetString(5) Else pIncome.OrgName = Nothing
                    If Not reader.IsDBNull(6) Then pIncome.YourRef = reader.GetString(6) Else pIncome.YourRef = " "
                    If Not reader.IsDBNull(7) Then pIncome.SubTotal = reader.GetSqlMoney(7) Else pIncome.SubTotal = 0.0
                    If Not reader.IsDBNull(8) Then pIncome.VATTotal = reader.GetSqlMoney(8) Else pIncome.VATRate = 0.0
                    If Not reader.IsDBNull(9) Then pIncome.GrossTotal = reader.GetSqlMoney(9) Else pIncome.GrossTotal = 0.0
                    If Not reader.IsDBNull(11) Then pIncome.PaymentDate = reader.GetDateTime(11) Else pIncome.PaymentDate = Nothing
                    If Not reader.IsDBNull(14) Then pIncome.VATRate = reader.GetDecimal(14) Else pIncome.VATRate = 0.0
                    If Not reader.IsDBNull(15) Then pIncome.NonVat = (CChar(reader.GetString(15)) = "Y") Else pIncome.NonVat = False
                    If Not reader.IsDBNull(16) Then pIncome.ECSupply = (CChar(reader.GetString(16)) = "Y") Else pIncome.ECSupply = False
                    If Not reader.IsDBNull(17) Then pIncome.SaleType = reader.GetString(17) Else pIncome.SaleType = Nothing
                    If Not reader.IsDBNull(19) Then pIncome.AdjustmentType = CChar(reader.GetString(19)) Else pIncome.AdjustmentType = " "c
                    If Not reader.IsDBNull(20) Then pIncome.Department = reader.GetString(20) Else pIncome.Department = Nothing
                    If Not reader.IsDBNull(21) Then pIncome.PaymentMethod = CChar(reader.GetString(21)) Else pIncome.PaymentMethod = Nothing
                    If Not reader.IsDBNull(22) Then pIncome.AuditEntrySourceId = reader.GetInt32(22) Else pIncome.AuditEntrySourceId = 0
                    If Not reader.IsDBNull(23) Then pIncome.ParentID = reader.GetInt32(23) Else pIncome.ParentID = 0
                    If Not reader.IsDBNull(24) Then pIncome.PaymentRef = reader.GetString(24) Else pIncome.PaymentRef = " "
                    If Not reader.IsDBNull(25) Then pIncome.Flag = CChar(reader.GetString(25)) Else pIncome.Flag = Nothing
                    ' Null currency and country columns fall back to the defaults loaded by
                    ' LoadDefaultISOCodes. A null bank account falls back to
                    ' gDefaultBankAccountID.
                    If Not reader.IsDBNull(26) Then pIncome.ISOCurrencyCode = reader.GetString(26) Else pIncome.ISOCurrencyCode = gDefault_ISOCurrencyCode
                    If Not reader.IsDBNull(34) Then pIncome.BranchID = reader.GetInt32(34) Else pIncome.BranchID = 0
                    If Not reader.IsDBNull(35) Then pIncome.TypeOfEntry = reader.GetString(35) Else pIncome.TypeOfEntry = " "

                    If Not reader.IsDBNull(36) Then pIncome.RecordSource = reader.GetString(36) Else pIncome.RecordSource = ""
                    If Not reader.IsDBNull(37) Then pIncome.PropertyID = reader.GetInt32(37) Else pIncome.PropertyID = 0

                    If Not reader.IsDBNull(39) Then pIncome.ParentPropertyID = reader.GetInt32(39) Else pIncome.ParentPropertyID = 0
                    If Not reader.IsDBNull(41) Then pIncome.ISOCountryCode = reader.GetString(41) Else pIncome.ISOCountryCode = gDefault_ISOCountryCode
                    If Not reader.IsDBNull(43) Then pIncome.StaffID = reader.GetString(43) Else pIncome.StaffID = ""

                    If Not reader.IsDBNull(44) Then pIncome.StaffName = reader.GetString(44) Else pIncome.StaffName = ""
                    If Not reader.IsDBNull(45) Then pIncome.Ref1 = reader.GetString(45) Else pIncome.Ref1 = ""
                    If Not reader.IsDBNull(46) Then pIncome.Ref2 = reader.GetString(46) Else pIncome.Ref2 = ""
                    If Not reader.IsDBNull(47) Then pIncome.BankAccountID = reader.GetInt32(47) Else pIncome.BankAccountID = gDefaultBankAccountID
                    If Not reader.IsDBNull(48) Then pIncome.InvoiceFileName = reader.GetString(48) Else pIncome.InvoiceFileName = ""

                    'Add it
                    If pTypeOfExpenseEntries = Nothing OrElse pTypeOfExpenseEntries = "All" OrElse pTypeOfExpenseEntries = "Cash" And pIncome.PaymentMethod = ("C - Cash").Substring(0, 1) OrElse pTypeOfExpenseEntries = "NonCash" And pIncome.PaymentMethod <> ("C - Cash").Substring(0, 1) Then
                        pEntries.Add(pIncome)
                    End If
                End While
                pNextResult = reader.NextResult
            End While

            'close
            reader.Close() : reader = Nothing
        Catch ex As Exception
            UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            pConn.Close()
            pConn.Dispose() : pConn = Nothing
            pCmd.Dispose() : pCmd = Nothing
        End Try
        ' The list is returned even after an exception, so callers may get an empty or partly
        ' filled list rather than an error.
        Return pEntries

    End Function 'GetFinancialSummaryEntries

End Module
