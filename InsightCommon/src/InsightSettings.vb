''' <summary>
''' Holds application-wide configuration and session state as Public Shared fields, so every form
''' and module reads and writes one common copy; CommonFormsubs imports the class to use these names
''' unqualified. Fields with initializers start at those defaults. The rest start as Nothing, zero,
''' False or the default Date until assigned. Shared initializers run once, in declaration order,
''' when the class is first used, so a field built from other fields captures their values only at
''' that moment.
''' </summary>
Public Class InsightSettings

    Public Shared gAppName As String = "Insight"
    Public Shared gAppVersionMajor As String
    Public Shared gAppVersionMinor As String
    Public Shared gAppVersionNumber As Integer
    Public Shared gDebug As Boolean = False
    Public Shared gTestSystem As Boolean = False
    Public Shared gDeviceUserGUID As String
    Public Shared gInsightPathCurrent As String
    Public Shared gInsightPathArchived As String
    Public Shared gInsightStaffPathCurrent As String
    Public Shared gInsightStaffPathArchived As String
    Public Shared gInsightPathReceipts As String
    Public Shared gInsightPathCompanyDocuments As String
    Public Shared gTemplatesPath As String
    Public Shared gInsightMailPath As String
    Public Shared gInsightSystemPath As String
    Public Shared gServerName As String ' At compile Time
    Public Shared gSQLServerName As String ' At compile Time
    Public Shared gSQLDatabaseName As String ' At compile Time
    Public Shared gSQLUserID As String ' At compile Time
    Public Shared gSQLPassword As String ' At compile Time
    ''' <summary>
    ''' Built during shared initialization, when gServerName and gSQLDatabaseName are still Nothing;
    ''' VB concatenates a Nothing string as empty, so those parts are empty here. Later assignments
    ''' to those two fields do not update this string, so gConn itself has to be reassigned.
    ''' ReadAppointments creates, opens and closes a connection with it on each call; with
    ''' Pooling=True, closing returns the physical connection to the pool for the next caller that
    ''' uses the identical string.
    ''' </summary>
    Public Shared gConn As String = "packet size=4096;uid=uid;pwd=pwd;;Server=" + gServerName + ";database=" + gSQLDatabaseName + ";Application Name=Insight;Pooling=True;MultipleActiveResultSets=true" 'MARS set to True
    Public Shared gDatabaseVersion As Decimal
    Public Shared gYourCompanyOrgID As String
    ''' <summary>
    ''' All VAT rates start at zero until assigned, so any calculation done before they are loaded
    ''' applies no VAT.
    ''' </summary>
    Public Shared gVATRate_Standard As Decimal
    Public Shared gVATRate_Exempt As Decimal
    Public Shared gVATRate_Reduced As Decimal
    Public Shared gVATRate_Zero As Decimal
    Public Shared gVATRate_EC As Decimal
    Public Shared gVATRate_StandardOld As Decimal
    Public Shared gVATRate_ReducedOld As Decimal
    Public Shared gVATReclaimingFuel As String
    Public Shared gSystemType As String  ' P - Payroll  A- Accounts

    Public Shared gImportTillData As Boolean
    Public Shared gImportEPOSSystem As String
    Public Shared gPLReportFormat As String  'Basic, 'Full', 'CBFC-Weekly', 'Weekly'
    Public Shared gBankStatementImportFormat As String

    Public Shared gDefaultBranchID As Integer
    Public Shared gCreatePDFDocs As Boolean = False
    Public Shared gAutoEmailGeneratedDocuments As Boolean = False
    Public Shared gViewInWord As Boolean = True
    Public Shared gShowWordPrintDialog As Boolean = True
    Public Shared gTrnMode As Boolean = False   ' Training MOde
    ''' <summary>
    ''' Defaults to True, unlike most feature flags here, which default to False.
    ''' </summary>
    Public Shared gMultiThread As Boolean = True

    Public Shared gHolidayYearStart As Date

    Public Shared gUseExtendedSkins As Boolean = False
    Public Shared gUseAddressingService As Boolean = False
    Public Shared gUseVehicleLookupService As Boolean = False
    Public Shared gSpellCheck As Boolean = True
    Public Shared gUseSQLWindowsLogin As Boolean = True
    Public Shared gSystemViewAdjustments As Boolean = False
    Public Shared gPayrollImportFormat As String = "Sage"
    ''' <summary>
    ''' A DayOfWeek value, so week-based calculations reading it start on Monday unless it is
    ''' reassigned.
    ''' </summary>
    Public Shared gWeekStartDay As DayOfWeek = DayOfWeek.Monday
    Public Shared gYearsOfDataToDisplay As Integer = 6

    Public Shared gSMSProvider As String
    Public Shared gSMSUserName As String
    Public Shared gSMSPassword As String
    Public Shared gSMSAPIID As String
    Public Shared gSMSToken As String
    Public Shared gSMSOriginator As String

    Public Shared gReminderFrequencyMinutes As Integer
    Public Shared gAlertsFrequencyMinutes As Integer

    Public Shared gSMTPServer As String
    Public Shared gEmailUserName As String
    Public Shared gEmailPassword As String
    Public Shared gFromHREmailAddress As String
    ''' <summary>
    ''' SendEmail uses this as both From and Reply-To, with gCompanyName as the display name; when
    ''' it is null or empty, the current user's own name and address are used instead.
    ''' </summary>
    Public Shared gFromAccountsEmailAddress As String
    Public Shared gFromGeneralEmailAddress As String
    Public Shared gBCCHREmailAddress As String
    ''' <summary>
    ''' A semicolon-separated list; SendEmail trims each entry and silently drops any that fail
    ''' email validation before adding the rest as BCC recipients.
    ''' </summary>
    Public Shared gBCCAccountsEmailAddress As String
    Public Shared gBCCGeneralEmailAddress As String
    Public Shared gNotificationsHREmailAddressList As String
    Public Shared gNotificationsAccountsEmailAddressList As String
    Public Shared gNotificationsGeneralEmailAddressList As String

    Public Shared gEnableSpecialAdjustments As Boolean = False
    Public Shared gVATScheme As String = "Cash"

    Public Shared gSerialNumber As String
    Public Shared gActivationCode As String
    ''' <summary>
    ''' SendEmail puts this at the start of every subject line and uses it as the sender display
    ''' name, so it should be set before any email is sent.
    ''' </summary>
    Public Shared gCompanyName As String
    Public Shared gUserName As String

    Public Shared gInstallDateTime As String

    Public Shared gFinancialCalendar As FinancialCalendar
    Public Shared gLockedDate As DateTime
    Public Shared gBranchListCount As Integer
    Public Shared gBankAccountsCount As Integer
    ''' <summary>
    ''' Created eagerly, so it is never Nothing at startup; SendEmail reads its Forename, Surname,
    ''' EmailAddress and ID for the sender and the audit record.
    ''' </summary>
    Public Shared gUser As New SOLMELIN.User

    ''' <summary>
    ''' This list and the other List-typed fields below have no initializer, so they stay Nothing
    ''' until assigned; code iterating them before then fails.
    ''' </summary>
    Public Shared gParameters As List(Of Parms)

    Public Shared gEnableDepartmentAnalysis As Boolean = False
    Public Shared gUsePaymentDateInFinancialSummary As Boolean = True

    Public Shared gEnableTaskManagement As Boolean = False
    Public Shared gDefaultClientTypeOrg As Boolean = True 'Indicates whether default client type is Organisation (or is Person)
    Public Shared gOrganisations As List(Of BasicOrgDetails)

    ''' <summary>
    ''' Standard .NET numeric format strings: "c2" shows currency with two decimals and "n2" shows
    ''' grouped numbers with two decimals, so 1234.5 formats as "1,234.50" under an English culture.
    ''' </summary>
    Public Shared gProductPriceFormat As String = "c2"
    Public Shared gProductQuantityFormat As String = "n2"

    Public Shared gQuotationAppDuration As Integer = 30
    Public Shared gJobAppDuration As Integer = 30

    Public Shared gEnableJobContracts As Boolean = True
    Public Shared gEnableCustomerService As Boolean = True
    Public Shared gEnablePurchaseOrders As Boolean = True
    Public Shared gEnableBatchInvoices As Boolean = True
    Public Shared gEnableEquipmentBookings As Boolean = False

    Public Shared gEnableMeasurements As Boolean = False
    Public Shared gEnableDeliveryAddresses As Boolean = False
    Public Shared gDeliveryAddressLabel As String = "Delivery"
    Public Shared gEnableLinkedProducts As Boolean = False
    Public Shared gSavingsLineFormat As String = Nothing
    Public Shared gUseLongProductDescription As Boolean = False
    Public Shared gTrackClientProducts As Boolean = False
    Public Shared gThirdParties As List(Of BasicPersonDetails)
    Public Shared gVehicles As List(Of String)
    Public Shared gProperties As List(Of PropertyInfo)
    Public Shared gDiscountRates As List(Of DiscountRate)
    Public Shared gExchangeRates As List(Of ExchangeRate)
    Public Shared gDefaultFavouriteProductsTab As Boolean = True
    Public Shared gEnableMonthlySalesRecon As Boolean = True
    Public Shared gEnableJobBookings As Boolean = False
    Public Shared gDefaultToTodaysInvoiceDate As Boolean = False
    Public Shared gUseMonthNameRefForJobs As Boolean = False
    Public Shared gMultipleSectionJobs As Boolean = True

    Public Shared gDashboardAwaitingInvoiceLink As String = "AwaitingInvoice"

    Public Shared gPopUpOSBalanceInfo As Boolean = False
    Public Shared gFinancialSummaryDateRange As String = "Week"

    Public Shared gJobUnitPricesAreGross As Boolean = False
    Public Shared gCostsUnitPricesAreGross As Boolean = False

    Public Shared gOnAddJobOpenPersonFormForAddedRecord As Boolean = True
    Public Shared gDisplayProductsOnJobForms As Boolean = True

    Public Shared gEnableOrgDeliveryAddressSchedule As Boolean = True

    Public Shared gTimesheetReportingDays As Integer = 14
    Public Shared gPercentForHolidayCalcs As Decimal = 12.07D
    Public Shared gWeeksForHolidayCalcs As Decimal = 52

    Public Shared gEnableJobInvoices As Boolean = True
    Public Shared gEnableDailySummarySheet As Boolean = False
    Public Shared gEnableDeliverySchedule As Boolean = True
    Public Shared gEnableBalanceSheet As Boolean = True
    Public Shared gEnableVATReturns As Boolean = True
    Public Shared gEnableCleaningStaffRotaAndTimesheets As Boolean = True

    ''' <summary>
    ''' The Double literal is converted implicitly to Decimal, giving 100.
    ''' </summary>
    Public Shared gDefaultCashFloat As Decimal = 100.0
    Public Shared gEnablePharmacyFunctions As Boolean = False
    Public Shared gUseOriginalCashAccCalc As Boolean = False

    'Examples: R - VELRIDEXOnline, D- DVLA Only
    Public Shared gVehicleLookupType As String = "R"
    Public Shared gImportBankTransactionCreditEntries As Boolean = False

    Public Shared gClientDBLinkOnHomeMenu As Boolean = True
    Public Shared gDefaultStdWidth As Decimal = 4

    Public Shared gSearchByNameNotAddress As Boolean = True
    Public Shared gDefaultNewProductVATRateType As Integer = 0

    Public Shared gWarnReprintInvoice As Boolean = False

    Public Shared gDefaultRouteStart As String = ""

    Public Shared gUseAccountPaymentsReceived As Boolean = False
    Public Shared gEmployeePortalURL As String = Nothing
    Public Shared gClientPortalURL As String = Nothing
    Public Shared gDeleteCompletedTaskOvernight As Boolean = False

    Public Shared gIncludeTimeInCaseNotes As Boolean = True
    Public Shared gEnableProducts As Boolean = False
    Public Shared gEnableVehicleManagement As Boolean = False
    Public Shared gEnableEquipmentManagement As Boolean = False
    Public Shared gEnableStaffManagement As Boolean = False
    Public Shared gEnableQuickSale As Boolean = False
    Public Shared gEnablePropertyManagement As Boolean = False
    Public Shared gCreateInvoiceDueTasks As Boolean = True
    Public Shared gCreateInspectionDueTasks As Boolean = True
    ''' <summary>
    ''' This fixed text stands in for a user identifier when work runs as a batch, as opposed to
    ''' under gUser.
    ''' </summary>
    Public Shared gUserIDForBatch As String = "SYSTEM"
    Public Shared gCreateInvoicesForRentDue As Boolean = True

    Public Shared gSoonTasksDays As Integer = 7

    Public Shared gIncludeCashIncomePaymentsOnSalesSummary As Boolean = False
    Public Shared gShowBankedDate As Boolean = False
    Public Shared gUseUNCForBatch As Boolean = False

    ''' <summary>
    ''' The String literal is narrowed implicitly to a single Char; the description on the next line
    ''' is a separate field and must be changed alongside it by hand.
    ''' </summary>
    Public Shared gDefaultJobType As Char = "P"
    Public Shared gDefaultJobTypeDescription As String = "Professional Services"
    Public Shared gShowProductsOnExpenseEntry As Boolean = False
    Public Shared gShopFloorModeShowVehicleDetails As Boolean = True
    Public Shared gReUseVehicleDetailsForClient As Boolean = True
    Public Shared gWeeklySummaryShowSalesDiff As Boolean = True
    Public Shared gImportDateDaysVariance As Integer = 5
    Public Shared gDefaultSMSOptIn As Boolean = False
    Public Shared gBankStatementImportAutoCreateEntries As Boolean = True
    Public Shared gVATPrecision As Integer = 4

    Public Shared gOpenFoldersInExplorer As Boolean = True
    Public Shared gSpellCheckForPC As Boolean = True

    Public Shared gImportScannedReceipts As Boolean = True
    Public Shared gAutoImportEPOSData As Boolean = True
    Public Shared gFitterMandatory As Boolean = True
    Public Shared gDefaultBankAccountID As Integer = 1

    Public Shared gDefaultQuotationValidDays As Integer = 30
    Public Shared gOnlyAdminCanDeleteJob As Boolean = False

    Public Shared gCreateLinkedExpensesForPurchasesOrders As Boolean = True

    Public Shared gDefaultRecentJobsDays As Integer = 7

    Public Shared gUserField1Label As String = "User Field 1"
    Public Shared gUserField2Label As String = "User Field 2"
    Public Shared gUserField3Label As String = "User Field 3"
    Public Shared gUserField4Label As String = "User Field 4"
    Public Shared gUserField5Label As String = "User Field 5"

    Public Shared gBarcodeStartSequenceKey1 As Integer = 17
    Public Shared gBarcodeStartSequenceKey2 As Integer = 66
    Public Shared gBarcodeStartSequenceKey3 As Integer = -1
    Public Shared gBarcodeSequenceKeyLength As Integer = -1
    Public Shared gBarcodeEndSequenceKey As Integer = 13
    Public Shared gBarCodeMinLength As Integer = 10

    ''' <summary>
    ''' Port 465 is the standard port for SMTP with TLS from the start of the connection, so it is
    ''' paired with gSMTPServerUseSSL = True; changing one usually means changing the other.
    ''' </summary>
    Public Shared gSMTPServerPort As Integer = 465
    Public Shared gSMTPServerUseSSL As Boolean = True
    Public Shared gSMTPLoggingEnabled As Boolean = False

    Public Shared gDefault_ISOCountryCode As String
    Public Shared gDefault_ISOCurrencyCode As String
    Public Shared gDefault_ISOLanguageCode As String

    ''' <summary>
    ''' An array with no initializer, so it is Nothing until assigned.
    ''' </summary>
    Public Shared gCultures() As System.Globalization.CultureInfo
    Public Shared gMinimumWageRates As SOLMELIN.MinimumWageRates

    Public Shared gmtdBASE_URL As String = "https://test-api.service.hmrc.gov.uk/"
    Public Shared gmtdCALLBACK_URL As String = "urn:ietf:wg:oauth:2.0:oob"
    Public Shared gmtdSERVER_TOKEN As String = "YOUR_SERVER_TOKEN"
    Public Shared gmtdCLIENT_ID As String = "YOUR_CLIENT_ID"
    Public Shared gmtdCLIENT_SECRET As String = "YOUR_CLIENT_SECRET"
    Public Shared gHMRC_VRN As String
    Public Shared gHMRC_UserID As String
    Public Shared gHMRC_Password As String
    Public Shared gHMRCAuthorisationAccessToken As String
    Public Shared gHMRCAuthorisationRefreshToken As String
    Public Shared gDictionary As DevExpress.XtraSpellChecker.SpellCheckerOpenOfficeDictionary

End Class
