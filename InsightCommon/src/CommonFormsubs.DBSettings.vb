' Loads the application-wide settings from the database into the module's global variables, and
' reports with a Boolean whether startup may go on. readDBSettings opens a connection from gConn,
' runs the uspGetSettings stored procedure and reads one row per setting. Each row's name picks a
' Select Case branch, and that branch copies, parses or decrypts one of the row's value columns
' into a matching g-prefixed global. Paths can have their drive letter replaced, and some folders
' are created on the way. When the read fails, the method either rethrows in batch mode or reports
' the error and returns False, and the connection is always released in Finally.
Imports System.Data.SqlClient
Imports System.IO
Imports NorteVo.DBUtils
Imports DevExpress.XtraEditors
Imports System.Windows.Forms
Imports System.Environment
Imports NorteVo

Partial Public Module CommonFormsubs

    ''' <summary>
    ''' Returns True once every row has been read and the staff-path fallback has run. Returns False
    ''' when an exception is caught in interactive mode, or when the user answers No after the
    ''' current Insight folder could not be created. When BatchMode is True, exceptions are rethrown
    ''' to the caller and the folder prompt is skipped. pOverrideInsightDriveLetter, when not empty,
    ''' is put in front of everything after the first character of each drive-letter path. gTrnMode
    ''' is set from pTrainingMode only on the True path, so a failed load leaves it unchanged.
    ''' </summary>
    Public Function readDBSettings(pTrainingMode As Boolean, BatchMode As Boolean, pOverrideInsightDriveLetter As String) As Boolean

        ' The command is declared outside the Try so that the Finally block can dispose it whether
        ' reading succeeded, failed or returned early.
        Dim tsql As SqlCommand
        ' The connection is owned by this method alone. It is opened inside the Try and is always
        ' closed and disposed in Finally, including on the early Return False from the folder
        ' prompt.
        Dim conn As New SqlConnection(gConn)

        tsql = conn.CreateCommand
        'Get current settings from the dbase:
        tsql.CommandText = "uspGetSettings"
        ' The procedure is called with no parameters and is expected to return every setting row
        ' at once, with the columns in the fixed order that the GetString, GetInt32 and GetValue
        ' calls below rely on.
        tsql.CommandType = CommandType.StoredProcedure
        ' These locals are reused for every row. Each iteration of the loop reassigns all six of
        ' them before the Select Case, so a value from an earlier row never carries over into a
        ' later one.
        Dim strSetting As String
        Dim strSecondaryValue As String
        Dim strStringValue As String
        Dim intIntValue As Integer
        Dim decDecValue As Decimal
        ' Despite its name, this holds column 1, the main text value for every kind of setting:
        ' booleans stored as text, formats, encrypted credentials and paths alike.
        Dim strDirectoryFromDB As String
        Try
            ' Opening inside the Try routes a connection failure to the same Catch as a failure
            ' while reading, so the batch rethrow and the interactive error report both apply to
            ' it.
            conn.Open()
            Dim rs As SqlDataReader = tsql.ExecuteReader
            ' Each row supplies one setting. If the same name comes back twice, the later row
            ' overwrites the global set by the earlier one. A Return False part-way through stops
            ' the loop, so rows after that point are never applied.
            While rs.Read
                ' Every DBNull column is turned into an empty string or a zero. Because of this,
                ' the ToUpper and Length calls below never see Nothing, and a null boolean setting
                ' reads as False.
                If Not rs.IsDBNull(0) Then strSetting = rs.GetString(0) Else strSetting = ""
                If Not rs.IsDBNull(1) Then strDirectoryFromDB = rs.GetString(1) Else strDirectoryFromDB = ""
                If Not rs.IsDBNull(2) Then strSecondaryValue = rs.GetString(2) Else strSecondaryValue = ""
                ' Column 3 holds the integer value. Only the integer settings (port, week start
                ' day, durations, day counts, precision and so on) read it, and a null there
                ' becomes 0.
                If Not rs.IsDBNull(3) Then intIntValue = rs.GetInt32(3) Else intIntValue = 0
                ' Column 4 is read with GetValue and then converted to Decimal on assignment. Only
                ' the holiday-calculation, cash-float and standard-width settings use it.
                If Not rs.IsDBNull(4) Then decDecValue = rs.GetValue(4) Else decDecValue = 0.0
                ' Column 5 is a second text value. Among the cases below, only SMSToken takes its
                ' value from this column.
                If Not rs.IsDBNull(5) Then strStringValue = rs.GetString(5) Else strStringValue = ""

                ' A name that matches no Case falls through silently, because there is no Case
                ' Else. Unknown or misspelt setting rows therefore change nothing.
                Select Case strSetting
                    Case "AutoEmailGeneratedDocuments"
                        ' Boolean settings use the same test throughout: only the text TRUE, in
                        ' any letter case, gives True. Values such as "Yes", "1" or an empty or
                        ' null column all give False.
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gAutoEmailGeneratedDocuments = True
                        Else
                            gAutoEmailGeneratedDocuments = False
                        End If
                    Case "BankStatementImportFormat"
                        ' Format settings are stored exactly as read, with no trimming or
                        ' validation. An empty column gives an empty string.
                        gBankStatementImportFormat = strDirectoryFromDB
                    Case "PayrollImportFormat"
                        gPayrollImportFormat = strDirectoryFromDB
                    Case "BCCGeneralEmailAddress"
                        ' Credential and address settings are stored encrypted and are decrypted
                        ' with NorteVo.TDES.DecryptString only when the column is not empty. An
                        ' empty column sets the global to "" without calling the decryptor. Any
                        ' exception raised while decrypting ends the whole load in the outer
                        ' Catch.
                        If strDirectoryFromDB.Length > 0 Then gBCCGeneralEmailAddress = NorteVo.TDES.DecryptString(strDirectoryFromDB) Else gBCCGeneralEmailAddress = ""
                    Case "BCCHREmailAddress"
                        If strDirectoryFromDB.Length > 0 Then gBCCHREmailAddress = NorteVo.TDES.DecryptString(strDirectoryFromDB) Else gBCCHREmailAddress = ""
                    Case "BCCAccountsEmailAddress"
                        If strDirectoryFromDB.Length > 0 Then gBCCAccountsEmailAddress = NorteVo.TDES.DecryptString(strDirectoryFromDB) Else gBCCAccountsEmailAddress = ""
                    Case "CreatePDFDocs"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gCreatePDFDocs = True
                        Else
                            gCreatePDFDocs = False
                        End If
                    Case "CompanyName"
                        gCompanyName = strDirectoryFromDB
                    Case "EmailPassword"
                        If strDirectoryFromDB.Length > 0 Then gEmailPassword = NorteVo.TDES.DecryptString(strDirectoryFromDB) Else gEmailPassword = ""
                    Case "EmailUserName"
                        If strDirectoryFromDB.Length > 0 Then gEmailUserName = NorteVo.TDES.DecryptString(strDirectoryFromDB) Else gEmailUserName = ""
                    Case "FromGeneralEmailAddress"
                        If strDirectoryFromDB.Length > 0 Then gFromGeneralEmailAddress = NorteVo.TDES.DecryptString(strDirectoryFromDB) Else gFromGeneralEmailAddress = ""
                    Case "FromHREmailAddress"
                        If strDirectoryFromDB.Length > 0 Then gFromHREmailAddress = NorteVo.TDES.DecryptString(strDirectoryFromDB) Else gFromHREmailAddress = ""
                    Case "FromAccountsEmailAddress"
                        If strDirectoryFromDB.Length > 0 Then gFromAccountsEmailAddress = NorteVo.TDES.DecryptString(strDirectoryFromDB) Else gFromAccountsEmailAddress = ""
                    ' Column 2 names the EPOS system, and it is trimmed only when till import is
                    ' on. Turning the import off sets the system to Nothing rather than "", so
                    ' code that reads it must allow for Nothing.
                    Case "ImportTillData"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gImportTillData = True
                            gImportEPOSSystem = strSecondaryValue.Trim
                        Else
                            gImportTillData = False
                            gImportEPOSSystem = Nothing
                        End If
                    Case "MultiThread"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gMultiThread = True
                        Else
                            gMultiThread = False
                        End If
                    ' The drive rewrite keeps everything from the second character onward and puts
                    ' the override in front. For example, "D:\Insight\Templates" with override "X"
                    ' becomes "X:\Insight\Templates". The override is joined as given, so it
                    ' should be a single letter without a colon. A path whose second character is
                    ' not a colon, such as a UNC path, is left untouched.
                    Case "PathLetterTemplates"
                        gTemplatesPath = strDirectoryFromDB
                        If Not String.IsNullOrEmpty(pOverrideInsightDriveLetter) Then
                            ' Substring(1, 1) needs a value at least two characters long. When an
                            ' override is supplied, an empty or one-character path makes this
                            ' throw, and the load ends in the outer Catch.
                            If gTemplatesPath.Substring(1, 1) = ":" Then
                                gTemplatesPath = pOverrideInsightDriveLetter & gTemplatesPath.Substring(1)
                            End If
                        End If
                    Case "PathMail"
                        gInsightMailPath = strDirectoryFromDB
                        If Not String.IsNullOrEmpty(pOverrideInsightDriveLetter) Then
                            If gInsightMailPath.Substring(1, 1) = ":" Then
                                gInsightMailPath = pOverrideInsightDriveLetter & gInsightMailPath.Substring(1)
                            End If
                        End If
                    ' The path is rewritten first, so the folder check below tests the overridden
                    ' location and not the stored one.
                    Case "PathCurrent"
                        gInsightPathCurrent = strDirectoryFromDB
                        If Not String.IsNullOrEmpty(pOverrideInsightDriveLetter) Then
                            If gInsightPathCurrent.Substring(1, 1) = ":" Then
                                gInsightPathCurrent = pOverrideInsightDriveLetter & gInsightPathCurrent.Substring(1)
                            End If
                        End If
                        ' In batch mode no dialog can be shown, so the folder is neither checked
                        ' nor created here.
                        If Not BatchMode Then
                            Dim dirFolder As DirectoryInfo = New DirectoryInfo(gInsightPathCurrent)
                            ' An existing folder is left alone. Creation is attempted only when
                            ' the folder is missing, and a failure to create it is what triggers
                            ' the prompt.
                            If Not dirFolder.Exists Then
                                Try
                                    dirFolder.Create()
                                Catch ex As Exception
                                    ' Answering Yes carries on reading the remaining settings with
                                    ' the path unreachable. Answering No returns False straight
                                    ' away, which skips the staff-path fallback and the setting of
                                    ' gTrnMode, though Finally still closes the connection.
                                    If XtraMessageBox.Show("Unable to access " & gInsightPathCurrent & NewLine & "Please check network Drives and try again" & NewLine & "Do you want to continue without access to the Insight Folders?", "Unable to Access Insight Folders", MessageBoxButtons.YesNo, MessageBoxIcon.Question) = DialogResult.No Then
                                        Return False
                                    End If
                                End Try
                            End If
                        End If
                    ' If this row is missing, or its value is empty, the fallback after the loop
                    ' copies both general paths into the staff paths.
                    Case "StaffPathCurrent"
                        gInsightStaffPathCurrent = strDirectoryFromDB
                        If Not String.IsNullOrEmpty(pOverrideInsightDriveLetter) Then
                            If gInsightStaffPathCurrent.Substring(1, 1) = ":" Then
                                gInsightStaffPathCurrent = pOverrideInsightDriveLetter & gInsightStaffPathCurrent.Substring(1)
                            End If
                        End If
                    Case "PathArchived"
                        gInsightPathArchived = strDirectoryFromDB
                        If Not String.IsNullOrEmpty(pOverrideInsightDriveLetter) Then
                            If gInsightPathArchived.Substring(1, 1) = ":" Then
                                gInsightPathArchived = pOverrideInsightDriveLetter & gInsightPathArchived.Substring(1)
                            End If
                        End If
                    Case "StaffPathArchived"
                        gInsightStaffPathArchived = strDirectoryFromDB
                        If Not String.IsNullOrEmpty(pOverrideInsightDriveLetter) Then
                            If gInsightStaffPathArchived.Substring(1, 1) = ":" Then
                                gInsightStaffPathArchived = pOverrideInsightDriveLetter & gInsightStaffPathArchived.Substring(1)
                            End If
                        End If
                    Case "PathReceipts"
                        gInsightPathReceipts = strDirectoryFromDB
                        If Not String.IsNullOrEmpty(pOverrideInsightDriveLetter) Then
                            If gInsightPathReceipts.Substring(1, 1) = ":" Then
                                gInsightPathReceipts = pOverrideInsightDriveLetter & gInsightPathReceipts.Substring(1)
                            End If
                        End If
                    ' Unlike PathCurrent, the system folder is created whether or not the method
                    ' is in batch mode, and a failure to create it is ignored. The method then
                    ' goes on with gInsightSystemPath pointing at a folder that may not exist.
                    Case "PathSystem"
                        gInsightSystemPath = strDirectoryFromDB
                        If Not String.IsNullOrEmpty(pOverrideInsightDriveLetter) Then
                            If gInsightSystemPath.Substring(1, 1) = ":" Then
                                gInsightSystemPath = pOverrideInsightDriveLetter & gInsightSystemPath.Substring(1)
                            End If
                        End If
                        Dim dirFolder As DirectoryInfo = New DirectoryInfo(gInsightSystemPath)
                        If Not dirFolder.Exists Then
                            Try
                                dirFolder.Create()
                            Catch ex As Exception

                            End Try
                        End If
                    Case "PathCompanyDocuments"
                        gInsightPathCompanyDocuments = strDirectoryFromDB
                        ' Comparing a String with <> Nothing in VB treats Nothing as "", so this
                        ' guard also skips an empty path. The Substring check therefore cannot
                        ' fail on an empty value here, as it can for the other path settings.
                        If gInsightPathCompanyDocuments <> Nothing AndAlso Not String.IsNullOrEmpty(pOverrideInsightDriveLetter) Then
                            If gInsightPathCompanyDocuments.Substring(1, 1) = ":" Then
                                gInsightPathCompanyDocuments = pOverrideInsightDriveLetter & gInsightPathCompanyDocuments.Substring(1)
                            End If
                        End If
                    Case "PLReportFormat"
                        gPLReportFormat = strDirectoryFromDB
                    Case "ReminderFrequencyMinutes"
                        ' IsNumeric screens the text before CInt converts it. For example, "15"
                        ' gives 15 and "abc" gives 0. A decimal such as "7.6" is rounded by CInt
                        ' to 8, and a number too large for Integer makes CInt throw into the outer
                        ' Catch.
                        If IsNumeric(strDirectoryFromDB) Then gReminderFrequencyMinutes = CInt(strDirectoryFromDB) Else gReminderFrequencyMinutes = 0
                    Case "SMSProvider"
                        ' An empty provider is stored as the literal "None" rather than as an
                        ' empty string.
                        If strDirectoryFromDB.Length > 0 Then gSMSProvider = strDirectoryFromDB Else gSMSProvider = "None"
                    Case "SMSPassword"
                        If strDirectoryFromDB.Length > 0 Then gSMSPassword = NorteVo.TDES.DecryptString(strDirectoryFromDB) Else gSMSPassword = ""
                    Case "SMSAPIID"
                        If strDirectoryFromDB.Length > 0 Then gSMSAPIID = NorteVo.TDES.DecryptString(strDirectoryFromDB) Else gSMSAPIID = ""
                    Case "SMSToken"
                        ' The token comes from column 5 and is stored as plain text without
                        ' decryption, unlike the other SMS credentials.
                        If strStringValue.Length > 0 Then gSMSToken = strStringValue Else gSMSToken = ""
                    Case "SMSUserName"
                        If strDirectoryFromDB.Length > 0 Then gSMSUserName = NorteVo.TDES.DecryptString(strDirectoryFromDB) Else gSMSUserName = ""
                    Case "SMSOriginator"
                        ' The originator is stored as plain text, while the SMS user name,
                        ' password and API ID next to it are decrypted.
                        If strDirectoryFromDB.Length > 0 Then gSMSOriginator = strDirectoryFromDB Else gSMSOriginator = ""
                    Case "SerialNumber"
                        gSerialNumber = strDirectoryFromDB
                    Case "ShowWordPrintDialog"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gShowWordPrintDialog = True
                        Else
                            gShowWordPrintDialog = False
                        End If
                    Case "SMTPServer"
                        If strDirectoryFromDB.Length > 0 Then gSMTPServer = NorteVo.TDES.DecryptString(strDirectoryFromDB) Else gSMTPServer = ""
                    Case "SMTPServerPort"
                        ' The port comes from the integer column, so a row that left that column
                        ' null gives port 0.
                        gSMTPServerPort = intIntValue
                    Case "SMTPServerUseSSL"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gSMTPServerUseSSL = True
                        Else
                            gSMTPServerUseSSL = False
                        End If
                    Case "SMTPLoggingEnabled"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gSMTPLoggingEnabled = True
                        Else
                            gSMTPLoggingEnabled = False
                        End If
                    Case "SpellCheck"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gSpellCheck = True
                        Else
                            gSpellCheck = False
                        End If
                    Case "UseAddressingService"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gUseAddressingService = True
                        Else
                            gUseAddressingService = False
                        End If
                    Case "UseVehicleLookupService"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gUseVehicleLookupService = True
                        Else
                            gUseVehicleLookupService = False
                        End If
                    Case "SystemType"
                        gSystemType = strDirectoryFromDB
                    Case "UseExtendedSkins"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gUseExtendedSkins = True
                        Else
                            gUseExtendedSkins = False
                        End If
                    Case "UserName"
                        gUserName = strDirectoryFromDB
                    Case "ViewInWord"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gViewInWord = True
                        Else
                            gViewInWord = False
                        End If
                    Case "WeekStartDay"
                        ' The integer is stored as-is with no range check. What a given number
                        ' means is left to the code that reads gWeekStartDay.
                        gWeekStartDay = intIntValue
                    Case "YearsOfDataToDisplay"
                        gYearsOfDataToDisplay = intIntValue
                    Case "EnableSpecialAdjustments"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableSpecialAdjustments = True
                        Else
                            gEnableSpecialAdjustments = False
                        End If
                    Case "EnableDepartmentAnalysis"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableDepartmentAnalysis = True
                        Else
                            gEnableDepartmentAnalysis = False
                        End If
                    Case "UsePaymentDateInFinancialSummary"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gUsePaymentDateInFinancialSummary = True
                        Else
                            gUsePaymentDateInFinancialSummary = False
                        End If
                    Case "EnableTaskManagement"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableTaskManagement = True
                        Else
                            gEnableTaskManagement = False
                        End If
                    Case "DefaultClientTypeOrg"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gDefaultClientTypeOrg = True
                        Else
                            gDefaultClientTypeOrg = False
                        End If
                    Case "ProductPriceFormat"
                        gProductPriceFormat = strDirectoryFromDB
                    Case "ProductQuantityFormat"
                        gProductQuantityFormat = strDirectoryFromDB
                    Case "QuotationAppDuration"
                        gQuotationAppDuration = intIntValue
                    Case "JobAppDuration"
                        gJobAppDuration = intIntValue
                    Case "EnableJobContracts"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableJobContracts = True
                        Else
                            gEnableJobContracts = False
                        End If
                    Case "EnableCustomerService"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableCustomerService = True
                        Else
                            gEnableCustomerService = False
                        End If
                    Case "EnablePurchaseOrders"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnablePurchaseOrders = True
                        Else
                            gEnablePurchaseOrders = False
                        End If
                    Case "EnableBatchInvoices"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableBatchInvoices = True
                        Else
                            gEnableBatchInvoices = False
                        End If
                    Case "EnableEquipmentBookings"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableEquipmentBookings = True
                        Else
                            gEnableEquipmentBookings = False
                        End If
                    Case "EnableDeliveryAddresses"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableDeliveryAddresses = True
                        Else
                            gEnableDeliveryAddresses = False
                        End If
                    Case "DeliveryAddressLabel"
                        gDeliveryAddressLabel = strDirectoryFromDB
                    Case "EnableMeasurements"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableMeasurements = True
                        Else
                            gEnableMeasurements = False
                        End If
                    Case "EnableLinkedProducts"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableLinkedProducts = True
                        Else
                            gEnableLinkedProducts = False
                        End If
                    Case "SavingsLineFormat"
                        gSavingsLineFormat = strDirectoryFromDB
                    Case "UseLongProductDescription"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gUseLongProductDescription = True
                        Else
                            gUseLongProductDescription = False
                        End If
                    Case "TrackClientProducts"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gTrackClientProducts = True
                        Else
                            gTrackClientProducts = False
                        End If
                    Case "DefaultFavouriteProductsTab"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gDefaultFavouriteProductsTab = True
                        Else
                            gDefaultFavouriteProductsTab = False
                        End If
                    Case "EnableMonthlySalesRecon"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableMonthlySalesRecon = True
                        Else
                            gEnableMonthlySalesRecon = False
                        End If
                    Case "EnableJobBookings"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableJobBookings = True
                        Else
                            gEnableJobBookings = False
                        End If
                    Case "DefaultToTodaysInvoiceDate"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gDefaultToTodaysInvoiceDate = True
                        Else
                            gDefaultToTodaysInvoiceDate = False
                        End If
                    Case "UseMonthNameRefForJobs"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gUseMonthNameRefForJobs = True
                        Else
                            gUseMonthNameRefForJobs = False
                        End If
                    Case "MultipleSectionJobs"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gMultipleSectionJobs = True
                        Else
                            gMultipleSectionJobs = False
                        End If
                    Case "DashboardAwaitingInvoiceLink"
                        ' Because <> Nothing also treats "" as Nothing, an empty or null column
                        ' leaves the global with whatever value it already had, instead of
                        ' clearing it.
                        If strDirectoryFromDB <> Nothing Then
                            gDashboardAwaitingInvoiceLink = strDirectoryFromDB
                        End If
                    Case "PopUpOSBalanceInfo"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gPopUpOSBalanceInfo = True
                        Else
                            gPopUpOSBalanceInfo = False
                        End If
                    Case "FinancialSummaryDateRange"
                        If strDirectoryFromDB <> Nothing Then
                            gFinancialSummaryDateRange = strDirectoryFromDB
                        End If
                    ' The value is expected to be at least four characters in day-then-month form,
                    ' DDMM. For example, "0104" gives day 1 and month 4.
                    Case "HolidayYearStart"
                        If strDirectoryFromDB <> Nothing Then
                            Try
                                ' A value shorter than four characters, a non-numeric part, or an
                                ' impossible date such as day 31 in month 2 throws inside this
                                ' inner Try. The exception is swallowed, so gHolidayYearStart
                                ' keeps whatever value it held before.
                                Dim intDay As Integer = CInt(strDirectoryFromDB.Substring(0, 2))
                                Dim intMonth As Integer = CInt(strDirectoryFromDB.Substring(2, 2))
                                ' The start date is first placed in the current year and then
                                ' moved back a year if it is still to come. For example, "0104"
                                ' read on 15 February gives 1 April of the previous year, while
                                ' read on 10 June it gives 1 April of this year.
                                gHolidayYearStart = New Date(Now.Year, intMonth, intDay)
                                If gHolidayYearStart > Now Then
                                    gHolidayYearStart = gHolidayYearStart.AddYears(-1)
                                End If
                            Catch ex As Exception
                                'do nothing
                            End Try
                        End If
                    Case "JobUnitPricesAreGross"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gJobUnitPricesAreGross = True
                        Else
                            gJobUnitPricesAreGross = False
                        End If
                    Case "CostsUnitPricesAreGross"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gCostsUnitPricesAreGross = True
                        Else
                            gCostsUnitPricesAreGross = False
                        End If
                    Case "OnAddJobOpenPersonFormForAddedRecord"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gOnAddJobOpenPersonFormForAddedRecord = True
                        Else
                            gOnAddJobOpenPersonFormForAddedRecord = False
                        End If
                    Case "DisplayProductsOnJobForms"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gDisplayProductsOnJobForms = True
                        Else
                            gDisplayProductsOnJobForms = False
                        End If
                    Case "TimesheetReportingDays"
                        gTimesheetReportingDays = intIntValue
                    Case "PercentForHolidayCalcs"
                        ' Column 4 supplies the decimal values for the holiday-calculation
                        ' settings. A null there becomes 0.
                        gPercentForHolidayCalcs = decDecValue
                    Case "WeeksForHolidayCalcs"
                        gWeeksForHolidayCalcs = decDecValue
                    Case "EnableJobInvoices"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableJobInvoices = True
                        Else
                            gEnableJobInvoices = False
                        End If
                    Case "EnableDailySummarySheet"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableDailySummarySheet = True
                        Else
                            gEnableDailySummarySheet = False
                        End If
                    Case "EnableDeliverySchedule"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableDeliverySchedule = True
                        Else
                            gEnableDeliverySchedule = False
                        End If
                    Case "EnableBalanceSheet"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableBalanceSheet = True
                        Else
                            gEnableBalanceSheet = False
                        End If
                    Case "EnableCleaningStaffRotaAndTimesheets"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableCleaningStaffRotaAndTimesheets = True
                        Else
                            gEnableCleaningStaffRotaAndTimesheets = False
                        End If
                    Case "DefaultCashFloat"
                        ' The cash float is taken from the decimal column, so a null value gives a
                        ' float of 0.
                        gDefaultCashFloat = decDecValue
                    Case "EnablePharmacyFunctions"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnablePharmacyFunctions = True
                        Else
                            gEnablePharmacyFunctions = False
                        End If
                    Case "UseOriginalCashAccCalc"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gUseOriginalCashAccCalc = True
                        Else
                            gUseOriginalCashAccCalc = False
                        End If
                    Case "VehicleLookupType"
                        If strDirectoryFromDB.Length > 0 Then
                            gVehicleLookupType = strDirectoryFromDB
                        Else
                            ' An empty lookup type becomes Nothing rather than "", in line with
                            ' how the EPOS system name and the notification lists are cleared.
                            gVehicleLookupType = Nothing
                        End If
                    Case "ImportBankTransactionCreditEntries"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gImportBankTransactionCreditEntries = True
                        Else
                            gImportBankTransactionCreditEntries = False
                        End If
                    Case "ClientDBLinkOnHomeMenu"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gClientDBLinkOnHomeMenu = True
                        Else
                            gClientDBLinkOnHomeMenu = False
                        End If
                    Case "DefaultStdWidth"
                        ' The standard width is read from the decimal column like the other
                        ' decimal settings, and a null gives 0.
                        gDefaultStdWidth = decDecValue
                    Case "SearchByNameNotAddress"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gSearchByNameNotAddress = True
                        Else
                            gSearchByNameNotAddress = False
                        End If
                    Case "DefaultNewProductVATRateType"
                        ' The VAT rate type is stored as the raw integer from column 3, with no
                        ' check that it matches a known type.
                        gDefaultNewProductVATRateType = intIntValue
                    Case "WarnReprintInvoice"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gWarnReprintInvoice = True
                        Else
                            gWarnReprintInvoice = False
                        End If
                    Case "DefaultRouteStart"
                        gDefaultRouteStart = strDirectoryFromDB
                    Case "UseAccountPaymentsReceived"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gUseAccountPaymentsReceived = True
                        Else
                            gUseAccountPaymentsReceived = False
                        End If
                    Case "EmployeePortalURL"
                        If strDirectoryFromDB <> Nothing Then
                            gEmployeePortalURL = strDirectoryFromDB
                        End If
                    Case "ClientPortalURL"
                        If strDirectoryFromDB <> Nothing Then
                            gClientPortalURL = strDirectoryFromDB
                        End If
                    Case "DeleteCompletedTaskOvernight"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gDeleteCompletedTaskOvernight = True
                        Else
                            gDeleteCompletedTaskOvernight = False
                        End If
                    Case "IncludeTimeInCaseNotes"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gIncludeTimeInCaseNotes = True
                        Else
                            gIncludeTimeInCaseNotes = False
                        End If
                    Case "EnableProducts"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableProducts = True
                        Else
                            gEnableProducts = False
                        End If
                    Case "EnableVehicleManagement"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableVehicleManagement = True
                        Else
                            gEnableVehicleManagement = False
                        End If
                    Case "EnableEquipmentManagement"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableEquipmentManagement = True
                        Else
                            gEnableEquipmentManagement = False
                        End If
                    Case "EnableStaffManagement"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableStaffManagement = True
                        Else
                            gEnableStaffManagement = False
                        End If
                    Case "EnableQuicksale"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableQuickSale = True
                        Else
                            gEnableQuickSale = False
                        End If
                    Case "EnablePropertyManagement"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnablePropertyManagement = True
                        Else
                            gEnablePropertyManagement = False
                        End If
                    Case "CreateInvoiceDueTasks"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gCreateInvoiceDueTasks = True
                        Else
                            gCreateInvoiceDueTasks = False
                        End If
                    Case "CreateInspectionDueTasks"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gCreateInspectionDueTasks = True
                        Else
                            gCreateInspectionDueTasks = False
                        End If
                    Case "UserIDForBatch"
                        ' Trimming removes stray spaces around the stored ID before batch code
                        ' uses it.
                        gUserIDForBatch = strDirectoryFromDB.Trim
                    Case "CreateInvoicesForRentDue"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gCreateInvoicesForRentDue = True
                        Else
                            gCreateInvoicesForRentDue = False
                        End If
                    Case "SoonTasksDays"
                        gSoonTasksDays = intIntValue
                    Case "IncludeCashIncomePaymentsOnSalesSummary"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gIncludeCashIncomePaymentsOnSalesSummary = True
                        Else
                            gIncludeCashIncomePaymentsOnSalesSummary = False
                        End If
                    Case "ShowBankedDate"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gShowBankedDate = True
                        Else
                            gShowBankedDate = False
                        End If
                    Case "UseUNCForBatch"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gUseUNCForBatch = True
                        Else
                            gUseUNCForBatch = False
                        End If
                    Case "NotificationsHREmailAddressList"
                        ' The notification address lists are stored as plain text, not decrypted
                        ' like the single BCC and From addresses. An empty list becomes Nothing.
                        If strDirectoryFromDB.Length > 0 Then gNotificationsHREmailAddressList = strDirectoryFromDB Else gNotificationsHREmailAddressList = Nothing
                    Case "NotificationsAccountsEmailAddressList"
                        If strDirectoryFromDB.Length > 0 Then gNotificationsAccountsEmailAddressList = strDirectoryFromDB Else gNotificationsAccountsEmailAddressList = Nothing
                    Case "NotificationsGeneralEmailAddressList"
                        If strDirectoryFromDB.Length > 0 Then gNotificationsGeneralEmailAddressList = strDirectoryFromDB Else gNotificationsGeneralEmailAddressList = Nothing
                    Case "ShowProductsOnExpenseEntry"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gShowProductsOnExpenseEntry = True
                        Else
                            gShowProductsOnExpenseEntry = False
                        End If
                    Case "ShopFloorModeShowVehicleDetails"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gShopFloorModeShowVehicleDetails = True
                        Else
                            gShopFloorModeShowVehicleDetails = False
                        End If
                    Case "BarcodeControlSequence"
                        ' A value of 13 or more characters is split on commas, and its first six
                        ' parts are parsed in order. For example, "13,2,0,0,3,12" is exactly 13
                        ' characters and gives key length 13, start keys 2, 0 and 0, end key 3 and
                        ' minimum length 12. Fewer than six parts, or a part that is not a number,
                        ' throws into the outer Catch.
                        If strDirectoryFromDB.Length >= 13 Then
                            Dim arrValues(6) As String
                            Dim arrSplitValues() As String = strDirectoryFromDB.Split(",")
                            gBarcodeSequenceKeyLength = CInt(arrSplitValues(0))
                            gBarcodeStartSequenceKey1 = CInt(arrSplitValues(1))
                            gBarcodeStartSequenceKey2 = CInt(arrSplitValues(2))
                            gBarcodeStartSequenceKey3 = CInt(arrSplitValues(3))
                            gBarcodeEndSequenceKey = CInt(arrSplitValues(4))
                            gBarCodeMinLength = CInt(arrSplitValues(5))
                        Else
                            ' A shorter value sets the key length to -1 and leaves the other five
                            ' barcode globals untouched.
                            gBarcodeSequenceKeyLength = -1
                        End If
                    Case "ReUseVehicleDetailsForClient"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gReUseVehicleDetailsForClient = True
                        Else
                            gReUseVehicleDetailsForClient = False
                        End If
                    Case "WeeklySummaryShowSalesDiff"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gWeeklySummaryShowSalesDiff = True
                        Else
                            gWeeklySummaryShowSalesDiff = False
                        End If
                    Case "EnableVATReturns"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gEnableVATReturns = True
                        Else
                            gEnableVATReturns = False
                        End If
                    Case "ImportDateDaysVariance"
                        ' The allowed variance in days is read from the integer column, so a null
                        ' there gives 0.
                        gImportDateDaysVariance = intIntValue
                    Case "DefaultSMSOptIn"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gDefaultSMSOptIn = True
                        Else
                            gDefaultSMSOptIn = False
                        End If
                    Case "BankStatementImportAutoCreateEntries"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gBankStatementImportAutoCreateEntries = True
                        Else
                            gBankStatementImportAutoCreateEntries = False
                        End If
                    Case "VATPrecision"
                        ' The VAT precision is stored as-is from the integer column, with no
                        ' bounds check.
                        gVATPrecision = intIntValue
                    Case "OpenFoldersInExplorer"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gOpenFoldersInExplorer = True
                        Else
                            gOpenFoldersInExplorer = False
                        End If
                    Case "ImportScannedReceipts"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gImportScannedReceipts = True
                        Else
                            gImportScannedReceipts = False
                        End If
                    Case "AutoImportEPOSData"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gAutoImportEPOSData = True
                        Else
                            gAutoImportEPOSData = False
                        End If
                    Case "FitterMandatory"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gFitterMandatory = True
                        Else
                            gFitterMandatory = False
                        End If
                    Case "DefaultQuotationValidDays"
                        ' The quotation validity in days comes from the integer column, so a null
                        ' there gives 0 days.
                        gDefaultQuotationValidDays = intIntValue
                    Case "OnlyAdminCanDeleteJob"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gOnlyAdminCanDeleteJob = True
                        Else
                            gOnlyAdminCanDeleteJob = False
                        End If
                    Case "CreateLinkedExpensesForPurchasesOrders"
                        If strDirectoryFromDB.ToUpper = "TRUE" Then
                            gCreateLinkedExpensesForPurchasesOrders = True
                        Else
                            gCreateLinkedExpensesForPurchasesOrders = False
                        End If
                    Case "DefaultRecentJobsDays"
                        ' The number of recent-job days is likewise read from the integer column,
                        ' and a null gives 0.
                        gDefaultRecentJobsDays = intIntValue
                End Select
            End While
            ' The reader is closed only on this success path. When an exception occurs, closing
            ' the connection in Finally is what releases it.
            rs.Close()
            rs = Nothing
            ' This runs only after every row has been read, so it always sees the final values of
            ' the current and archived paths, including any drive-letter rewrite. Both staff paths
            ' are replaced together, and only when the staff current path is empty or was never
            ' set.
            If String.IsNullOrEmpty(gInsightStaffPathCurrent) Then
                gInsightStaffPathCurrent = gInsightPathCurrent
                gInsightStaffPathArchived = gInsightPathArchived
            End If
        Catch ex As Exception
            ' These encrypted values are decrypted only at the moment the error handler is called.
            ' They are kept separate from the database settings, so an error can still be reported
            ' when reading the settings fails.
            Dim strErrorMailPassword As String = "os+QKpeZTkeK+yU7e1AdYLU09iv/IZMA"
            Dim strErrorMailServer As String = "uHbDlIHWp83txiAFrOc4PsT5m3pCH/nM"
            Dim strErrorMailUser As String = "HViczNqyYOljYRRIICJOjE6U1IZnYOXYsDCebcDtii0="
            Dim intErrorMailPort As Integer = 465
            Dim blnErrorMailUseSSL As Boolean = True
            ' A bare Throw rethrows the caught exception with its original stack trace. Finally
            ' still runs, closing the connection before the exception reaches the batch caller.
            If BatchMode Then
                Throw
            End If
            ' The error handler receives the exception together with user, application and version
            ' details, and the error-mail connection details decrypted above. gCompanyName is
            ' whatever value it had at the moment of failure, which may be empty if the
            ' CompanyName row had not yet been read.
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, NorteVo.TDES.DecryptString(strErrorMailServer), intErrorMailPort, blnErrorMailUseSSL, NorteVo.TDES.DecryptString(strErrorMailUser), NorteVo.TDES.DecryptString(strErrorMailPassword))
            ' Returning False here skips the training-mode assignment below, so gTrnMode keeps its
            ' previous value.
            Return False
        Finally
            ' This runs on every exit path: a normal finish, the early Return False from the
            ' folder prompt, the catch-and-return, and the batch rethrow.
            conn.Close()
            conn.Dispose()
            conn = Nothing
            ' The command is disposed after the connection. Setting both variables to Nothing ends
            ' this method's hold on them.
            tsql.Dispose()
            tsql = Nothing
        End Try

        ' Training mode is applied only after the settings have loaded successfully. Every Return
        ' False above skips this line.
        If pTrainingMode = True Then gTrnMode = True Else gTrnMode = False

        ' True is returned only after the whole reader has been read and the staff-path fallback
        ' has run.
        Return True

    End Function

End Module
