Imports System.Data.SqlClient
Imports NorteVo
Imports InsightCommon
Imports DevExpress.XtraScheduler

Module InsightBatch
    ''' <summary>
    ''' These values are kept encrypted and are decrypted with TDES.DecryptString only when passed
    ''' to the error handler.
    ''' </summary>
    Private p As String = "os+CPydBUrxW+jT2d0HhTXH49wl/XTFV"
    Private s As String = "uHbDlIHWp83txiAFrOc4PsT5m3pCH/nM"
    Private u As String = "HViczNqyYOljYRRIICJOjE6U1IZnYOXYsDCebcDtii0="
    Private Port As Integer = 465
    Private SecureSSL As Boolean = True
    ''' <summary>
    ''' Lines are added by ProcessKeyDates and ProcessHMRCVAT and sent as one email at the end of
    ''' Main.
    ''' </summary>
    Private EmailNotifications As New System.Text.StringBuilder
    Private TotalMessagesSent As Integer = 0
    Private SMSCreditsUnavilableCount As Integer = 0

    ''' <summary>
    ''' Records which income or expense each recurring payment created in this run, so child links
    ''' can be made after all rows are done.
    ''' </summary>
    Private Class ProcessedPayment
        Public RecurringPaymentID As Integer
        Public Type As String
        Public CreatedRecordID As Integer
        ''' <summary>
        ''' This is the recurring child payment list copied from the recurring payment. Its IDs are
        ''' recurring payment IDs, not created record IDs.
        ''' </summary>
        Public Childpayments As List(Of InsightCommon.RecurringChildPayment)
    End Class

    <STAThread>
    Sub Main()

        Try
            Dim Args As String()
            Try
                Args = Environment.GetCommandLineArgs()
                Console.Out.WriteLine(Now.ToString & " " & System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & " v" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major.ToString & "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor.ToString & "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.Build.ToString & "." & System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.MinorRevision.ToString)
                Console.Out.WriteLine(Now.ToString & " Process Started ")

                ' GetCommandLineArgs includes the program path at index 0, so six entries means
                ' five user arguments: server, database, user, password and branch.
                If Args.Length = 6 Then
                    gSQLServerName = Args(1)
                    gSQLDatabaseName = Args(2)
                    gSQLUserID = Args(3)
                    gSQLPassword = Args(4)
                    gDefaultBranchID = Args(5)
                    ' Only the user ID and password arguments are decrypted with TDES; server and
                    ' database names are used as given.
                    gConn = "packet size=4096;Trusted_Connection=no;uid=" & TDES.DecryptString(gSQLUserID) & ";pwd=" & TDES.DecryptString(gSQLPassword) & ";Server=" & gSQLServerName & ";database=" & gSQLDatabaseName & ";Application Name=Insight;Pooling=True;MultipleActiveResultSets=true"
                    Console.Out.WriteLine(Now.ToString & " " & gSQLServerName & " " & gSQLDatabaseName)
                    Console.Out.WriteLine(Now.ToString & " Branch ID:  " & gDefaultBranchID.ToString)
                Else
                    Console.Out.WriteLine(Now.ToString & " Usage: InsightPatchProcess SQLServer Database User Password Branch")
                    Console.Out.WriteLine(Now.ToString & " Example:  InsightBatchProcess ./SQLEXPRESS Insight asdas+QrXE5DtQ== ejPYoib/asdasdasd== 1")
                    Exit Sub
                End If

                Try
                    ' Only a SqlException stops the run here with the connection message. Any
                    ' other exception reaches the outer Catch, which also ends the run.
                    CommonFormsubs.TestSQLConnectionAndCheckDBVersion(Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major.ToString & "." & Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor.ToString)
                Catch ex As SqlClient.SqlException
                    Console.Out.WriteLine(Now.ToString & " Process Unable to start - Unable to connect to the Database server ")
                    Exit Sub
                End Try

                InsightBatch.ReadSettings()
                CommonFormsubs.readDBSettings(False, True, Nothing)
                InsightBatch.CacheParameters()

                If gUseUNCForBatch Then
                    Dim cmsUNCRoot As String = ""
                    ' Each of the four code 19 parameters must exist. If one is missing,
                    ' FirstOrDefault gives Nothing, reading CharValue throws, and the outer Catch
                    ' ends the run.
                    Dim cmsDrive As String = gParameters.FirstOrDefault(Function(p) p.Code = SOLMELIN.MyEnums.Parm_NetworkDriveSettings And p.ID = "DRIVE").CharValue
                    ' cmsUNCRoot holds the parameter with ID UNC, and it is this value that
                    ' replaces the drive letter in every path below.
                    cmsUNCRoot = gParameters.FirstOrDefault(Function(p) p.Code = SOLMELIN.MyEnums.Parm_NetworkDriveSettings And p.ID = "UNC").CharValue
                    Dim cmsUsername As String = gParameters.FirstOrDefault(Function(p) p.Code = SOLMELIN.MyEnums.Parm_NetworkDriveSettings And p.ID = "USER").CharValue
                    Dim cmsPassword As String = gParameters.FirstOrDefault(Function(p) p.Code = SOLMELIN.MyEnums.Parm_NetworkDriveSettings And p.ID = "PASSWORD").CharValue
                    ' The override applies only when the system path looks like a drive-letter
                    ' path, with ":" as the second character. Substring(2) drops the letter and
                    ' colon. For example, Z:\Insight\Jobs with \\host\share becomes
                    ' \\host\share\Insight\Jobs.
                    If gInsightSystemPath.Substring(1, 1) = ":" Then
                        Console.Out.WriteLine(Now.ToString & " Overriding CMS paths from " & gInsightPathCurrent & " to " & cmsUNCRoot & gInsightPathCurrent.Substring(2))
                        gInsightPathCurrent = cmsUNCRoot & gInsightPathCurrent.Substring(2)
                        gInsightStaffPathCurrent = cmsUNCRoot & gInsightStaffPathCurrent.Substring(2)
                        gInsightPathArchived = cmsUNCRoot & gInsightPathArchived.Substring(2)
                        gInsightStaffPathArchived = cmsUNCRoot & gInsightStaffPathArchived.Substring(2)
                        gInsightSystemPath = cmsUNCRoot & gInsightSystemPath.Substring(2)
                        gInsightMailPath = cmsUNCRoot & gInsightMailPath.Substring(2)
                        gInsightPathReceipts = cmsUNCRoot & gInsightPathReceipts.Substring(2)
                        gInsightPathCompanyDocuments = cmsUNCRoot & gInsightPathCompanyDocuments.Substring(2)
                    Else
                        Console.Out.WriteLine(Now.ToString & " Can't overide paths as not using a mapped drive. Current Path is " & gInsightPathCurrent)
                    End If


                    ' If a folder cannot be created, the failure is only logged and the run
                    ' continues.
                    Dim InsightJobsDir As New IO.DirectoryInfo(gInsightPathCurrent)
                    If Not InsightJobsDir.Exists Then
                        Try
                            InsightJobsDir.Create()
                        Catch ex As Exception
                            Console.Out.WriteLine(Now.ToString & " Unable to access " & gInsightPathCurrent & Environment.NewLine & "Please check network Drives and try again")
                        End Try
                    End If

                    Dim InsightSystemDir As New IO.DirectoryInfo(gInsightSystemPath)
                    If Not InsightSystemDir.Exists Then
                        Try
                            InsightSystemDir.Create()
                        Catch ex As Exception
                            Console.Out.WriteLine(Now.ToString & " Unable to access " & gInsightSystemPath & Environment.NewLine & "Please check network Drives and try again")
                        End Try
                    End If
                End If

                ' The batch runs as the configured batch user. GetDetails returning 0 is treated
                ' as success; any other value stops the run.
                gUser.ID = gUserIDForBatch

                Dim Result As Integer = 0
                If gUser.GetDetails(gConn, False, False, True, gAppVersionNumber, Result) = 0 Then
                    ' The run stops when fewer than two branches are loaded.
                    If gBranchListCount < 2 Then
                        Console.Out.WriteLine(Now.ToString & " Please setup branches in the System Parameters")
                        Exit Sub
                    End If
                Else
                    Console.Out.WriteLine(Now.ToString & " SYSTEM User not setup")
                    Exit Sub
                End If

                InsightBatch.ProcessRecurringPayments()

                ' These deletions run before the steps that add type I, M and P tasks with status
                ' "A". Keep them ahead of those steps so they only touch tasks from earlier runs.
                CommonFormsubs.DeleteTasks("I"c, "A"c)
                CommonFormsubs.DeleteTasks("M"c, "A"c)
                If gEnablePropertyManagement Then

                    ' Type P tasks are cleared only when property management is on, the same
                    ' condition under which they are rebuilt below.
                    CommonFormsubs.DeleteTasks("P"c, "A"c)

                    Dim Tenancy As New TenancyDetails
                    Dim TenancyList = Tenancy.GetTenancyList(gDefaultBranchID, True, True)
                    InsightBatch.ProcessTenancies(TenancyList)
                    ' 90 is both the look-ahead passed to the key-date query and the cutoff
                    ' applied to DueDays.
                    InsightBatch.ProcessKeyDates(TenancyList, 90)

                    InsightBatch.ProcessPropertiesWithoutTenancies()
                    InsightBatch.ProcessPropertiesWithMultipleTenancies()
                    InsightBatch.ProcessPropertiesInactiveWithTenancies()
                    InsightBatch.ProcessTenanciesWithoutTenants()

                End If

                InsightBatch.ProcessExchangeRates()
                If gEnableVATReturns Then
                    InsightBatch.ProcessHMRCVAT()
                End If

                InsightBatch.ProcessSMSMOTReminderNotifications()

                If gAutoImportEPOSData Then
                    InsightBatch.ProcessEPOSImports()
                End If

                InsightBatch.ProcessQuotations()

                InsightBatch.ProcessAppointments("Billing", gCreateInvoiceDueTasks, "Invoice Due")
                InsightBatch.ProcessAppointments("Inspection", gCreateInspectionDueTasks, "Inspection Due")

                ' LastRun is written only after every step above. It is not written if an
                ' exception reaches the outer Catch.
                Dim NewParm As New Parms
                NewParm.Code = SOLMELIN.MyEnums.Parm_BatchLastRun
                NewParm.ID = "LastRun"
                NewParm.CharValue = Now.ToString("H:mm ddd dd MMM yyyy")
                NewParm.UpdateParmRecord(gUser.ID, False)

                ' The summary email goes out once, after all steps have appended to
                ' EmailNotifications. The header is inserted at the start only once the content is
                ' known to be non-empty.
                If EmailNotifications.Length > 0 AndAlso gNotificationsGeneralEmailAddressList IsNot Nothing Then
                    EmailNotifications.Insert(0, "The following notifications require your immediate attention. Please login to Insight to process" & Environment.NewLine & Environment.NewLine)
                    EmailNotifications.AppendLine()
                    EmailNotifications.Append("Message generated by Insight for " & gCompanyName & " " & gUserName & " at " & Now.ToString("H:mm ddd dd MMM yyyy"))
                    EmailNotifications.AppendLine()

                    CommonFormsubs.SendEmailNotification("Insight Notifications - " & gCompanyName & " " & gUserName, EmailNotifications.ToString, gNotificationsGeneralEmailAddressList)
                End If
            Catch ex As Exception
                Console.Out.WriteLine(Now.ToString & " An Error has occurred " & ex.Message)
                Console.Out.WriteLine(ex.Message)
                Console.Out.WriteLine(ex.StackTrace)
                ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(InsightBatch.p))
            Finally
                Console.Out.WriteLine(Now.ToString & " Process Completed " & Environment.NewLine)
            End Try
        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "Error in finally block", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(InsightBatch.p))
        End Try

    End Sub

    Sub ReadSettings()
        Try
            gAppName = Reflection.Assembly.GetExecutingAssembly().GetName().Name
            gAppVersionMajor = Reflection.Assembly.GetExecutingAssembly().GetName().Version.Major.ToString
            ' MinorRevision is the low 16 bits of the Revision number.
            gAppVersionMinor = Reflection.Assembly.GetExecutingAssembly().GetName().Version.Minor.ToString & "." & Reflection.Assembly.GetExecutingAssembly().GetName().Version.Build.ToString & "." & Reflection.Assembly.GetExecutingAssembly().GetName().Version.MinorRevision.ToString
            Try
                Dim vervals As String() = Split(gAppVersionMajor & "." & gAppVersionMinor, ".")
                gAppVersionNumber = (CInt(vervals(0)) * 1000) + (CInt(vervals(1)) * 100) + (CInt(vervals(2)) * 10) + CInt(vervals(3))
            Catch ex As Exception
                gAppVersionNumber = 0
            End Try

            gDeviceUserGUID = My.Settings.DeviceUserGUID
            ' For a String, "= Nothing" is True both for Nothing and for an empty string.
            If gDeviceUserGUID = Nothing Then
                ' The GUID is made once and saved in user settings, so later runs reuse it. It is
                ' sent with the HMRC obligations call.
                gDeviceUserGUID = Guid.NewGuid.ToString
                My.Settings.DeviceUserGUID = gDeviceUserGUID
                My.Settings.Save()
            End If

            gDebug = False
            gTestSystem = False
            ' With a debugger attached, the run also counts as a test system. That changes the
            ' HMRC date range and the vehicle lookup mode.
            If Debugger.IsAttached Then
                gDebug = True
                gTestSystem = True
            End If

        Catch

        End Try

    End Sub

    ''' <summary>
    ''' Loads the lookup data used by later steps. The gEnable flags are read here, so whatever sets
    ''' them must run before this.
    ''' </summary>
    Public Function CacheParameters() As Boolean
        Try
            gParameters = CommonFormsubs.LoadParameters()

            gOrganisations = CommonFormsubs.GetExistingOrgs("", Nothing, False, "All")
            If gEnableVehicleManagement Then
                gVehicles = CommonFormsubs.GetCurrentVehicles()
            End If
            If gEnablePropertyManagement Then
                gProperties = CommonFormsubs.GetPropertyList(0, False)
            End If
            ' A failure in LoadYourCompanyID is ignored and the rest of the cache still loads.
            Try
                CommonFormsubs.LoadYourCompanyID()
            Catch ex As Exception

            End Try

            CommonFormsubs.LoadVATRates()
            CommonFormsubs.LoadFinancialDates()

            gLockedDate = CommonFormsubs.GetLockedDate()
            gVATReclaimingFuel = CommonFormsubs.GetReclaimingFuelParm()
            gVATScheme = CommonFormsubs.GetVATSchemeParm()
            CommonFormsubs.LoadDefaultISOCodes()

            gCultures = Globalization.CultureInfo.GetCultures(Globalization.CultureTypes.SpecificCultures)

            ' ReDim with an upper bound of Length + 1 makes the array two slots longer. The old
            ' first two cultures are copied into the two new end slots so that en-GB and en-IE can
            ' take slots 0 and 1. For example, 800 cultures become 802, and the old [0] and [1]
            ' move to [801] and [800]. The en-GB and en-IE entries from GetCultures stay in the
            ' list as well, so both names appear twice.
            ReDim Preserve gCultures(gCultures.Length + 1)
            gCultures(gCultures.Length - 1) = gCultures(0)
            gCultures(gCultures.Length - 2) = gCultures(1)

            gCultures(0) = New Globalization.CultureInfo("en-GB")
            gCultures(1) = New Globalization.CultureInfo("en-IE")

        Catch ex As Exception
            Console.Out.WriteLine(Now.ToString & " An Error has occurred " & ex.Message)
            Console.Out.WriteLine(ex.Message)
            Console.Out.WriteLine(ex.StackTrace)
            ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(p))
            Return False
        End Try
        Return True
    End Function

    Private Sub ProcessRecurringPayments()
        Console.Out.WriteLine(Now.ToString & " Processsing ProcessRecurringPayments")
        Dim _rpReader As New RecurringPayment
        Dim ProcessedPayments As New List(Of ProcessedPayment)
        ' A new ProcessedPayment is made for each row because the list holds references. Reusing
        ' one object would make every list entry show the last row's values.
        Dim ProcessedPayment As New ProcessedPayment

        Dim _rpDt As DataTable = _rpReader.ReadAllRecurringPayments(gDefaultBranchID, Nothing)
        For Each _row As DataRow In _rpDt.Rows
            Dim _rP As New RecurringPayment
            ProcessedPayment = New ProcessedPayment
            Try

                If _row(0) IsNot Nothing AndAlso _row(0) IsNot System.DBNull.Value Then
                    Console.Out.WriteLine(Now.ToString & " Processing Recurring Payment Record " & _row(0).ToString & " " & _row(5).ToString)
                    _rP.ID = _row(0)
                Else
                    Console.Out.WriteLine(Now.ToString & " Unable to Process Record ID IS NULL Recurring Payment Record. Type is " & _row(0).GetType().ToString)
                    Continue For
                End If
                Dim Result = _rP.TryLock(gUser.ID)
                Select Case Result
                    Case Is = -9 ' Already locked by logged on user
                        Console.Out.WriteLine(Now.ToString & " *** RECORD SKIPPED *** - This Record is currently being used by user " & _rP.LockUser)
                        Continue For

                    Case Is = -1 ' Lock succcessful
                        'Do Nothing

                    Case Else ' Lock not successful
                        Console.Out.WriteLine(Now.ToString & " *** RECORD SKIPPED *** - This Record is not on the database. It may have been recently deleted  ")
                        Continue For

                End Select

                _rP.Read(gUser.ID)

                If String.IsNullOrEmpty(_rP.RecurrenceInfo) Then
                    Console.Out.WriteLine(Now.ToString & " Unable to Process Recurrence Info Is Empty")
                    Continue For
                End If

                Dim RecurrInfo As New DevExpress.XtraScheduler.RecurrenceInfo()
                RecurrInfo.FromXml(_rP.RecurrenceInfo)
                ' Sets where the due-date search starts. On the first run it uses the recurrence
                ' start if that is in the future, otherwise yesterday. After that it uses the day
                ' after the last created record, so the same occurrence is not found twice.
                Dim LastCreationDate As Date = Now.Date
                If _rP.LastPaymentRecordDate = Nothing Then
                    If RecurrInfo.Start > Now.Date Then
                        LastCreationDate = RecurrInfo.Start
                    Else
                        LastCreationDate = Now.Date.AddDays(-1)
                    End If
                Else
                    LastCreationDate = _rP.LastPaymentRecordDate.AddDays(1)
                End If

                Dim DueDate As Date = CommonFormsubs.CalculateDuedate(_rP.RecurrenceInfo, LastCreationDate)

                ' Nothing from CalculateDuedate means there is no occurrence to create. Entries
                ' are created only on or after their due date, never ahead of it, unlike rent in
                ' ProcessTenancies.
                If DueDate <> Nothing AndAlso DueDate <= Now.Date Then
                    ' A due date equal to the last recorded date means this occurrence was already
                    ' created, so nothing is added.
                    If _rP.LastPaymentRecordDate = DueDate Then
                        Console.Out.WriteLine(Now.ToString & " *** POTENTIAL DUPLICATE *** Payment Record not added for recurring Payment Due for " & _rP.OrgID & " " & _rP.ValueGross.ToString & " " & DueDate.ToString("d"))
                        Continue For
                    Else
                        ' The recurring payment's last record date is saved before the income or
                        ' expense is created. If an Add below throws, or the Type is neither Sale
                        ' nor Purchase, the next run still treats this due date as done and will
                        ' not try it again.
                        _rP.LastPaymentRecordDate = DueDate
                        _rP.AddUpdate(gUser.ID)
                        If _rP.Type = "Sale" Then
                            Dim _Inc As New Income
                            _Inc.ID = 0
                            _Inc.BranchID = _rP.BranchID
                            _Inc.BankAccountID = _rP.BankAccountID
                            _Inc.TypeOfIncome = "V"
                            _Inc.IncomeType = _rP.PaymentType
                            _Inc.Ref = _rP.Ref
                            _Inc.InvoiceNumber = 0
                            _Inc.InvoiceDate = DueDate
                            _Inc.ClientName = _rP.OrgName
                            _Inc.ClientRef = Nothing
                            _Inc.ClientID = _rP.OrgID
                            _Inc.Notes = "Created from Recurring Payment " & _rP.ID.ToString & ". " & _rP.Notes
                            _Inc.VATNumber = _rP.VATNumber
                            _Inc.VATRate = _rP.VATRate
                            _Inc.NonVat = ((_rP.NonVAT = "Y"))
                            _Inc.ECSupply = ((_rP.ECSupply = "Y"))
                            _Inc.ValueNet = _rP.ValueNET
                            _Inc.ValueVAT = _rP.ValueVAT
                            _Inc.ValueGross = _rP.ValueGross
                            _Inc.PaymentStatus = _rP.PaymentStatus
                            ' Status "O" leaves the payment and banked dates empty. Any other
                            ' status records both as the due date.
                            If _rP.PaymentStatus <> "O" Then
                                _Inc.PaymentDate = DueDate.Date
                                _Inc.BankedDate = DueDate.Date
                            End If
                            _Inc.PaymentMethod = _rP.PaymentMethod
                            _Inc.PaymentRef = _rP.PaymentRef
                            _Inc.DateAdded = Now.Date
                            _Inc.UserId = gUser.ID
                            _Inc.AdjustmentType = _rP.AdjustmentType
                            _Inc.Department = _rP.Department
                            _Inc.Flag = _rP.Flag
                            _Inc.ISOCurrencyCode = _rP.ISOCurrencyCode
                            _Inc.LockUser = Nothing
                            _Inc.PropertyID = _rP.PropertyID

                            _Inc.Add(gUser.ID, Nothing, "Single", _rP.BaseISOCurrencyCode, "Client")

                            ProcessedPayment.RecurringPaymentID = _rP.ID
                            ProcessedPayment.Type = _rP.Type
                            ' The created record ID is read after Add, so it holds whatever ID Add
                            ' left on the object.
                            ProcessedPayment.CreatedRecordID = _Inc.ID
                            ProcessedPayment.Childpayments = _rP.RecurringChildPayments
                            ProcessedPayments.Add(ProcessedPayment)

                            Console.Out.WriteLine(Now.ToString & " Recurring Income ID " & _Inc.ID.ToString & " Added for " & _rP.OrgID & " " & _rP.OrgName & " Property: " & _rP.PropertyName & " " & _rP.ValueGross.ToString & " " & DueDate.ToString("d"))
                        ElseIf _rP.Type = "Purchase" Then
                            Dim _Exp As New Expense
                            _Exp.ID = 0
                            _Exp.BranchID = _rP.BranchID
                            _Exp.BankAccountID = _rP.BankAccountID
                            _Exp.TypeOfExpense = "V"
                            _Exp.PurchaseType = _rP.PaymentType
                            _Exp.Ref = _rP.Ref
                            _Exp.InvoiceNumber = 0
                            _Exp.InvoiceDate = DueDate
                            _Exp.SupplierName = _rP.OrgName
                            _Exp.SupplierRef = Nothing
                            _Exp.SupplierID = _rP.OrgID
                            _Exp.Notes = "Created from Recurring Payment " & _rP.ID.ToString & ". " & _rP.Notes
                            _Exp.VATNumber = _rP.VATNumber
                            _Exp.VATRate = _rP.VATRate
                            _Exp.NonVat = ((_rP.NonVAT = "Y"))
                            _Exp.ECSupply = ((_rP.ECSupply = "Y"))
                            _Exp.ValueNet = _rP.ValueNET
                            _Exp.ValueVAT = _rP.ValueVAT
                            _Exp.ValueGross = _rP.ValueGross
                            _Exp.PaymentStatus = _rP.PaymentStatus
                            If _rP.PaymentStatus <> "O" Then
                                _Exp.PaymentDate = DueDate.Date
                                _Exp.BankedDate = DueDate.Date
                            End If
                            _Exp.PaymentMethod = _rP.PaymentMethod
                            _Exp.PaymentRef = _rP.PaymentRef
                            _Exp.DateAdded = Now.Date
                            _Exp.UserId = gUser.ID
                            _Exp.AdjustmentType = _rP.AdjustmentType
                            _Exp.Department = _rP.Department
                            _Exp.Flag = _rP.Flag
                            _Exp.ISOCurrencyCode = _rP.ISOCurrencyCode
                            _Exp.LockUser = Nothing
                            _Exp.PropertyID = _rP.PropertyID

                            _Exp.AddUpdate(gUser.ID, Nothing, "Single", "Supplier", _rP.BaseISOCurrencyCode, Nothing)

                            ProcessedPayment.RecurringPaymentID = _rP.ID
                            ProcessedPayment.Type = _rP.Type
                            ProcessedPayment.CreatedRecordID = _Exp.ID
                            ProcessedPayment.Childpayments = _rP.RecurringChildPayments
                            ProcessedPayments.Add(ProcessedPayment)

                            Console.Out.WriteLine(Now.ToString & " Recurring Expense ID " & _Exp.ID.ToString & " Added for " & _rP.OrgID & " " & _rP.OrgName & " Property: " & _rP.PropertyName & " " & _rP.ValueGross.ToString & " " & DueDate.ToString("d"))
                        Else
                            Console.Out.WriteLine(Now.ToString & " *** RECORD SKIPPED ***  Unknown Payment Type " & _rP.Type)
                        End If
                    End If
                End If

            Catch ex As Exception
                Console.Out.WriteLine(Now.ToString & " An Error has occurred " & ex.Message)
                Console.Out.WriteLine(ex.Message)
                Console.Out.WriteLine(ex.StackTrace)
                ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(p))
            Finally
                ' Finally also runs on each Continue For inside the Try. UnLock is therefore
                ' called on every path, including the ones where TryLock did not return -1.
                _rP.UnLock()
            End Try
        Next

        ' Child links are made in a second pass, after every row has been processed. This lets a
        ' child created later in the table still be linked. Links are made only between records
        ' created in this same run, matched by recurring payment ID.
        If ProcessedPayments.Count > 0 Then
            For Each _Payment In ProcessedPayments
                If _Payment.Childpayments IsNot Nothing AndAlso _Payment.Childpayments.Count > 0 Then
                    For Each Childpayment In _Payment.Childpayments
                        ' Find returns Nothing when the child's recurring payment created no
                        ' record in this run; that child is not linked.
                        Dim childProcessedPayment = ProcessedPayments.Find(Function(p) p.RecurringPaymentID = Childpayment.ID)
                        If childProcessedPayment Is Nothing Then Continue For
                        Dim ChildExpense As New Expense

                        ' The child's created record gets AddChildExpense with the parent's
                        ' created record ID, for both Sale and Purchase types.
                        ChildExpense.ID = childProcessedPayment.CreatedRecordID
                        ChildExpense.AddChildExpense(_Payment.CreatedRecordID)

                        Console.Out.WriteLine(Now.ToString & " Created Child Expenses for " & _Payment.RecurringPaymentID.ToString & " " & childProcessedPayment.RecurringPaymentID.ToString & " as " & _Payment.CreatedRecordID.ToString & " " & childProcessedPayment.CreatedRecordID.ToString)
                    Next
                End If
            Next
        End If
    End Sub

    Private Sub ProcessTenancies(pTenancies As DataTable)

        Console.Out.WriteLine(Now.ToString & " Processsing ProcessTenancies")

        For Each _row As DataRow In pTenancies.Rows
            Dim _Tenancy As New TenancyDetails
            Dim _Property As New _Property
            Try
                If _row(0) IsNot Nothing AndAlso _row(0) IsNot System.DBNull.Value Then
                    Console.Out.WriteLine(Now.ToString & " Processing Tenancy Record " & _row(0).ToString & " " & _row(8).ToString & " " & _row(18).ToString)
                    _Tenancy.ID = _row(0)
                Else
                    Console.Out.WriteLine(Now.ToString & " Unable to Process. Record ID IS NULL Tenancy Record. Type is " & _row(0).GetType().ToString)
                    Continue For
                End If

                If _row(8) IsNot Nothing AndAlso _row(8) IsNot System.DBNull.Value Then
                    Console.Out.WriteLine(Now.ToString & " Property ID " & _row(8).ToString)
                    _Property.ID = _row(8)
                Else
                    Console.Out.WriteLine(Now.ToString & " Unable to Process Property. Record ID IS NULL Tenancy Record. Type is " & _row(8).GetType().ToString)
                    Continue For
                End If

                ' The lock is taken on the property, not on the tenancy, and it is released in the
                ' Finally below.
                Dim Result = _Property.TryLock(gUser.ID)
                Select Case Result
                    Case Is = -9 ' Already locked by logged on user
                        Console.Out.WriteLine(Now.ToString & " *** RECORD SKIPPED *** - This Record is currently being used by user " & _Property.LockUser)
                        Continue For

                    Case Is = -1
                        Console.Out.WriteLine(Now.ToString & " *** RECORD SKIPPED *** - This Record is not on the database. It may have been recently deleted  ")
                        Continue For

                End Select

                _Property.GetDetails(Nothing)
                ' A property that is not Active is skipped here. That case is reported instead by
                ' ProcessPropertiesInactiveWithTenancies.
                If _Property.Status <> "Active" Then
                    Console.Out.WriteLine(Now.ToString & " *** RECORD SKIPPED *** - This Property is not Active, but has an active tenancy")
                    Continue For
                End If


                _Tenancy.GetDetails(Nothing)

                If String.IsNullOrEmpty(_Tenancy.RentRecurrenceInfo) Then
                    Console.Out.WriteLine(Now.ToString & " Unable to Process Recurrence Info Is Empty")
                    Continue For
                End If

                Dim RecurrInfo As New DevExpress.XtraScheduler.RecurrenceInfo()
                RecurrInfo.FromXml(_Tenancy.RentRecurrenceInfo)
                Dim DaysAdd As Integer = 0

                ' Lead time in days before the rent due date at which the entry is created. Daily,
                ' or weekly every week, gives 3. Weekly every two or more weeks gives 7. Monthly
                ' every one or two months gives 14. Every three or more months, or yearly, gives
                ' 30. Any other type gives 0.
                Select Case RecurrInfo.Type
                    Case Is = DevExpress.XtraScheduler.RecurrenceType.Daily
                        DaysAdd = -3
                    Case Is = DevExpress.XtraScheduler.RecurrenceType.Weekly
                        If RecurrInfo.Periodicity < 2 Then
                            DaysAdd = -3
                        Else
                            DaysAdd = -7
                        End If
                    Case Is = DevExpress.XtraScheduler.RecurrenceType.Monthly
                        If RecurrInfo.Periodicity < 3 Then
                            DaysAdd = -14
                        Else
                            DaysAdd = -30
                        End If
                    Case Is = DevExpress.XtraScheduler.RecurrenceType.Yearly
                        DaysAdd = -30
                End Select

                Dim LastCreationDate As Date = Now.Date
                If _Tenancy.LastPaymentRecordDate = Nothing Then
                    If RecurrInfo.Start > Now.Date Then
                        LastCreationDate = RecurrInfo.Start
                    Else
                        LastCreationDate = Now.Date.AddDays(-1)
                    End If
                Else
                    LastCreationDate = _Tenancy.LastPaymentRecordDate.AddDays(1)
                End If

                Dim DueDate As Date = CommonFormsubs.CalculateDuedate(_Tenancy.RentRecurrenceInfo, LastCreationDate)

                ' For example, monthly rent due on the 15th with DaysAdd -14 gives the 1st. From
                ' that day on, the 1st is on or before today and the entry is created.
                If DueDate <> Nothing AndAlso DueDate.AddDays(DaysAdd) <= Now.Date Then
                    If _Tenancy.LastPaymentRecordDate = DueDate Then
                        Console.Out.WriteLine(Now.ToString & " *** POTENTIAL DUPLICATE *** Payment Record not added for recurring Payment Due for " & _Tenancy.ID.ToString & " " & _Tenancy.Rent.ToString & " " & DueDate.ToString("d"))
                        Continue For
                    Else
                        Dim IsCreated As Boolean = False
                        _Tenancy.GetTenancyTenants()
                        ' Rent is charged to the first tenant, so both creators below need at
                        ' least one tenant in the list.
                        If _Tenancy.Tenants Is Nothing OrElse _Tenancy.Tenants.Count = 0 Then
                            Console.Out.WriteLine(Now.ToString & " *** NO TENANTS FOR TENANCY *** Payment Record not added for recurring Payment Due for " & _Tenancy.ID.ToString & " " & _Tenancy.Rent.ToString & " " & DueDate.ToString("d"))
                        ElseIf gCreateInvoicesForRentDue Then
                            IsCreated = InsightBatch.CreateRentInvoice(_Property, _Tenancy, DueDate)
                        Else
                            IsCreated = InsightBatch.CreateRentIncomeEntry(_Property, _Tenancy, DueDate)
                        End If
                        ' The tenancy's last record date moves on only when an entry was really
                        ' created. A tenancy with no tenants, or one where creation failed, is
                        ' tried again on the next run.
                        If IsCreated Then
                            _Tenancy.LastPaymentRecordDate = DueDate
                            _Tenancy.AddUpdate(gUser.ID, Nothing)
                        End If
                    End If
                End If

            Catch ex As Exception
                Console.Out.WriteLine(Now.ToString & " An Error has occurred " & ex.Message)
                Console.Out.WriteLine(ex.Message)
                Console.Out.WriteLine(ex.StackTrace)
                ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(p))
            Finally
                _Property.UnLock()
            End Try
        Next

    End Sub
    ''' <summary>
    ''' Posts one month's rent as an outstanding income entry for the first tenant. Returns False on
    ''' any error, so the caller does not move the tenancy's date on.
    ''' </summary>
    Private Function CreateRentIncomeEntry(pProperty As InsightCommon._Property, pTenancyDetails As InsightCommon.TenancyDetails, pDueDate As Date) As Boolean
        Try
            Dim SalesLedger As New InsightCommon.Income
            SalesLedger.ID = 0
            SalesLedger.BranchID = pProperty.BranchID
            SalesLedger.BankAccountID = gDefaultBankAccountID
            SalesLedger.TypeOfIncome = "V"
            SalesLedger.IncomeType = "Rent"
            SalesLedger.Ref = pProperty.NickName
            SalesLedger.InvoiceNumber = 0
            SalesLedger.InvoiceDate = pDueDate
            SalesLedger.ClientRef = Nothing
            SalesLedger.ClientName = pTenancyDetails.Tenants.Item(0).Name
            SalesLedger.ClientID = pTenancyDetails.Tenants.Item(0).ID
            SalesLedger.Notes = "Created from Tenancy " & pTenancyDetails.ID.ToString & ". "
            SalesLedger.VATNumber = Nothing
            ' Rent is posted zero-rated with no VAT, so gross always equals net.
            SalesLedger.VATRate = gVATRate_Zero
            SalesLedger.NonVat = False
            SalesLedger.ECSupply = False
            SalesLedger.ValueNet = pTenancyDetails.Rent
            SalesLedger.ValueVAT = 0
            SalesLedger.ValueGross = pTenancyDetails.Rent
            ' Rent income is always created as outstanding ("O"), so no payment or banked date is
            ' set.
            SalesLedger.PaymentStatus = "O"
            SalesLedger.PaymentMethod = Nothing
            SalesLedger.PaymentRef = Nothing
            SalesLedger.DateAdded = Now
            SalesLedger.BankAccountID = gDefaultBankAccountID
            SalesLedger.UserId = gUser.ID
            SalesLedger.AdjustmentType = Nothing
            SalesLedger.Department = Nothing
            SalesLedger.ISOCurrencyCode = gDefault_ISOCurrencyCode
            SalesLedger.LockUser = Nothing
            SalesLedger.PropertyID = pProperty.ID
            SalesLedger.Add(gUser.ID, Nothing, "Single", gDefault_ISOCurrencyCode, "Tenant")

            Console.Out.WriteLine(Now.ToString & " Recurring Income ID " & SalesLedger.ID.ToString & " Added for " & pTenancyDetails.ID.ToString & " " & pTenancyDetails.Rent.ToString & " " & pDueDate.ToString("d"))
        Catch ex As Exception
            Console.Out.WriteLine(Now.ToString & " An Error has occurred " & ex.Message)
            Console.Out.WriteLine(ex.Message)
            Console.Out.WriteLine(ex.StackTrace)
            ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(p))
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Raises a single-line zero-rated invoice job for the rent, billed to the first tenant.
    ''' Returns False on any error.
    ''' </summary>
    Private Function CreateRentInvoice(pProperty As InsightCommon._Property, pTenancyDetails As InsightCommon.TenancyDetails, pDueDate As Date) As Boolean
        Try

            Dim _Org As New InsightCommon.Org
            _Org.ID = pTenancyDetails.Tenants.Item(0).ID
            _Org.Read(Nothing, 0)

            Dim _Job As New InsightCommon.Job
            _Job.BranchID = gDefaultBranchID
            _Job.TypeOfJob = gDefaultJobType
            _Job.SaleType = gDefaultJobTypeDescription
            _Job.Department = "Income"
            _Job.EcSupply = False
            _Job.NonVat = False
            _Job.VATRate = gVATRate_Zero
            _Job.Ref = pDueDate.ToString("dd MMM yy") & " Rent for " & pProperty.NickName & " from " & pTenancyDetails.Tenants.Item(0).Name
            _Job.OrgId = pTenancyDetails.Tenants.Item(0).ID
            _Job.OrgJobRef = pProperty.NickName
            _Job.DateAdded = Now.Date
            _Job.UnitBilling = "Y"
            _Job.PaymentStatus = "O"
            _Job.VatNumber = _Org.VATNo
            _Job.ISOCurrencyCode = gDefault_ISOCurrencyCode
            _Job.BaseISOCurrencyCode = gDefault_ISOCurrencyCode
            _Job.Notes = "Created from Tenancy " & pTenancyDetails.ID.ToString & ". "
            _Job.PropertyID = pProperty.ID
            _Job.JobOwner = gUser.ID
            _Job.InvoiceDetails.Date = pDueDate
            ' The invoice number is taken before the job is added.
            _Job.InvoiceDetails.Number = CommonFormsubs.GetNextInvoiceNumber()

            Dim JobSections As New List(Of InsightCommon.JobSection)
            Dim JobSection As New InsightCommon.JobSection
            JobSection.Narrative = pProperty.NickName

            Dim JobDetail As New InsightCommon.JobDetail
            JobDetail.ID = 0
            JobDetail.InvoiceDate = pDueDate
            JobDetail.InvoiceRef = pProperty.NickName
            JobDetail.InvoiceRef2 = _Org.Name
            JobDetail.PrintMonthName = False
            JobDetail.PrintLine = True
            JobDetail.UnitPrice = pTenancyDetails.Rent
            JobDetail.Quantity = 1
            JobDetail.ValueNet = pTenancyDetails.Rent
            JobDetail.ValueVAT = 0
            JobDetail.ValueGross = pTenancyDetails.Rent
            JobDetail.VATRate = gVATRate_Zero
            JobDetail.StockItem = False
            JobDetail.Status = ""
            JobSection.JobDetails = New List(Of JobDetail)
            JobSection.JobDetails.Add(JobDetail)
            JobSections.Add(JobSection)
            _Job.JobSections = JobSections

            _Job.Add(gUser.ID, Nothing, "Single", gEnableMeasurements)

            Console.Out.WriteLine(Now.ToString & " Recurring Job Added " & _Job.Id.ToString & " Added for " & pTenancyDetails.ID.ToString & " " & pTenancyDetails.Rent.ToString & " " & pDueDate.ToString("d"))
        Catch ex As Exception
            Console.Out.WriteLine(Now.ToString & " An Error has occurred " & ex.Message)
            Console.Out.WriteLine(ex.Message)
            Console.Out.WriteLine(ex.StackTrace)
            ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(p))
            Return False
        End Try
        Return True
    End Function

    Private Sub ProcessKeyDates(pTenancies As DataTable, pThresholdDays As Integer)

        Console.Out.WriteLine(Now.ToString & " Processsing ProcessKeyDates")

        Dim _dtPropertyKeyDates As DataTable = New PropertyKeyDate().GetPropertyKeyDates(0, pThresholdDays)
        For Each _row As DataRow In _dtPropertyKeyDates.Rows
            Dim PropertyID As Integer = _row("PropertyID")
            Dim PropertyName As String = _row("PropertyName").ToString
            Dim EntityName As String = _row("EntityName").ToString
            Dim KeyDateDescription As String = _row("KeyDateDescription").ToString
            Dim KeyDate As Date = _row("KeyDate")
            Dim DueDays As Integer = _row("DueDays")

            ' The comparison is strict, so a key date exactly pThresholdDays away gets no task.
            If DueDays < pThresholdDays Then

                Dim tsk As New InsightCommon.Task
                tsk.Type = "P"c
                tsk.Status = "A"
                tsk.LinkedReference = PropertyID.ToString
                tsk.TaskDetails = PropertyName & "- " & EntityName & " " & KeyDateDescription
                tsk.Priority = "H"
                tsk.DueDate = KeyDate
                If KeyDate > Now Then
                    tsk.Overdue = True
                Else
                    tsk.Overdue = False
                End If
                tsk.AddTask("SYSTEM")

                ' Key dates less than 30 days away are emailed every run. On Sundays every key
                ' date in range is emailed.
                If DueDays < 30 Or Now.Date.DayOfWeek = DayOfWeek.Sunday Then
                    EmailNotifications.Append(tsk.TaskDetails & " " & tsk.DueDate.ToString("dd MMM yyyy"))
                    EmailNotifications.AppendLine()
                End If

                Console.WriteLine(Now.ToString & " Key Dates " & PropertyName & " " & EntityName & " " & KeyDateDescription & " " & KeyDate.ToString & " " & DueDays.ToString)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Adds one high-priority type P task for each active property that the stored procedure
    ''' returns without an active tenancy.
    ''' </summary>
    Private Sub ProcessPropertiesWithoutTenancies()

        Console.Out.WriteLine(Now.ToString & " Processsing ProcessPropertiesWithoutTenancies")
        Dim _Prop As New _Property

        Dim _PropertiesDT As DataTable = _Prop.GetPropertiesCheckDataTable("uspGetPropertiesWithoutTenancies", 0)
        Dim PropertyID As Integer
        Dim PropertyName As String
        For Each _row As DataRow In _PropertiesDT.Rows
            Try
                ' Column 0 is the property ID and column 3 the name. Rows missing either are
                ' skipped.
                If _row(0) IsNot Nothing AndAlso _row(0) IsNot System.DBNull.Value Then
                    Console.Out.WriteLine(Now.ToString & " Properties without an Active Tenancy  Check - Processing Property Record " & _row(0).ToString & " " & _row(3).ToString)
                    PropertyID = _row(0)
                Else
                    Console.Out.WriteLine(Now.ToString & " Properties without an Active Tenancy  Check - Unable to Process. Property ID IS NULL . Type is " & _row(0).GetType().ToString)
                    Continue For
                End If

                If _row(3) IsNot Nothing AndAlso _row(3) IsNot System.DBNull.Value Then
                    PropertyName = _row(3)
                Else
                    Console.Out.WriteLine(Now.ToString & " Properties without an Active Tenancy  Check. Property Name IS NULL. Type is " & _row(3).GetType().ToString)
                    Continue For
                End If

                Dim tsk As New InsightCommon.Task
                tsk.Type = "P"c
                tsk.Status = "A"
                tsk.LinkedReference = PropertyID.ToString
                tsk.TaskDetails = PropertyName & "- " & "Active Property without an Active Tenancy"
                tsk.Priority = "H"
                tsk.DueDate = Now
                tsk.Overdue = True
                tsk.AddTask("SYSTEM")

            Catch ex As Exception
                Console.Out.WriteLine(Now.ToString & " An Error has occurred " & ex.Message)
                Console.Out.WriteLine(ex.Message)
                Console.Out.WriteLine(ex.StackTrace)
                ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(p))
            End Try
        Next

    End Sub
    ''' <summary>
    ''' Adds one high-priority type P task for each property the stored procedure returns with more
    ''' than one active tenancy.
    ''' </summary>
    Private Sub ProcessPropertiesWithMultipleTenancies()

        Console.Out.WriteLine(Now.ToString & " Processsing ProcessPropertiesWithMultipleTenancies")
        Dim _Prop As New _Property

        Dim _PropertiesDT As DataTable = _Prop.GetPropertiesCheckDataTable("uspGetPropertiesWithMultipleTenancies", 0)
        Dim PropertyID As Integer
        Dim PropertyName As String
        For Each _row As DataRow In _PropertiesDT.Rows
            Try
                If _row(0) IsNot Nothing AndAlso _row(0) IsNot System.DBNull.Value Then
                    Console.Out.WriteLine(Now.ToString & " Properties without an Active Tenancy  Check - Processing Property Record " & _row(0).ToString & " " & _row(8).ToString)
                    PropertyID = _row(0)
                Else
                    Console.Out.WriteLine(Now.ToString & " Properties without an Active Tenancy  Check - Unable to Process. Property ID IS NULL . Type is " & _row(0).GetType().ToString)
                    Continue For
                End If

                If _row(3) IsNot Nothing AndAlso _row(3) IsNot System.DBNull.Value Then
                    PropertyName = _row(3)
                Else
                    Console.Out.WriteLine(Now.ToString & " Properties without an Active Tenancy  Check. Property Name IS NULL. Type is " & _row(3).GetType().ToString)
                    Continue For
                End If

                Dim tsk As New InsightCommon.Task
                tsk.Type = "P"c
                tsk.Status = "A"
                tsk.LinkedReference = PropertyID.ToString
                tsk.TaskDetails = PropertyName & "- " & "Property with Multiple Active Tenancies'"
                tsk.Priority = "H"
                tsk.DueDate = Now
                tsk.Overdue = True
                tsk.AddTask("SYSTEM")

            Catch ex As Exception
                Console.Out.WriteLine(Now.ToString & " An Error has occurred " & ex.Message)
                Console.Out.WriteLine(ex.Message)
                Console.Out.WriteLine(ex.StackTrace)
                ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(p))
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Adds one high-priority type P task for each non-active property that still has an active
    ''' tenancy. Columns 13 and 14 are the tenancy start and end.
    ''' </summary>
    Private Sub ProcessPropertiesInactiveWithTenancies()

        Dim _Prop As New _Property

        Dim _PropertiesDT As DataTable = _Prop.GetPropertiesCheckDataTable("uspGetPropertiesInactiveWithTenancies", 0)
        Dim PropertyID As Integer
        Dim PropertyName As String
        Dim StartDate As Date
        For Each _row As DataRow In _PropertiesDT.Rows
            Try
                If _row(0) IsNot Nothing AndAlso _row(0) IsNot System.DBNull.Value Then
                    Console.Out.WriteLine(Now.ToString & " Inactive Properties with an Active Tenancy Check - Processing Property Record " & _row(0).ToString & " " & _row(3).ToString)
                    PropertyID = _row(0)
                Else
                    Console.Out.WriteLine(Now.ToString & " Inactive Properties with an Active Tenancy Check - Unable to Process. Property ID IS NULL . Type is " & _row(0).GetType().ToString)
                    Continue For
                End If

                If _row(3) IsNot Nothing AndAlso _row(3) IsNot System.DBNull.Value Then
                    PropertyName = _row(3)
                Else
                    Console.Out.WriteLine(Now.ToString & " Inactive Properties with an Active Tenancy Check - Property Name IS NULL. Type is " & _row(3).GetType().ToString)
                    Continue For
                End If

                If _row(13) IsNot Nothing AndAlso _row(13) IsNot System.DBNull.Value Then
                    StartDate = _row(13)
                Else
                    Console.Out.WriteLine(Now.ToString & " Inactive Properties with an Active Tenancy Check -  Start Date IS NULL. Type is " & _row(13).GetType().ToString)
                    Continue For
                End If

                Dim EndDate As Date
                ' Rows with a null end date are skipped.
                If _row(14) IsNot Nothing AndAlso _row(14) IsNot System.DBNull.Value Then
                    EndDate = _row(14)
                Else
                    Console.Out.WriteLine(Now.ToString & " Inactive Properties with an Active Tenancy Check - End Date IS NULL. Type is " & _row(14).GetType().ToString)
                    Continue For
                End If

                Dim tsk As New InsightCommon.Task
                tsk.Type = "P"c
                tsk.Status = "A"
                tsk.LinkedReference = PropertyID.ToString
                tsk.TaskDetails = PropertyName & "- Non-Active Property with an Active Tenancy starting " & StartDate.ToString
                tsk.Priority = "H"
                tsk.DueDate = Now
                tsk.Overdue = True
                tsk.AddTask("SYSTEM")

            Catch ex As Exception
                Console.Out.WriteLine(Now.ToString & " An Error has occurred " & ex.Message)
                Console.Out.WriteLine(ex.Message)
                Console.Out.WriteLine(ex.StackTrace)
                ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(p))
            End Try
        Next

    End Sub

    ''' <summary>
    ''' Adds one high-priority type P task for each active tenancy that has no tenant details.
    ''' </summary>
    Private Sub ProcessTenanciesWithoutTenants()

        Console.Out.WriteLine(Now.ToString & " Processsing ProcessTenanciesWithoutTenants")
        Dim _Prop As New _Property

        Dim _PropertiesDT As DataTable = _Prop.GetPropertiesCheckDataTable("uspGetTenanciesWithoutTenants", 0)
        Dim PropertyID As Integer
        Dim PropertyName As String
        Dim StartDate As Date
        For Each _row As DataRow In _PropertiesDT.Rows
            Try
                If _row(0) IsNot Nothing AndAlso _row(0) IsNot System.DBNull.Value Then
                    Console.Out.WriteLine(Now.ToString & " Tenancies without Tenants Check - Processing Property Record " & _row(0).ToString & " " & _row(3).ToString)
                    PropertyID = _row(0)
                Else
                    Console.Out.WriteLine(Now.ToString & "  Tenancies without Tenants Check -Unable to Process. Property ID IS NULL . Type is " & _row(0).GetType().ToString)
                    Continue For
                End If

                If _row(3) IsNot Nothing AndAlso _row(3) IsNot System.DBNull.Value Then
                    PropertyName = _row(3)
                Else
                    Console.Out.WriteLine(Now.ToString & "  Tenancies without Tenants Check -Property Name IS NULL. Type is " & _row(3).GetType().ToString)
                    Continue For
                End If

                If _row(13) IsNot Nothing AndAlso _row(13) IsNot System.DBNull.Value Then
                    StartDate = _row(13)
                Else
                    Console.Out.WriteLine(Now.ToString & "  Tenancies without Tenants Check - Start Date IS NULL. Type is " & _row(13).GetType().ToString)
                    Continue For
                End If

                Dim EndDate As Date
                If _row(14) IsNot Nothing AndAlso _row(14) IsNot System.DBNull.Value Then
                    EndDate = _row(14)
                Else
                    Console.Out.WriteLine(Now.ToString & "  Tenancies without Tenants Check - End Date IS NULL. Type is " & _row(14).GetType().ToString)
                    Continue For
                End If

                Dim tsk As New InsightCommon.Task
                tsk.Type = "P"c
                tsk.Status = "A"
                tsk.LinkedReference = PropertyID.ToString
                tsk.TaskDetails = PropertyName & "- Active Tenancy starting " & StartDate.ToString & " with no Tenant Details. Please Add Tenant Details"
                tsk.Priority = "H"
                tsk.DueDate = Now
                tsk.Overdue = True
                tsk.AddTask("SYSTEM")

            Catch ex As Exception
                Console.Out.WriteLine(Now.ToString & " An Error has occurred " & ex.Message)
                Console.Out.WriteLine(ex.Message)
                Console.Out.WriteLine(ex.StackTrace)
                ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(p))
            End Try
        Next

    End Sub


    Private Sub ProcessHMRCVAT()

        Console.Out.WriteLine(Now.ToString & " Processsing HMRC VAT")

        Try
            If gEnableVATReturns = True Then
                ' The dates are Nothing and the status is "O". The fixed 1024 by 768 sizes stand
                ' in for screen and window sizes the batch does not have.
                Dim _obligationsResponse1 As SOLMELIN.HMRC.VAT.obligationsResponse = GetBatchObligations(Nothing, Nothing, "O", 1024, 768, 1024, 768)

                If _obligationsResponse1 IsNot Nothing Then
                    For Each obligation In _obligationsResponse1.obligations
                        If obligation.status = "O" Then
                            Console.Out.WriteLine(Now.ToString & " VAT Return for the period " & obligation.startDate.ToShortDateString & " - " & obligation.endDate.ToShortDateString & " Due by " & obligation.dueDate.ToShortDateString)

                            Dim tsk As New InsightCommon.Task
                            tsk.Type = "M"c
                            tsk.Status = "A"
                            tsk.TaskDetails = "VAT Return for the period " & obligation.startDate.ToShortDateString & " - " & obligation.endDate.ToShortDateString & " Due by " & obligation.dueDate.ToShortDateString
                            tsk.Priority = "H"
                            tsk.DueDate = obligation.dueDate
                            tsk.Overdue = True
                            tsk.AddTask("SYSTEM")

                            ' A VAT return goes into the email once its due date is less than 14
                            ' days away, and on every Sunday. For example, a return due on the
                            ' 20th is emailed from the 7th.
                            If tsk.DueDate.AddDays(-14) < Now.Date Or Now.Date.DayOfWeek = DayOfWeek.Sunday Then
                                EmailNotifications.Append(tsk.TaskDetails)
                                EmailNotifications.AppendLine()
                            End If
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            Console.Out.WriteLine(Now.ToString & " An Error has occurred " & ex.Message)
            Console.Out.WriteLine(ex.Message)
            Console.Out.WriteLine(ex.StackTrace)
            ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(p))
        End Try


    End Sub

    ''' <summary>
    ''' Returns HMRC VAT obligations, or Nothing when settings or authority are missing.
    ''' </summary>
    Public Function GetBatchObligations(pStartDate As Date, pEndDate As Date, pStatus As String, pScreenWidth As Integer, pScreenHeight As Integer, pFormWidth As Integer, pFormHeight As Integer) As SOLMELIN.HMRC.VAT.obligationsResponse

        Dim _VATAPI As SOLMELIN.HMRC.VAT.VATAPI = New SOLMELIN.HMRC.VAT.VATAPI
        Dim _obligationsResponse As SOLMELIN.HMRC.VAT.obligationsResponse

        ' HMRC settings are loaded from the database only when the user ID or VRN is not already
        ' set.
        If gHMRC_UserID = Nothing OrElse gHMRC_VRN = Nothing Then
            CommonFormsubs.LoadHMRCmtdSettings()
        End If

        ' If any of VRN, user or password is missing, no call is made and no task is created.
        If gHMRC_VRN = Nothing Or gHMRC_UserID = Nothing Or gHMRC_Password = Nothing Then
            Return Nothing
        End If

        _obligationsResponse = New SOLMELIN.HMRC.VAT.obligationsResponse



        ' With no access token there is nothing to refresh. An authorise task is created instead.
        If gHMRCAuthorisationAccessToken = Nothing Then
            Call CreateHMRCAuthoriseTask()
            Return Nothing
        End If

        Try
            ' A test system always asks for a fixed date range with no status filter.
            If gTestSystem Then
                pStartDate = New Date(2018, 6, 1)
                pEndDate = New Date(2018, 12, 31)
                pStatus = Nothing
            End If

            _obligationsResponse = _VATAPI.obligations(gTestSystem, "QUARTERLY_ONE_MET", gmtdBASE_URL, gHMRCAuthorisationAccessToken, gHMRCAuthorisationRefreshToken, gHMRC_VRN, pStartDate, pEndDate, pStatus, Nothing, gDeviceUserGUID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gSerialNumber, pScreenWidth, pScreenHeight, pFormWidth, pFormHeight)


        Catch UEx As SOLMELIN.HMRC.UnauthorisedException
            ' On an unauthorised response, the token is refreshed once and both new tokens are
            ' saved to the database before the single retry below. If the refresh fails, a task is
            ' created but the retry still runs with the old tokens.
            Try
                Dim _oAuthAPI As SOLMELIN.oAuth.oAuthAPI = New SOLMELIN.oAuth.oAuthAPI
                Dim _tokenresponse As SOLMELIN.oAuth.tokenResponse
                _tokenresponse = _oAuthAPI.RefreshToken(gHMRCAuthorisationRefreshToken, gmtdBASE_URL, gmtdCLIENT_ID, gmtdCLIENT_SECRET, gmtdCALLBACK_URL)
                gHMRCAuthorisationAccessToken = _tokenresponse.access_token
                gHMRCAuthorisationRefreshToken = _tokenresponse.refresh_token
                CommonFormsubs.UpdateHMRCAuthorisationsinDB(gHMRCAuthorisationAccessToken, gHMRCAuthorisationRefreshToken)

            Catch ex1 As Exception
                CreateHMRCAuthoriseTask()
            End Try

            Try
                _obligationsResponse = _VATAPI.obligations(gTestSystem, "QUARTERLY_ONE_MET", gmtdBASE_URL, gHMRCAuthorisationAccessToken, gHMRCAuthorisationRefreshToken, gHMRC_VRN, pStartDate, pEndDate, pStatus, Nothing, gDeviceUserGUID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gSerialNumber, pScreenWidth, pScreenHeight, pFormWidth, pFormHeight)
            Catch ex2 As SOLMELIN.HMRC.UnauthorisedException
                ' A second unauthorised response clears both tokens in memory and in the database,
                ' so the next run takes the no-token branch and creates the authorise task. The
                ' result is then Nothing.
                gHMRCAuthorisationAccessToken = Nothing
                gHMRCAuthorisationRefreshToken = Nothing
                CommonFormsubs.UpdateHMRCAuthorisationsinDB(gHMRCAuthorisationAccessToken, gHMRCAuthorisationRefreshToken)
                _obligationsResponse = Nothing

            Catch ex As Exception
                ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(p))
                _obligationsResponse = Nothing
            End Try


        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(p))
            _obligationsResponse = Nothing
        End Try
        Return _obligationsResponse
    End Function

    ''' <summary>
    ''' The task is due now and overdue, so it shows at once. It is created on each run in which
    ''' authority is missing.
    ''' </summary>
    Private Sub CreateHMRCAuthoriseTask()
        Console.Out.WriteLine(Now.ToString & " Unable to Check VAT Status as Authority Not Granted / Expired. Please use the 'Check Status' option on the VAT returns to grant authority")

        Dim tsk As New InsightCommon.Task
        tsk.Type = "M"c
        tsk.Status = "A"
        tsk.TaskDetails = "Unable to Check VAT Status as Authority Not Granted / Expired. Please use the 'Check Status' option on the VAT returns to grant authority"
        tsk.Priority = "H"
        tsk.DueDate = Now
        tsk.Overdue = True
        tsk.AddTask("SYSTEM")
    End Sub

    Private Sub ProcessExchangeRates()

        Console.Out.WriteLine(Now.ToString & " Processsing Exchange Rates")

        Try
            ' The HMRC monthly rates are against sterling, so rates are fetched only when the
            ' default currency is GBP. They are fetched for last month, this month and next month.
            If gDefault_ISOCurrencyCode = "GBP" Then
                DownloadExchangeRates(gDefault_ISOCurrencyCode, Now.Date.AddMonths(-1).ToString("MMyy"))
                DownloadExchangeRates(gDefault_ISOCurrencyCode, Now.Date.ToString("MMyy"))
                DownloadExchangeRates(gDefault_ISOCurrencyCode, Now.Date.AddMonths(1).ToString("MMyy"))
            End If

        Catch ex As Exception
            Console.Out.WriteLine(Now.ToString & " An Error has occurred " & ex.Message)
            Console.Out.WriteLine(ex.Message)
            Console.Out.WriteLine(ex.StackTrace)
            ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(p))
        End Try

    End Sub

    ''' <summary>
    ''' Downloads one month's HMRC rate file and saves a rate for each configured currency.
    ''' </summary>
    Private Sub DownloadExchangeRates(pBaseCurrency As String, pMonthYear As String)

        Dim rates As String = ""
        Dim xmlDoc As System.Xml.XmlDocument
        Dim _provider As System.Globalization.CultureInfo
        Dim PeriodStartDate As Date
        Dim CurrencyCode As String
        Dim _ExchangeRate As SOLMELIN.ExchangeRate
        Dim ExchangeRateValue As Decimal
        Dim _uri As Uri
        Try
            Try
                _uri = New Uri("http://www.hmrc.gov.uk/softwaredevelopers/rates/exrates-monthly-" & pMonthYear & ".xml")

                Dim c As System.Net.WebClient = New NorteVo.RMRWebClient()
                ' Setting Proxy to Nothing makes the request go direct and ignore the system proxy
                ' settings.
                c.Proxy = Nothing
                rates = c.DownloadString(_uri)
            Catch ex As Exception
                ' Any download failure skips this month without logging.
                Exit Sub
            End Try
            xmlDoc = New System.Xml.XmlDocument()
            xmlDoc.LoadXml(rates)

            Dim PeriodStartDateString As String = xmlDoc.SelectSingleNode("/exchangeRateMonthList").Attributes("Period").Value

            _provider = System.Globalization.CultureInfo.InvariantCulture
            ' The first 11 characters of Period are the start date, matching dd/MMM/yyyy, which is
            ' exactly 11 characters long.
            PeriodStartDate = Date.ParseExact(PeriodStartDateString.Substring(0, 11), "dd/MMM/yyyy", _provider)

            ' One ExchangeRate object is reused for every currency, and all four fields are set
            ' before each save.
            _ExchangeRate = New SOLMELIN.ExchangeRate
            ExchangeRateValue = 0

            ' The currencies to fetch are the code 10047 parameters, excluding SubID DEFAULT and
            ' any with a null CharValue.
            For Each _Parameter In gParameters.Where(Function(p) p.Code = SOLMELIN.MyEnums.Parm_ISOCurrencyCodes And p.SubID <> "DEFAULT").ToList
                If _Parameter.CharValue IsNot Nothing Then
                    CurrencyCode = _Parameter.ID
                    Try
                        ' contains() matches a substring of currencyCode, and the first matching
                        ' node is used. A currency not found in the file is saved with rate 0
                        ' rather than skipped.
                        ExchangeRateValue = Decimal.Parse(xmlDoc.SelectSingleNode("/exchangeRateMonthList/exchangeRate[contains(currencyCode,'" & CurrencyCode & "')]/rateNew").InnerText, System.Globalization.CultureInfo.InvariantCulture)
                    Catch ex As Exception
                        ExchangeRateValue = 0
                    End Try
                    _ExchangeRate.EffectiveDate = PeriodStartDate
                    _ExchangeRate.BaseISOCurrencyCode = pBaseCurrency
                    _ExchangeRate.ISOCurrencyCode = CurrencyCode
                    _ExchangeRate.Rate = ExchangeRateValue
                    _ExchangeRate.AddUpdate(gConn, gUser.ID)
                End If
            Next
        Catch ex As Exception
            Console.Out.WriteLine(Now.ToString & " An Error has occurred " & ex.Message)
            Console.Out.WriteLine(ex.Message)
            Console.Out.WriteLine(ex.StackTrace)
            ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(InsightBatch.p))
        End Try

    End Sub

    Private Function ProcessSMSMOTReminderNotifications() As Boolean

        Console.Out.WriteLine(Now.ToString & " Processing SMS MOT Reminder Notifications")

        If gSMSProvider = "None" Then
            Console.Out.WriteLine(Now.ToString & " SMS MOT Reminder Notifications not processed as No SMS Provider setup ")
            Return True
        End If

        ' Parameter 10082 / MOTReminder must exist. If it is missing, reading TextValue throws
        ' outside any Try here.
        Dim SMSTemplate As String = gParameters.FirstOrDefault(Function(p) p.Code = SOLMELIN.MyEnums.Parm_SMSMessages And p.ID = "MOTReminder").TextValue
        If String.IsNullOrWhiteSpace(SMSTemplate) Then
            Console.Out.WriteLine(Now.ToString & " SMS MOT Reminder Notifications not processed as No SMS Template setup ")
            Return True
        End If

        Dim Mobile As String = ""
        ' Runs first, so reminders set back to Active are already saved when the due list is read.
        Call SetExpiredAndUncovertedBacktoActive()

        Dim _SMSReminders As DataTable = New SOLMELIN.SMSSubscription().GetDueSMSMessages(gConn, "MOTReminder")

        For Each _row As DataRow In _SMSReminders.Rows
            Dim _SMSSub As New SOLMELIN.SMSSubscription
            Try

                _SMSSub.ID = _row("ID")
                If _row("EventDate") IsNot Nothing AndAlso _row("EventDate") IsNot System.DBNull.Value Then
                    _SMSSub.EventDate = _row("EventDate")
                Else
                    Console.Out.WriteLine(Now.ToString & "  Process SMS Notifications - Start Date IS NULL. Type is " & _row("EventDate").GetType().ToString)
                    Continue For
                End If
                If _row("VRN") IsNot Nothing AndAlso _row("VRN") IsNot System.DBNull.Value Then
                    _SMSSub.VRN = _row("VRN")
                Else
                    Console.Out.WriteLine(Now.ToString & "  Process SMS Notifications - VRN IS NULL. Type is " & _row("VRN").GetType().ToString)
                    Continue For
                End If
                If _row("Make") IsNot Nothing AndAlso _row("Make") IsNot System.DBNull.Value Then
                    _SMSSub.Make = _row("Make")
                Else
                    Console.Out.WriteLine(Now.ToString & "  Process SMS Notifications - Make IS NULL. Type is " & _row("Make").GetType().ToString)
                End If
                If _row("Model") IsNot Nothing AndAlso _row("Model") IsNot System.DBNull.Value Then
                    _SMSSub.Model = _row("Model")
                Else
                    Console.Out.WriteLine(Now.ToString & "  Process SMS Notifications - Model IS NULL. Type is " & _row("Model").GetType().ToString)
                End If
                If _row("Name") IsNot Nothing AndAlso _row("Name") IsNot System.DBNull.Value Then
                    _SMSSub.Name = _row("Name")
                Else
                    Console.Out.WriteLine(Now.ToString & "  Process SMS Notifications - Name IS NULL. Type is " & _row("Name").GetType().ToString)
                End If
                If _row("Mobile") IsNot Nothing AndAlso _row("Mobile") IsNot System.DBNull.Value Then
                    Mobile = _row("Mobile")
                    ' Only numbers starting 07 or 447 are treated as UK mobiles. Others are
                    ' skipped without sending.
                    If Mobile.StartsWith("07") Or Mobile.StartsWith("447") Then
                        _SMSSub.Mobile = _row("Mobile")
                    Else
                        Console.Out.WriteLine(Now.ToString & "  SMS Not Sent - Number is not a mobile number " & Mobile & " (" & _SMSSub.VRN & ")")
                        Continue For
                    End If
                Else
                    Console.Out.WriteLine(Now.ToString & "  Process SMS Notifications - Mobile IS NULL. Type is " & _row("Mobile").GetType().ToString)
                    Continue For
                End If
                If _row("Status") IsNot Nothing AndAlso _row("Status") IsNot System.DBNull.Value Then
                    _SMSSub.Status = _row("Status")
                End If
                If _row("Type") IsNot Nothing AndAlso _row("Type") IsNot System.DBNull.Value Then
                    _SMSSub.Type = _row("Type")
                End If
                If _row("LinkedJobID") IsNot Nothing AndAlso _row("LinkedJobID") IsNot System.DBNull.Value Then
                    _SMSSub.LinkedJobID = _row("LinkedJobID")
                End If
                If _row("LinkedClientID") IsNot Nothing AndAlso _row("LinkedClientID") IsNot System.DBNull.Value Then
                    _SMSSub.LinkedClientID = _row("LinkedClientID")
                End If
                If _row("FirstReminder") IsNot Nothing AndAlso _row("FirstReminder") IsNot System.DBNull.Value Then
                    _SMSSub.FirstReminder = _row("FirstReminder")
                End If
                If _row("FirstReminderDate") IsNot Nothing AndAlso _row("FirstReminderDate") IsNot System.DBNull.Value Then
                    _SMSSub.FirstReminderDate = _row("FirstReminderDate")
                End If
                If _row("SecondReminderDate") IsNot Nothing AndAlso _row("SecondReminderDate") IsNot System.DBNull.Value Then
                    _SMSSub.SecondReminderDate = _row("SecondReminderDate")
                End If

                ' LastSentDate is saved only when SendMessage returns True.
                If SendMessage(SMSTemplate, _SMSSub) Then
                    TotalMessagesSent += 1
                    _SMSSub.LastSentDate = Now
                    _SMSSub.AddUpdate(gConn, gUser.ID)
                    Console.Out.WriteLine(Now.ToString & " SMS Messages Sent: " & _SMSSub.ID.ToString & " " & _SMSSub.VRN)

                End If

            Catch ex As Exception
                Console.Out.WriteLine(Now.ToString & " An Error has occurred " & ex.Message)
                Console.Out.WriteLine(ex.Message)
                Console.Out.WriteLine(ex.StackTrace)
                ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(InsightBatch.p))
            End Try

        Next

        Console.Out.WriteLine(Now.ToString & " SMS Messages Sent: " & TotalMessagesSent.ToString)

        ' The warning email is sent whenever the count is zero, including runs where no reminder
        ' was due.
        If TotalMessagesSent > 0 Then
            CommonFormsubs.SendEmailNotification("Insight SMS Confirmation - " & gCompanyName & " " & gUserName, Now.ToString & " : " & TotalMessagesSent.ToString & " SMS Messages Sent", gNotificationsGeneralEmailAddressList)
        Else
            CommonFormsubs.SendEmailNotification("***WARNING*** Insight SMS Confirmation - " & gCompanyName & " " & gUserName, Now.ToString & " :  No SMS Messages Sent. Please contact support to check process is working correctly.", gNotificationsGeneralEmailAddressList)
        End If

        If SMSCreditsUnavilableCount > 0 Then
            Console.Out.WriteLine(Now.ToString & " Insight SMS Send Failure. SMS Credits not Available. Please top up urgently.: " & SMSCreditsUnavilableCount.ToString)
            CommonFormsubs.SendEmailNotification("***ERROR*** Insight SMS Failure - " & gCompanyName & " " & gUserName, Now.ToString & " : Insight SMS Send Failure. SMS Credits not Available. Please top up urgently. " & SMSCreditsUnavilableCount.ToString & " SMS messages could not be sent", gNotificationsGeneralEmailAddressList)
        End If

        Return True
    End Function

    ''' <summary>
    ''' Reactivates expired MOT reminders, or archives them, using a DVLA lookup. It logs counts of
    ''' reactivated, archived and skipped rows.
    ''' </summary>
    Private Function SetExpiredAndUncovertedBacktoActive() As Boolean

        Dim ReActivatedCount As Integer
        Dim ArchivedCount As Integer
        Dim ErrorSkippedCount As Integer

        Console.Out.WriteLine(String.Concat(Now.ToString, "Reactivating Expirdted SMS MOT Reminder that have not converted to Jobs"))

        Dim _SMSReminders As DataTable = New SOLMELIN.SMSSubscription().GetExpiredAndUncovertedMOTReminders(gConn, "MOTReminder")

        Dim Mobile As String = ""
        Dim VDetails As New NorteVo.VehicleAPI.VehicleDetails
        Dim VAPI As New NorteVo.VehicleAPI

        For Each _row As DataRow In _SMSReminders.Rows
            Dim _SMSSub As New SOLMELIN.SMSSubscription
            Dim TryCount As Integer

            ' Each row processed here is saved as an Active MOT reminder unless it is archived
            ' below.
            _SMSSub.Status = "Active"
            _SMSSub.Type = "MOTReminder"

            Try
                _SMSSub.ID = _row("ID")
                If _row("VRN") IsNot Nothing AndAlso _row("VRN") IsNot System.DBNull.Value Then
                    _SMSSub.VRN = _row("VRN")
                Else
                    ErrorSkippedCount += 1
                    Console.Out.WriteLine(Now.ToString & "  Process SMS Notifications - VRN IS NULL. Type is " & _row("VRN").GetType().ToString)
                    Continue For
                End If
                If _row("Mobile") IsNot Nothing AndAlso _row("Mobile") IsNot System.DBNull.Value Then
                    Mobile = _row("Mobile")
                    If Mobile.StartsWith("07") Or Mobile.StartsWith("447") Then
                        _SMSSub.Mobile = _row("Mobile")
                    Else
                        ErrorSkippedCount += 1
                        Console.Out.WriteLine(Now.ToString & "  SMS Not Sent - Number is not a mobile number " & Mobile & " (" & _SMSSub.VRN & ")")
                        Continue For
                    End If
                Else
                    ErrorSkippedCount += 1
                    Console.Out.WriteLine(Now.ToString & "  Process SMS Notifications - Mobile IS NULL. Type is " & _row("Mobile").GetType().ToString)
                    Continue For
                End If

                'get vehicle details from VRN SMS
                TryCount = 0
                ' The lookup is retried once, after a 60-second wait, when it returns no VRN. A
                ' second empty result skips the row unsaved. TryCount goes up only after a call
                ' that did not throw.
                While True
                    Try
                        Dim Country As String = "GBR"
                        ' A VRN of 2 to 3 digits, then 1 to 2 letters, then 1 to 6 digits is
                        ' looked up as Irish, for example 12D345. All other VRNs are looked up as
                        ' British.
                        If New System.Text.RegularExpressions.Regex("^\d{2,3}[A-Za-z]{1,2}\d{1,6}$").IsMatch(_SMSSub.VRN) Then
                            Country = "IRL"
                        End If
                        VDetails = VAPI.LookupVehicle(gTestSystem, "DVLA", Country, _SMSSub.VRN.Trim)
                        TryCount += 1
                        If VDetails.vrn = Nothing Then
                            If TryCount > 1 Then
                                ErrorSkippedCount += 1
                                Console.Out.WriteLine(Now.ToString & "VRN " & _SMSSub.VRN & "   Error Getting Vehicle Details  Try Count:" & TryCount.ToString & " Giving Up")
                                Continue For
                            Else
                                Console.Out.WriteLine(Now.ToString & "VRN " & _SMSSub.VRN & "  Error Getting Vehicle Details. Waiting a minute and trying again. Try Count:" & TryCount.ToString)
                                System.Threading.Thread.Sleep(60000)
                                Continue While
                            End If

                        End If
                        ' A lookup that returns a VRN but no make counts as a vehicle no longer on
                        ' the road. The reminder is archived with its old event date.
                        If VDetails.make = Nothing Then
                            Console.Out.WriteLine(Now.ToString & "VRN " & _SMSSub.VRN & "  Vehicle Not Found, so assuming it's no longer on the road")
                            _SMSSub.Status = "Archived"
                            If Not _row("EventDate") Is Nothing AndAlso Not _row("EventDate") Is DBNull.Value Then
                                _SMSSub.EventDate = _row("EventDate")
                            End If
                            ArchivedCount += 1
                            Exit While
                        Else
                            _SMSSub.Make = VDetails.make
                            _SMSSub.Model = VDetails.model
                            If VDetails.MOTExpiryDate IsNot Nothing Then
                                ' The expiry date is tried as "d MMMM yyyy", then as "yyyy-MM-dd",
                                ' in the current culture. A failed parse leaves EventDate at its
                                ' default, which the Nothing check below catches.
                                If Not Date.TryParseExact(VDetails.MOTExpiryDate, "d MMMM yyyy", Nothing, Globalization.DateTimeStyles.None, _SMSSub.EventDate) Then
                                    Date.TryParseExact(VDetails.MOTExpiryDate, "yyyy-MM-dd", Nothing, Globalization.DateTimeStyles.None, _SMSSub.EventDate)
                                End If
                            End If
                            If _SMSSub.EventDate = Nothing Then
                                ErrorSkippedCount += 1
                                Console.Out.WriteLine(Now.ToString & "VRN " & _SMSSub.VRN & "  Error Getting MOT Expirty from Vehicle Details : " & VDetails.MOTExpiryDate)
                                Continue For
                            End If
                            ' A MOT expiry more than a year ago archives the reminder instead of
                            ' reactivating it.
                            If _SMSSub.EventDate.AddYears(1) < Now Then
                                Console.Out.WriteLine(Now.ToString & "VRN " & _SMSSub.VRN & "  MOT Expiry more than 12 months ago, so assuming it's no longer on the road: " & VDetails.MOTExpiryDate)
                                _SMSSub.Status = "Archived"
                                ArchivedCount += 1
                                Exit While
                            Else
                                ReActivatedCount += 1
                                Exit While
                            End If

                        End If
                    Catch ex As Exception
                        Console.Out.WriteLine(Now.ToString & "VRN " & _SMSSub.VRN & "  Error Getting Vehicle Details " & ex.Message)
                        ' Only an exception message containing NotFound archives the reminder. Any
                        ' other error skips the row without saving it.
                        If ex.Message.Contains("NotFound") Then
                            Console.Out.WriteLine(Now.ToString & "VRN " & _SMSSub.VRN & "  Vehicle Not Found, so assuming it's no longer on the road")
                            _SMSSub.Status = "Archived"
                            If Not _row("EventDate") Is Nothing AndAlso Not _row("EventDate") Is DBNull.Value Then
                                _SMSSub.EventDate = _row("EventDate")
                            End If
                            ArchivedCount += 1
                            Exit While
                        Else
                            ErrorSkippedCount += 1
                            ' Continue For leaves both the While loop and this row, and moves to
                            ' the next reminder.
                            Continue For
                        End If
                    End Try
                End While
                If Not _row("Name") Is Nothing AndAlso Not _row("Name") Is DBNull.Value Then
                    _SMSSub.Name = _row("Name")
                Else
                    Console.Out.WriteLine(Now.ToString & "  Process SMS Notifications - Name IS NULL. Type is " & _row("Name").GetType().ToString)
                End If

                If Not _row("LinkedJobID") Is Nothing AndAlso Not _row("LinkedJobID") Is DBNull.Value Then
                    _SMSSub.LinkedJobID = _row("LinkedJobID")
                End If
                If Not _row("LinkedClientID") Is Nothing AndAlso Not _row("LinkedClientID") Is DBNull.Value Then
                    _SMSSub.LinkedClientID = _row("LinkedClientID")
                End If
                If Not _row("LastSentDate") Is Nothing AndAlso Not _row("LastSentDate") Is DBNull.Value Then
                    _SMSSub.LastSentDate = _row("LastSentDate")
                End If

                ' Each row that gets this far is saved once, as Active or Archived.
                _SMSSub.AddUpdate(gConn, gUser.ID)

                Console.Out.WriteLine(Now.ToString & " SMS Reactivating / Archiving " & _SMSSub.ID.ToString & " " & _SMSSub.VRN & " MOT Expiry: " & _SMSSub.EventDate.ToShortDateString & " Status: " & _SMSSub.Status)

            Catch ex As Exception
                Console.Out.WriteLine(Now.ToString & " An Error has occurred " & ex.Message)
                Console.Out.WriteLine(ex.Message)
                Console.Out.WriteLine(ex.StackTrace)
                ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(p))
            End Try

        Next
        Console.Out.WriteLine(Now.ToString & " ReActivated Count : " & ReActivatedCount.ToString)
        Console.Out.WriteLine(Now.ToString & " Archived Count : " & ArchivedCount.ToString)
        Console.Out.WriteLine(Now.ToString & " Error / Skipped Count : " & ErrorSkippedCount.ToString)

        Return True
    End Function

    ''' <summary>
    ''' Sends one reminder and records an audit entry and, where linked, a history entry. Returns
    ''' True unless an exception occurs.
    ''' </summary>
    Private Function SendMessage(pSMSMessageTemplate As String, pSMSSubscription As SOLMELIN.SMSSubscription) As Boolean
        Dim _SMSUtils As New NorteVo.SMSUtils
        Dim _SMSAudit As New SOLMELIN.SMSAudit()
        Dim _SMSBalance As Decimal = -999
        Try

            If gSMSProvider = "Clockwork" Then
                _SMSUtils.CheckBalance(gSMSPassword, True)
            ElseIf gSMSProvider = "DynMark" Then
                _SMSUtils.CheckCreditDynMark(gSMSUserName, gSMSPassword, True)
            ElseIf gSMSProvider = "dotdigital" Then
                _SMSUtils.CheckCreditSdotdigital(gSMSUserName, gSMSPassword, True)
            End If
            Dim SMSMessage As String = pSMSMessageTemplate
            SMSMessage = SMSMessage.Replace("{VRN}", pSMSSubscription.VRN)
            SMSMessage = SMSMessage.Replace("{Make}", pSMSSubscription.Make)
            SMSMessage = SMSMessage.Replace("{Model}", pSMSSubscription.Model)
            ' Passing Nothing to String.Replace removes the placeholder, so a missing make or
            ' model leaves a gap in the text.
            SMSMessage = SMSMessage.Replace("{EventDate}", pSMSSubscription.EventDate.ToString("d MMM yyyy"))

            Dim SMSOriginator As String = gSMSOriginator

            Dim SMSTo As String = pSMSSubscription.Mobile
            ' Numbers are converted to international form before spaces are removed. For example,
            ' 07700 900123 becomes 447700900123.
            If SMSTo.StartsWith("0") Then
                SMSTo = "44" + SMSTo.Substring(1)
            End If
            SMSTo = SMSTo.Replace(" ", "")

            Dim SMSMessageID As String = ""

            If gSMSProvider = "Clockwork" Then
                SMSMessageID = _SMSUtils.SendSMS(gSMSUserName, SMSTo, SMSMessage, SMSOriginator)
            ElseIf gSMSProvider = "DynMark" Then
                SMSMessageID = _SMSUtils.SendSMSDynMark(gSMSUserName, gSMSPassword, SMSTo, SMSMessage, SMSOriginator)
            ElseIf gSMSProvider = "dotdigital" Then
                SMSMessageID = _SMSUtils.SendSMSdotdigital(gSMSAPIID, gSMSToken, SMSTo, SMSMessage, SMSOriginator)
            End If

            _SMSAudit.SMSSubscriptionID = pSMSSubscription.ID
            _SMSAudit.Action = "SMS Sent - " & pSMSSubscription.FirstReminder & " Reminder"
            _SMSAudit.Add(gConn, gUser.ID)

            ' A history entry is written against the job (type "J") when a job is linked.
            ' Otherwise it is written against the client (type "S") with JobID 0.
            If pSMSSubscription.LinkedJobID <> Nothing Or pSMSSubscription.LinkedClientID IsNot Nothing Then
                Dim HistoryEvent As New SOLMELIN.HistoryEvent
                If pSMSSubscription.LinkedJobID <> Nothing Then
                    HistoryEvent.OrgId = pSMSSubscription.LinkedClientID
                    HistoryEvent.JobID = pSMSSubscription.LinkedJobID
                    HistoryEvent.TypeofEntry = "J"
                ElseIf pSMSSubscription.LinkedClientID IsNot Nothing Then
                    HistoryEvent.OrgId = pSMSSubscription.LinkedClientID
                    HistoryEvent.JobID = 0
                    HistoryEvent.TypeofEntry = "S"
                End If
                HistoryEvent.UserID = gUser.ID
                HistoryEvent.Narrative = "SMS Sent to " & SMSTo & " Message ID: " & SMSMessageID & Environment.NewLine & "Message: " & SMSMessage
                HistoryEvent.FileName = Nothing
                HistoryEvent.AddHistoryRecord(gConn, Nothing, Nothing, gUser.ID)
                HistoryEvent = Nothing
            End If


        Catch ex As Exception
            If ex.Message.StartsWith("SMS credits not available") Then SMSCreditsUnavilableCount += 1
            Console.Out.WriteLine(Now.ToString & " An Error has occurred " & ex.Message)
            Console.Out.WriteLine(ex.Message)
            Console.Out.WriteLine(ex.StackTrace)
            ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(p))
            Return False
        End Try
        Return True
    End Function

    Private Sub ProcessEPOSImports()
        Console.Out.WriteLine(Now.ToString & " Processing EPOS Imports ")

        Try
            If gAutoImportEPOSData = False Then
                Return
            End If

            Console.Out.WriteLine(Now.ToString & " Importing EPOS Data from " & gImportEPOSSystem)

            ' Before 16:00 the import is for yesterday; from 16:00 it is for today. For example, a
            ' 02:00 run imports the previous day.
            Dim ImportDate As Date = Date.Today.Date
            If Now.Hour < 16 Then
                ImportDate = Date.Today.Date.AddDays(-1)
            End If

            Dim _EPOSData As New WeeklySalesSummaryData
            Dim _NEWEPOSData As New WeeklySalesSummaryData

            _EPOSData = CommonFormsubs.GetWeeklySalesSummaryData(gDefaultBranchID, ImportDate, ImportDate, " ", "V"c)

            'Get Tills Data For Period
            If gImportEPOSSystem = "ITS" Then
                _NEWEPOSData = CommonFormsubs.GetITSZReadsForWeek(gDefaultBranchID, ImportDate, ImportDate, gDefault_ISOCurrencyCode)
            ElseIf gImportEPOSSystem = "3POS" Then
                _NEWEPOSData = CommonFormsubs.Get3POSDataForWeek(gDefaultBranchID, ImportDate, ImportDate, gDefault_ISOCurrencyCode)
            Else
                Console.Out.WriteLine(Now.ToString & " EPOS Import Type not supported. Please check and update the EPOS Import Type in System Parameters")
                Exit Sub
            End If

            ProcessMemoEntries(ImportDate, "Cheque", "Cheque Sales", _EPOSData.ChequeEntries, _NEWEPOSData.ChequeEntries)
            ProcessMemoEntries(ImportDate, "Account", "Account Sales", _EPOSData.AccountEntries, _NEWEPOSData.AccountEntries)
            ProcessMemoEntries(ImportDate, "Coupon", "Coupon Sales", _EPOSData.CouponEntries, _NEWEPOSData.CouponEntries)
            ProcessMemoEntries(ImportDate, "CashSale", "Cash Sales", _EPOSData.CashSaleEntries, _NEWEPOSData.CashSaleEntries)
            ProcessMemoEntries(ImportDate, "CardSale", "Card Sales", _EPOSData.CardSaleEntries, _NEWEPOSData.CardSaleEntries)
            ProcessMemoEntries(ImportDate, "AccPymtRcd", "Account Payments Received", _EPOSData.AccountPaymentEntries, _NEWEPOSData.AccountPaymentEntries)
            ProcessMemoEntries(ImportDate, "NetSales", "Net Sales", _EPOSData.NetSalesEntries, _NEWEPOSData.NetSalesEntries)

            Dim _DeptSalesData As New WeeklySalesSummaryData
            If gImportEPOSSystem = "ITS" Then
                _DeptSalesData = CommonFormsubs.GetITSDailyDeptSalesWeek(gDefaultBranchID, gDefault_ISOCurrencyCode, ImportDate, ImportDate)
            ElseIf gImportEPOSSystem = "3POS" Then
                ' For 3POS, the department sales come from the data already fetched above.
                _DeptSalesData = _NEWEPOSData
            End If

            CommonFormsubs.ImportAndSaveEPOSSalesData(gDefaultBranchID, ImportDate, 7, _NEWEPOSData.NetSalesEntries, _DeptSalesData.DeptSaleEntries)

        Catch ex As Exception
            Console.Out.WriteLine(Now.ToString & " An Error has occurred " & ex.Message)
            Console.Out.WriteLine(ex.Message)
            Console.Out.WriteLine(ex.StackTrace)
            ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(p))
        End Try

    End Sub

    ''' <summary>
    ''' Saves imported memo entries for one date and entry type.
    ''' </summary>
    Private Sub ProcessMemoEntries(pDate As Date, pTypeOfEntry As String, pDescription As String, pExistingData As List(Of MemoEntry), pImportedData As List(Of MemoEntry))
        Console.Out.WriteLine(Now.ToString & " Processing MemoEntries ")
        Dim ExistingGrossAmount As Decimal = 0
        ' The first existing entry for the date decides. A gross of 0 counts as no entry, so the
        ' date is imported again.
        For Each _entry In pExistingData
            If _entry.EntryDate = pDate Then
                ExistingGrossAmount = _entry.GrossAmount
                Exit For
            End If
        Next

        If ExistingGrossAmount = 0 Then
            ' Only the first imported entry for the date is saved before returning.
            For Each _entry In pImportedData
                If _entry.EntryDate = pDate Then
                    _entry.BranchID = gDefaultBranchID
                    _entry.TypeOfEntry = pTypeOfEntry
                    _entry.Description = pDescription
                    _entry.Update(gUser.ID, gDefault_ISOCurrencyCode)
                    Exit Sub
                End If
            Next
        End If

    End Sub

    Private Function ProcessQuotations() As Boolean
        Console.Out.WriteLine(Now.ToString & " Processing Quotations ")
        Dim QuotesDueToExpire As Integer = 0

        Try
            Dim _ExpiringQuotes = CommonFormsubs.ExpireQuotations()
            For Each _row As DataRow In _ExpiringQuotes.Rows
                QuotesDueToExpire += 1

                Dim QuoteID As Integer = _row("ID")
                Dim ClientID As String = _row("ClientID").ToString
                Dim ExpiryDate As Date = _row("ExpiryDate")

                Dim tsk As New InsightCommon.Task
                tsk.Type = "I"c
                tsk.Status = "A"
                tsk.TaskDetails = "Quote " & QuoteID.ToString & " Due to Expire Soon"
                tsk.Priority = "H"
                tsk.LinkedReference = ClientID
                tsk.DueDate = ExpiryDate
                tsk.Overdue = True
                tsk.AddTask("SYSTEM")
            Next
        Catch ex As Exception
            Console.Out.WriteLine(Now.ToString & " An Error has occurred " & ex.Message)
            Console.Out.WriteLine(ex.Message)
            Console.Out.WriteLine(ex.StackTrace)
            ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(p))
        End Try

        Console.Out.WriteLine(Now.ToString & " Quotes Due to Expire Soon " & QuotesDueToExpire.ToString)
        Return True
    End Function

    ''' <summary>
    ''' Keeps billing or inspection recurrences in line with their job's status, and recalculates
    ''' the job's next date from the recurrence.
    ''' </summary>
    Private Function ProcessAppointments(pAppointmentType As String, pCreateAppointmentDueTasks As Boolean, pDueTaskNarrative As String) As Boolean

        Console.Out.WriteLine(Now.ToString & " Processing " & pAppointmentType & " Appointments")

        Dim AppointmentProcessedCount As Integer = 0
        Dim Appt As New InsightCommon.Appointment
        ' One RecurrenceInfo is reused across rows. FromXml below reloads it for each appointment.
        Dim RecurrenceInfo As New RecurrenceInfo

        Try

            Dim _AppointmentsDt As DataTable = CommonFormsubs.ReadAppointments(0, Nothing, pAppointmentType)
            For Each _row As DataRow In _AppointmentsDt.Rows
                Try

                    Dim job As New InsightCommon.Job
                    AppointmentProcessedCount += 1
                    Appt = New InsightCommon.Appointment
                    Appt.UniqueID = _row("UniqueId")

                    If _row("Type") IsNot Nothing AndAlso _row("Type") IsNot System.DBNull.Value Then Appt.Type = _row("Type")

                    Appt.StartDate = _row("StartDate")
                    Appt.EndDate = _row("EndDate")
                    Appt.AllDay = _row("AllDay")
                    Appt.Subject = _row("Subject").ToString
                    If _row("Location") IsNot Nothing AndAlso _row("Location") IsNot System.DBNull.Value Then Appt.Location = _row("Location").ToString

                    Appt.Description = _row("Description").ToString
                    Appt.Status = _row("Status")
                    Appt.Label = _row("Label")
                    If _row("ResourceID") IsNot Nothing AndAlso _row("ResourceID") IsNot System.DBNull.Value Then Appt.ResourceID = _row("ResourceID")
                    If _row("ReminderInfo") IsNot Nothing AndAlso _row("ReminderInfo") IsNot System.DBNull.Value Then Appt.ReminderInfo = _row("ReminderInfo").ToString
                    If _row("RecurrenceInfo") IsNot Nothing AndAlso _row("RecurrenceInfo") IsNot System.DBNull.Value Then Appt.RecurrenceInfo = _row("RecurrenceInfo").ToString
                    If _row("OutLookEntryID") IsNot Nothing AndAlso _row("OutLookEntryID") IsNot System.DBNull.Value Then Appt.OutLookEntryID = _row("OutLookEntryID").ToString
                    If _row("Custom_AppointmentType") IsNot Nothing AndAlso _row("Custom_AppointmentType") IsNot System.DBNull.Value Then Appt.Custom_AppointmentType = _row("Custom_AppointmentType").ToString
                    If _row("Custom_SubType") IsNot Nothing AndAlso _row("Custom_SubType") IsNot System.DBNull.Value Then Appt.Custom_SubType = _row("Custom_SubType").ToString
                    If _row("Custom_LinkedID") IsNot Nothing AndAlso _row("Custom_LinkedID") IsNot System.DBNull.Value Then Appt.Custom_LinkedID = _row("Custom_LinkedID").ToString
                    If _row("Custom_BranchID") IsNot Nothing AndAlso _row("Custom_BranchID") IsNot System.DBNull.Value Then Appt.Custom_BranchID = _row("Custom_BranchID")

                    ' Only appointments with a positive ID, recurrence XML and a linked job are
                    ' handled.
                    If Appt.UniqueID > 0 AndAlso
                         Appt.RecurrenceInfo IsNot Nothing AndAlso Appt.RecurrenceInfo <> "" AndAlso
                         Appt.Custom_LinkedID <> "" Then

                        job.Id = Appt.Custom_LinkedID
                        RecurrenceInfo.FromXml(Appt.RecurrenceInfo)
                        ' Result -9 skips the appointment. Result 0 (no such job) ends the recurrence
                        ' now and saves the appointment.
                        Dim Result = job.TryLock(gUser.ID)
                        Select Case Result
                            Case Is = -9
                                Console.Out.WriteLine(Now.ToString & " Job " & job.Id.ToString & " is currently being used by user so ignored")
                                Continue For

                            Case Is = 0
                                Console.Out.WriteLine(Now.ToString & " Job " & job.Id.ToString & "  is not on the database. Set the " & pAppointmentType & " recurrence end date from " & RecurrenceInfo.End.ToShortDateString & " to " & Date.Now.ToShortDateString)
                                RecurrenceInfo.End = Date.Now
                                Appt.RecurrenceInfo = RecurrenceInfo.ToXml
                                Appt.Update(gConn)
                                Continue For

                        End Select
                        job.Read(gUser.ID, Nothing)

                        ' For an active job, a recurrence that has ended is reopened with no end
                        ' date, and a start in the future is pulled back to now.
                        If job.Status = "Active" Then
                            If RecurrenceInfo.End < Date.Now Then
                                Console.Out.WriteLine(Now.ToString & " Job " & job.Id.ToString & " Active but " & pAppointmentType & " recurrence not active. End Date Changed from " & RecurrenceInfo.End.ToShortDateString & " to " & Date.Now.ToShortDateString)

                                RecurrenceInfo.End = Date.MaxValue
                                Appt.RecurrenceInfo = RecurrenceInfo.ToXml
                                Appt.Update(gConn)
                            End If
                            If RecurrenceInfo.Start > Date.Now Then

                                Console.Out.WriteLine(Now.ToString & " Job " & job.Id.ToString & " Active but " & pAppointmentType & " recurrence not active. Start Date Changed from " & RecurrenceInfo.Start.ToShortDateString & " to " & Date.Now.ToShortDateString)

                                RecurrenceInfo.Start = Date.Now
                                Appt.RecurrenceInfo = RecurrenceInfo.ToXml
                                Appt.Update(gConn)
                            End If
                        Else
                            ' For an inactive job, a recurrence still running is ended now.
                            If RecurrenceInfo.End > Date.Now Then

                                Console.Out.WriteLine(Now.ToString & " Job " & job.Id.ToString & " Not Active but " & pAppointmentType & " recurrence end active. End Date Changed from " & RecurrenceInfo.End.ToShortDateString & " to " & Date.Now.ToShortDateString)

                                RecurrenceInfo.End = Date.Now
                                Appt.RecurrenceInfo = RecurrenceInfo.ToXml
                                Appt.Update(gConn)
                            End If
                        End If

                        If job.Status = "Active" Then
                            Dim LastCreationDate As Date = Now.Date
                            Dim DueDate As Date
                            ' Billing follows the same start rule as recurring payments: from the
                            ' recurrence start or yesterday on the first run, otherwise the day
                            ' after the last billing.
                            If pAppointmentType = "Billing" Then
                                If job.LastBillingDate = Nothing Then
                                    If RecurrenceInfo.Start > Now.Date Then
                                        LastCreationDate = RecurrenceInfo.Start
                                    Else
                                        LastCreationDate = Now.Date.AddDays(-1)
                                    End If
                                Else
                                    LastCreationDate = job.LastBillingDate.AddDays(1)
                                End If
                                DueDate = CommonFormsubs.CalculateDuedate(Appt.RecurrenceInfo, LastCreationDate)
                                ' The job is updated only when the recalculated date differs from
                                ' the stored one.
                                If job.NextBillingDate <> DueDate Then
                                    Console.Out.WriteLine(Now.ToString & "Job " & job.Id.ToString & " Changed Next " & pAppointmentType & " Date from " & job.NextBillingDate.ToShortDateString & " to " & DueDate.ToShortDateString)
                                    job.NextBillingDate = DueDate
                                    job.Update(gUser.ID, Nothing, False, gEnableMeasurements)
                                End If
                            Else
                                ' Inspection always counts from the day after the last inspection
                                ' and has no separate first-run case.
                                LastCreationDate = job.LastInspectionDate.AddDays(1)
                                DueDate = CommonFormsubs.CalculateDuedate(Appt.RecurrenceInfo, LastCreationDate)
                                If job.NextInspectionDate <> DueDate Then
                                    Console.Out.WriteLine(Now.ToString & " Job " & job.Id.ToString & " Changed Next " & pAppointmentType & " Date from " & job.NextInspectionDate.ToShortDateString & " to " & DueDate.ToShortDateString)
                                    job.NextInspectionDate = DueDate
                                    job.Update(gUser.ID, Nothing, False, gEnableMeasurements)
                                End If
                            End If
                            ' The calendar entry is saved for every active job on each run,
                            ' whether or not its date changed.
                            CommonFormsubs.SaveRecurringCalendarEntry(0, Appt.RecurrenceInfo, Appt, pAppointmentType, Nothing, job.Id.ToString, Appt.Subject)

                            ' A due task is added for each active job on every run while the flag
                            ' is set.
                            If pCreateAppointmentDueTasks Then
                                CommonFormsubs.SaveAppointmentTask(job.OrgId, pDueTaskNarrative & ": " & Appt.Subject, DueDate)
                            End If
                        End If
                        job.UnLock()
                    End If
                Catch ex As Exception
                    ' Appt is declared outside the loop so its ID is still available for this
                    ' message.
                    Console.Out.WriteLine(Now.ToString & " An Error has occurred Processing Appointment Type" & pAppointmentType & "Appointment ID " & Appt.UniqueID.ToString & " " & ex.Message)
                    Console.Out.WriteLine(ex.Message)
                    Console.Out.WriteLine(ex.StackTrace)
                    ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(p))
                End Try
            Next

        Catch ex As Exception
            Console.Out.WriteLine(Now.ToString & " An Error has occurred " & ex.Message)
            Console.Out.WriteLine(ex.Message)
            Console.Out.WriteLine(ex.StackTrace)
            ErrorHandler.UnhandledExceptionHandler(ex, "Insight batch Error.", False, False, "BatchUser", gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, TDES.DecryptString(s), Port, SecureSSL, TDES.DecryptString(u), TDES.DecryptString(p))
        End Try

        Console.Out.WriteLine(Now.ToString & " " & pAppointmentType & " Appointments Processed " & AppointmentProcessedCount.ToString)
        Return True
    End Function

End Module
