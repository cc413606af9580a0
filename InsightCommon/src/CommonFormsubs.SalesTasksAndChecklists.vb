' Shared database helpers for forms: they check for duplicate income credits and payment
' references, find or create a supplier, write and read department sales, and fetch, delete and
' complete tasks. They also read checklist data and users, and delete job sections together with
' their details. Most methods open their own SqlConnection from gConn, run one stored procedure
' with typed parameters, map reader columns by ordinal into objects, and close and dispose
' everything in Finally. Error handling differs: the duplicate checks, supplier lookup, sales read
' and job deletes hand exceptions to ErrorHandler and return a default, while the task, checklist
' and user reads rethrow to the caller. DeleteJobSection deletes each of its JobDetails through
' DeleteJobDetail before deleting the section row, and both functions can share a caller's
' connection and transaction or open and commit their own.
Imports System.Data.SqlClient
Imports SOLMELIN
Imports NorteVo

Partial Public Module CommonFormsubs

    Public Function CreditAlreadyOnDatabase(pMode As String,
                                            pBranchID As Integer,
                                            pBankAccountID As Integer,
                                            pPaymentDate As Date,
                                            pInvoiceDate As Date,
                                            pNarrative As String,
                                            pAmount As Decimal,
                                            pOrgID As String,
                                            pOrgName As String) As Boolean
        Dim vRecCount As Integer = 0
        Dim Sqlconn As SqlConnection = New SqlConnection(gConn)

        Dim myCommand As SqlCommand = Sqlconn.CreateCommand()
        myCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        myCommand.Parameters.Add("@BankAccountID", SqlDbType.Int).Value = pBankAccountID
        ' An unset Date (the type default, equal to Date.MinValue) is sent as SQL NULL. Otherwise
        ' only the date part is passed, so a time of day in the argument does not affect matching.
        If pPaymentDate = #00:00:00# Then
            myCommand.Parameters.Add("@PaymentDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            myCommand.Parameters.Add("@PaymentDate", SqlDbType.DateTime).Value = pPaymentDate.Date
        End If
        myCommand.Parameters.Add("@ValueGross", SqlDbType.Money).Value = pAmount

        If pMode = "Standard" Then 'used by Standard Entry and CSV import
            If pInvoiceDate = #00:00:00# Then
                myCommand.Parameters.Add("@InvoiceDate", SqlDbType.DateTime).Value = DBNull.Value
            Else
                myCommand.Parameters.Add("@InvoiceDate", SqlDbType.DateTime).Value = pInvoiceDate.Date
            End If
            ' In VB string comparison Nothing equals "", so both a missing and an empty narrative
            ' are sent as NULL.
            If pNarrative = vbNullString Then
                myCommand.Parameters.Add("@Ref", SqlDbType.NVarChar, 1024).Value = DBNull.Value
            Else
                myCommand.Parameters.Add("@Ref", SqlDbType.NVarChar, 1024).Value = pNarrative
            End If
            myCommand.CommandText = "uspCheckIncomeExists"
        ElseIf pMode = "Import" Then
            If pOrgID = vbNullString Then
                myCommand.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = DBNull.Value
            Else
                myCommand.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = pOrgID
            End If
            If pOrgName = vbNullString Then
                myCommand.Parameters.Add("@OrgName", SqlDbType.NVarChar, 100).Value = DBNull.Value
            Else
                myCommand.Parameters.Add("@OrgName", SqlDbType.NVarChar, 100).Value = pOrgName
            End If
            myCommand.CommandText = "uspCheckIncomeExistsImport"
        End If

        ' Stored procedure parameters are bound by name, so adding the output parameter after the
        ' mode-specific ones does not matter.
        myCommand.Parameters.Add("@TotalRecs", SqlDbType.Int).Direction = ParameterDirection.Output
        myCommand.CommandType = CommandType.StoredProcedure

        Try
            Sqlconn.Open()
            myCommand.ExecuteNonQuery()
            ' Output parameters are only populated once execution has completed, so the count is
            ' read after ExecuteNonQuery.
            vRecCount = myCommand.Parameters("@TotalRecs").Value
        Catch myerror As Exception
            ErrorHandler.UnhandledExceptionHandler(myerror, , gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            ' Finally also runs when Open or the query fails. Closing a connection that never
            ' opened does not throw, so cleanup is the same on every path.
            Sqlconn.Close()
            Sqlconn.Dispose()
            Sqlconn = Nothing
            myCommand.Dispose()
            myCommand = Nothing
        End Try

        ' Any positive count is treated as a duplicate; for example, 2 matching rows gives True,
        ' while 0 rows or a failed call gives False.
        If vRecCount > 0 Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Returns True when uspCheckPaymentRefExists counts at least one record for this method and
    ''' reference. The reference is trimmed first, so " 123 " and "123" are checked as the same
    ''' value. Trim runs before the Try, so pPaymentRef must not be Nothing.
    ''' </summary>
    Public Function PaymentRefAlreadyOnDatabase(pPaymentMethod As Char, pPaymentRef As String) As Boolean
        Dim vRecCount As Integer = 0
        Dim Sqlconn As SqlConnection = New SqlConnection(gConn)

        Dim myCommand As SqlCommand = Sqlconn.CreateCommand()
        ' pPaymentMethod is sent as a one-character NChar.
        myCommand.Parameters.Add("@PaymentMethod", SqlDbType.NChar, 1).Value = pPaymentMethod
        myCommand.Parameters.Add("@PaymentRef", SqlDbType.NVarChar, 50).Value = pPaymentRef.Trim()
        myCommand.Parameters.Add("@TotalRecs", SqlDbType.Int).Direction = ParameterDirection.Output

        myCommand.CommandText = "uspCheckPaymentRefExists"
        myCommand.CommandType = CommandType.StoredProcedure

        Try
            Sqlconn.Open()
            myCommand.ExecuteNonQuery()
            vRecCount = myCommand.Parameters("@TotalRecs").Value

        Catch myerror As Exception
            ErrorHandler.UnhandledExceptionHandler(myerror, , gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            Sqlconn.Close()
            Sqlconn.Dispose()
            Sqlconn = Nothing
            myCommand.Dispose()
            myCommand = Nothing
        End Try

        If vRecCount > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Resolves an organisation ID from the in-memory gOrganisations list: by ID when pOrgID is
    ''' given, otherwise by exact name. It creates a name-only entity when nothing matches. outType
    ''' and outDepartment are then filled from the organisation's last entry, but only where the
    ''' caller left them as Nothing.
    ''' </summary>
    Public Sub GetSupplierIDByName(pOrgID As String,
                                   pName As String,
                                   pOrgType As String,
                                   ByRef outID As String,
                                   ByRef outType As String,
                                   ByRef outDepartment As String)

        Try

            Dim vListOfOrgs As List(Of BasicOrgDetails) = New List(Of BasicOrgDetails)
            Dim vOrg As OrgLastEntry = New OrgLastEntry
            If String.IsNullOrEmpty(pOrgID) Then
                ' This LINQ name match is exact and case-sensitive, whereas the check below
                ' compares names upper-cased and trimmed.
                vListOfOrgs = (From row In gOrganisations Where row.Name = pName).ToList
            Else
                vListOfOrgs = (From row In gOrganisations Where row.ID = pOrgID).ToList
            End If
            ' A match is accepted only if the first result's name equals pName, ignoring case and
            ' surrounding spaces. For example, an ID lookup returning "North Traders" with pName
            ' "north traders " passes. If the loop has several matches, outID ends up as the ID of
            ' the last one.
            If vListOfOrgs.Count >= 1 AndAlso pName.ToUpper.Trim = vListOfOrgs.Item(0).Name.ToUpper.Trim Then
                Dim vOrganisation As BasicOrgDetails = New BasicOrgDetails
                For Each vOrganisation In vListOfOrgs
                    outID = vOrganisation.ID
                Next
            Else
                ' A new entity is added only when nothing matched. If an ID matched but the names
                ' differ, outID keeps whatever value the caller passed in.
                If vListOfOrgs.Count = 0 Then
                    outID = AddEntityNameOnly(pOrgType, pName, Nothing)
                End If
            End If

            ' Or evaluates both sides. An empty department is enough to trigger the lookup, but
            ' each out value is only overwritten below when it is Nothing, so values the caller
            ' supplied are kept.
            If outType Is Nothing Or outDepartment = vbNullString Then
                ' GetDetails reads using the ID and OrgType assigned just before it, so both must
                ' be set first.
                vOrg.ID = outID
                vOrg.OrgType = "O"c
                vOrg.GetDetails()
                If outType Is Nothing Then
                    If vOrg.LastType Is Nothing Then
                        ' Missing values become "" rather than Nothing, so callers can call string
                        ' methods on the out parameters without a null check.
                        outType = ""
                    Else
                        outType = vOrg.LastType.Trim
                    End If
                End If
                If outDepartment Is Nothing Then
                    If vOrg.LastDepartment IsNot Nothing Then
                        outDepartment = vOrg.LastDepartment.Trim
                    Else
                        outDepartment = ""
                    End If
                End If
            End If
            vListOfOrgs = Nothing
        Catch myError As Exception
            ' Exceptions, including any from AddEntityNameOnly or GetDetails, are reported and not
            ' rethrown. The out parameters keep whatever was assigned before the failure.
            ErrorHandler.UnhandledExceptionHandler(myError, , gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        End Try
    End Sub

    ''' <summary>
    ''' Copies the supplied figures into a DeptSale and saves it with Add. Nothing here validates
    ''' the values or checks that net plus VAT equals gross.
    ''' </summary>
    Public Sub WriteDeptSales(pBranchID As Integer,
                              pDate As Date,
                              pDeptName As String,
                              pGross As Decimal,
                              pNet As Decimal,
                              pVAT As Decimal,
                              pAdjustment As Decimal)

        Dim vDeptSale As DeptSale = New DeptSale

        vDeptSale.BranchID = pBranchID
        vDeptSale.SaleDate = pDate
        vDeptSale.DeptName = pDeptName
        vDeptSale.ValueNet = pNet
        vDeptSale.ValueVAT = pVAT
        vDeptSale.ValueGross = pGross
        vDeptSale.Adjustment = pAdjustment

        ' Persistence and any error handling happen inside DeptSale.Add.
        vDeptSale.Add()

    End Sub
    ''' <summary>
    ''' Records one department's takings as an income entry with status P. pDate is used as the
    ''' invoice, payment and banked date. Client name and ID, income type, type-of-income and
    ''' payment method are fixed values, and the department name is stored as both Ref and
    ''' Department. The function returns the ID that Income.Add assigns.
    ''' </summary>
    Public Function WriteSalesToDB(pDate As Date,
                                   pDeptName As String,
                                   pGross As Decimal,
                                   pNet As Decimal,
                                   pVAT As Decimal,
                                   pISOCurrencyCode As String,
                                   pBranchID As Integer,
                                   pBankAccountID As Integer,
                                   pFormMode As String) As Integer

        Dim vIncome As Income = New Income
        vIncome.BranchID = pBranchID
        vIncome.BankAccountID = pBankAccountID
        vIncome.TypeOfIncome = "V"c
        vIncome.Ref = pDeptName
        vIncome.ClientName = "Sales"
        vIncome.ClientID = "SALES  001"
        vIncome.PaymentRef = ""
        vIncome.Department = pDeptName
        vIncome.IncomeType = "Sales"
        vIncome.InvoiceDate = pDate
        vIncome.ValueNet = pNet
        vIncome.ValueVAT = pVAT
        vIncome.ValueGross = pGross
        vIncome.PaymentStatus = "P"c
        vIncome.PaymentDate = pDate
        vIncome.BankedDate = pDate
        vIncome.PaymentMethod = "C"c
        ' AdjustmentType is set to a single space character.
        vIncome.AdjustmentType = " "c
        vIncome.ISOCurrencyCode = pISOCurrencyCode

        ' vIncome.ID is read only after Add, because the return value depends on what Add assigns.
        vIncome.Add(gUser.ID, gInsightPathCurrent, pFormMode, gDefault_ISOCurrencyCode, "Client")

        Return vIncome.ID

    End Function


    ''' <summary>
    ''' Reads department sales for one branch and day, mapping columns 0 to 6 by ordinal. NULL
    ''' values get defaults: date becomes the Date default, amounts become 0, and currency becomes
    ''' gDefault_ISOCurrencyCode. On error the rows read so far are returned, so the result is never
    ''' Nothing but may be empty.
    ''' </summary>
    Public Function GetDeptSalesByDate(pBranchID As Integer, pDate As Date) As List(Of DeptSale)

        Dim vList As List(Of DeptSale) = New List(Of DeptSale)
        Dim Sqlconn As SqlConnection = New SqlConnection(gConn)
        Dim myCommand As SqlCommand = Sqlconn.CreateCommand()
        myCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        ' Only the date part is sent, so a time on pDate does not change which day is requested.
        myCommand.Parameters.Add("@Date", SqlDbType.DateTime).Value = pDate.Date
        myCommand.CommandType = CommandType.StoredProcedure
        myCommand.CommandText = "uspGetDeptSalesByDate"
        Try
            Sqlconn.Open()
            Dim myreader As SqlDataReader = myCommand.ExecuteReader
            Do While myreader.Read()
                ' A fresh DeptSale is created for each row, so each list entry is a separate
                ' object.
                Dim vDeptSale As DeptSale = New DeptSale
                If Not myreader.IsDBNull(0) Then
                    vDeptSale.SaleDate = myreader.GetDateTime(0)
                Else
                    vDeptSale.SaleDate = #00:00:00#
                End If
                If Not myreader.IsDBNull(1) Then
                    vDeptSale.DeptName = myreader.GetString(1)
                Else
                    vDeptSale.DeptName = Nothing
                End If
                If Not myreader.IsDBNull(2) Then
                    vDeptSale.ValueNet = myreader.GetSqlMoney(2)
                Else
                    vDeptSale.ValueNet = 0.0
                End If
                If Not myreader.IsDBNull(3) Then
                    vDeptSale.ValueVAT = myreader.GetSqlMoney(3)
                Else
                    vDeptSale.ValueVAT = 0.0
                End If
                If Not myreader.IsDBNull(4) Then
                    vDeptSale.ValueGross = myreader.GetSqlMoney(4)
                Else
                    vDeptSale.ValueGross = 0.0
                End If
                If Not myreader.IsDBNull(5) Then
                    vDeptSale.Adjustment = myreader.GetSqlMoney(5)
                Else
                    vDeptSale.Adjustment = 0.0
                End If
                If Not myreader.IsDBNull(6) Then
                    vDeptSale.ISOCurrencyCode = myreader.GetString(6)
                Else
                    vDeptSale.ISOCurrencyCode = gDefault_ISOCurrencyCode
                End If
                vList.Add(vDeptSale)
            Loop
            ' NextResult moves past any further result set before the reader is closed.
            myreader.NextResult()
            myreader.Close()
            myreader = Nothing
        Catch myerror As Exception
            ErrorHandler.UnhandledExceptionHandler(myerror, , gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            Sqlconn.Close()
            Sqlconn.Dispose()
            Sqlconn = Nothing
            myCommand.Dispose()
            myCommand = Nothing
        End Try

        Return vList

    End Function

    ''' <summary>
    ''' Retrieves tasks from uspRetrieveTasks with optional filters: vbNullChar for the task type,
    ''' or a null/empty reference or user ID, is sent as NULL. A task is marked overdue when column
    ''' 10 is "Y", or when it has a due date earlier than today. When pMatchOnTaskText is True, rows
    ''' are also filtered here by the TaskDetails prefix. Exceptions are rethrown to the caller.
    ''' </summary>
    Public Function GetTasks(pLinkedReference As String,
                             pUserID As String,
                             pTaskType As Char,
                             pMatchOnTaskText As Boolean,
                             pTaskStartsWith As String) As List(Of Task)

        Dim SQLConn As New SqlConnection(gConn)
        Dim vList As New List(Of Task)
        Dim myCommand = SQLConn.CreateCommand
        myCommand.CommandText = "uspRetrieveTasks"
        ' vbNullChar (Chr(0)) is the value meaning "no type filter".
        If pTaskType = vbNullChar Then
            myCommand.Parameters.Add("@TaskType", SqlDbType.NChar, 1).Value = DBNull.Value
        Else
            myCommand.Parameters.Add("@TaskType", SqlDbType.NChar, 1).Value = pTaskType
        End If
        If pLinkedReference = vbNullString Then
            myCommand.Parameters.Add("@LinkedReference", SqlDbType.NVarChar, 20).Value = DBNull.Value
        Else
            myCommand.Parameters.Add("@LinkedReference", SqlDbType.NVarChar, 20).Value = pLinkedReference
        End If
        If pUserID = vbNullString Then
            myCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            myCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        End If
        myCommand.CommandType = CommandType.StoredProcedure

        Try
            SQLConn.Open()
            Dim myReader As SqlDataReader
            Dim vTask As New Task
            myReader = myCommand.ExecuteReader()
            ' Always call Read before accessing data. 
            While myReader.Read()
                ' Initialise runs before each row is mapped, because the NULL checks below skip
                ' assignment rather than clearing fields.
                vTask.Initialise()
                If Not myReader.IsDBNull(0) Then vTask.ID = myReader.GetInt32(0)
                ' Converting a String to Char keeps the first character, so the column must hold
                ' at least one character for this to be meaningful.
                If Not myReader.IsDBNull(1) Then vTask.Status = CType(myReader.GetString(1), Char)
                If Not myReader.IsDBNull(2) Then vTask.Type = CType(myReader.GetString(2), Char)
                If Not myReader.IsDBNull(3) Then vTask.UserID = myReader.GetString(3)
                If Not myReader.IsDBNull(4) Then vTask.LinkedReference = myReader.GetString(4)
                If Not myReader.IsDBNull(5) Then vTask.TaskDetails = myReader.GetString(5)
                If Not myReader.IsDBNull(6) Then vTask.Priority = CType(myReader.GetString(6), Char)
                If Not myReader.IsDBNull(7) Then vTask.StartDate = myReader.GetDateTime(7)
                If Not myReader.IsDBNull(8) Then vTask.DueDate = myReader.GetDateTime(8)
                If Not myReader.IsDBNull(9) Then vTask.CompletedDate = myReader.GetDateTime(9)
                ' Overdue is reset first, so only the column flag or the date test below can set
                ' it.
                vTask.Overdue = False
                If Not myReader.IsDBNull(10) Then
                    If myReader.GetString(10) = "Y" Then vTask.Overdue = True
                End If
                ' For example, a task due yesterday is overdue even if column 10 says "N".
                ' Date.MinValue means no due date, so such a task is never overdue by date. Today
                ' has no time part, so a task due later today is not overdue.
                If vTask.DueDate < Today AndAlso vTask.DueDate <> Date.MinValue Then
                    vTask.Overdue = True
                End If
                If Not myReader.IsDBNull(11) Then
                    If myReader.GetString(11) = "Y" Then
                        vTask.AutoReminder = True
                    Else
                        vTask.AutoReminder = False
                    End If
                End If
                If Not myReader.IsDBNull(12) Then vTask.ReminderDate = myReader.GetDateTime(12)
                ' Columns 13 and 14 are not read.
                If Not myReader.IsDBNull(15) Then vTask.LinkedDescription = myReader.GetString(15)
                ' OrElse short-circuits, so TaskDetails is only examined when text matching is
                ' requested. StartsWith is case-sensitive here.
                If Not pMatchOnTaskText OrElse vTask.TaskDetails.StartsWith(pTaskStartsWith) Then
                    vList.Add(vTask)
                End If
            End While
            myReader.Close()
            myReader = Nothing
        Catch e As Exception
            Throw
        Finally
            SQLConn.Close()
            SQLConn.Dispose()
            SQLConn = Nothing
            myCommand.Dispose()
            myCommand = Nothing
        End Try

        Return vList

    End Function

    ''' <summary>
    ''' Deletes tasks of the given type through uspDeleteTasks and returns ExecuteNonQuery's
    ''' affected-row count. That count is -1 if the procedure suppresses row counts. The connection
    ''' is opened before the Try, so a failure to open propagates directly to the caller.
    ''' </summary>
    Public Function DeleteTasks(pType As Char, pStatus As Char) As Integer
        Dim SQLConn As New SqlConnection(gConn)
        Dim vDeleteRowCount As Integer
        SQLConn.Open()
        Dim myCommand = SQLConn.CreateCommand
        myCommand.CommandText = "uspDeleteTasks"
        myCommand.Parameters.Add("@Type", SqlDbType.NChar, 1).Value = pType
        ' vbNullChar means no status was given, and it is sent as NULL.
        If pStatus = vbNullChar Then
            myCommand.Parameters.Add("@Status", SqlDbType.NChar, 1).Value = DBNull.Value
        Else
            myCommand.Parameters.Add("@Status", SqlDbType.NChar, 1).Value = pStatus
        End If
        myCommand.CommandType = CommandType.StoredProcedure

        Try
            vDeleteRowCount = myCommand.ExecuteNonQuery()
        Catch e As Exception
            Throw
        Finally
            SQLConn.Close()
            SQLConn.Dispose()
            SQLConn = Nothing
            myCommand.Dispose()
            myCommand = Nothing
        End Try
        Return vDeleteRowCount
    End Function

    ''' <summary>
    ''' Sets a task's completion to match a checkbox. It returns 0 without saving when the task is
    ''' already in the requested state. Otherwise it sets status C with today's date, or status N
    ''' with the date cleared, then returns the result of UpdateTask. pTask is changed in memory
    ''' before the save, even if the save fails.
    ''' </summary>
    Public Function UpdateTaskCheck(pTask As Task, NowChecked As Boolean, PUserID As String) As Integer
        If NowChecked Then
            If pTask.Status = "C"c Then
                Return 0
            Else
                pTask.Status = "C"c
                pTask.CompletedDate = Today
            End If
        Else
            If pTask.Status <> "C"c Then
                Return 0
            Else
                pTask.Status = "N"c
                ' Clearing to the Date default matches how GetTasks treats Date.MinValue as no
                ' date.
                pTask.CompletedDate = #00:00:00#
            End If
        End If
        Return pTask.UpdateTask(PUserID)

    End Function

    ''' <summary>
    ''' Reads checklist rows for one entity from uspGetChecklistData, mapping columns 0 to 9 by
    ''' ordinal and skipping NULLs. EntityType is sent as a non-Unicode Char(1), while the other two
    ''' parameters are NVarChar(10). Exceptions are rethrown.
    ''' </summary>
    Public Function GetChecklistData(pEntityID As String, pEntityType As Char, pTypeOFEntity As String) As List(Of ChecklistData)
        Dim SQLConn As New SqlConnection(gConn)
        Dim vList As New List(Of ChecklistData)
        Dim myCommand = SQLConn.CreateCommand
        myCommand.CommandText = "uspGetChecklistData"
        myCommand.Parameters.Add("@EntityID", SqlDbType.NVarChar, 10).Value = pEntityID
        myCommand.Parameters.Add("@EntityType", SqlDbType.Char, 1).Value = pEntityType
        myCommand.Parameters.Add("@TypeOFEntity", SqlDbType.NVarChar, 10).Value = pTypeOFEntity
        myCommand.CommandType = CommandType.StoredProcedure

        Try
            SQLConn.Open()

            Dim myReader As SqlDataReader = myCommand.ExecuteReader()
            ' Always call Read before accessing data. 
            Dim vData As New ChecklistData
            While myReader.Read()
                ' Initialise runs before each row is mapped, because NULL columns are skipped
                ' rather than cleared.
                vData.Initialise()
                If Not myReader.IsDBNull(0) Then vData.CheckListID = myReader.GetInt32(0)
                If Not myReader.IsDBNull(1) Then vData.Title = myReader.GetString(1)
                If Not myReader.IsDBNull(2) Then vData.WarnIfNotComplete = myReader.GetBoolean(2)
                If Not myReader.IsDBNull(3) Then vData.DataID = myReader.GetInt32(3)
                If Not myReader.IsDBNull(4) Then vData.EntityID = myReader.GetString(4)
                If Not myReader.IsDBNull(5) Then vData.Date = myReader.GetDateTime(5)
                If Not myReader.IsDBNull(6) Then vData.Notes = myReader.GetString(6)
                If Not myReader.IsDBNull(7) Then vData.OtherData1 = myReader.GetString(7)
                If Not myReader.IsDBNull(8) Then vData.LastUpdatedTime = myReader.GetDateTime(8)
                If Not myReader.IsDBNull(9) Then vData.LastUpdatedUser = myReader.GetString(9)
                vList.Add(vData)
            End While
            myReader.Close()
            myReader = Nothing
        Catch e As Exception
            Throw
        Finally
            SQLConn.Close()
            SQLConn.Dispose()
            SQLConn = Nothing
            myCommand.Dispose()
            myCommand = Nothing
        End Try

        Return vList
    End Function

    Public Function GetUserList() As List(Of User)
        Dim SQLConn As New SqlConnection(gConn)
        Dim vUsers As New List(Of User)
        Dim myCommand As SqlCommand = SQLConn.CreateCommand
        myCommand.CommandText = "uspRetrieveUsers"
        myCommand.CommandType = CommandType.StoredProcedure
        myCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = DBNull.Value

        Try
            SQLConn.Open()
            Dim myReader As SqlDataReader = myCommand.ExecuteReader()
            Do While myReader.Read()
                ' A new User is created per row, so each list entry is independent.
                Dim vUser As User = New User
                If Not myReader.IsDBNull(0) Then vUser.ID = myReader.GetString(0)
                If Not myReader.IsDBNull(1) Then vUser.Surname = myReader.GetString(1)
                If Not myReader.IsDBNull(2) Then vUser.Forename = myReader.GetString(2)
                If Not myReader.IsDBNull(9) Then vUser.Password = myReader.GetString(9)
                If Not myReader.IsDBNull(10) Then vUser.AccessLevel = myReader.GetString(10)
                If Not myReader.IsDBNull(19) Then vUser.OwnBranchID = myReader.GetInt32(19)
                vUsers.Add(vUser)
            Loop
            myReader.Close()
            myReader = Nothing
        Catch e As Exception
            Throw
        Finally
            SQLConn.Close()
            SQLConn.Dispose()
            SQLConn = Nothing
            myCommand.Dispose()
            myCommand = Nothing
        End Try
        Return vUsers
    End Function

    ''' <summary>
    ''' Deletes a job section and all of its job details, returning 0 on success and -1 on failure.
    ''' Pass Nothing for pSQLConn to let the function open its own connection and transaction and
    ''' commit or roll back itself. Otherwise the caller must supply an open connection with its
    ''' transaction, and committing or rolling back is left to the caller.
    ''' </summary>
    Public Function DeleteJobSection(pSQLConn As SqlConnection,
                                     pSqlTrans As SqlTransaction,
                                     pJobSection As JobSection,
                                     pTypeOfJob As String) As Integer
        Dim bOpenedConnAndTrans As Boolean
        If pSQLConn Is Nothing Then
            bOpenedConnAndTrans = True
            pSQLConn = New SqlConnection(gConn)
        End If
        ' The flag is set only when this function created the connection, so only then does it
        ' open it, begin a transaction and later commit, roll back and dispose them.
        If bOpenedConnAndTrans Then
            pSQLConn.Open()
            pSqlTrans = pSQLConn.BeginTransaction
        End If

        ' Details are deleted before the section, all on the same connection and transaction. When
        ' this function owns the transaction, the details and the section commit or roll back as
        ' one unit.
        If pJobSection.JobDetails IsNot Nothing Then
            For Each vJobDetail In pJobSection.JobDetails
                ' DeleteJobDetail does not roll back a transaction it was handed, so the rollback
                ' happens here, and only when this function owns the transaction.
                If DeleteJobDetail(pSQLConn, pSqlTrans, vJobDetail) = -1 Then
                    If bOpenedConnAndTrans Then
                        pSqlTrans.Rollback()
                        pSqlTrans.Dispose()
                        pSQLConn.Close()
                        pSQLConn.Dispose()
                    End If
                    Return -1
                End If
            Next
        End If

        Dim mycommand As SqlCommand = pSQLConn.CreateCommand
        mycommand.Parameters.Add("@ID", SqlDbType.Int).Value = pJobSection.ID
        mycommand.CommandText = "uspDeleteJobSection"

        mycommand.CommandType = CommandType.StoredProcedure
        ' SqlClient requires a command on a connection with a pending local transaction to be
        ' enlisted in that transaction, so it is assigned before execution.
        mycommand.Transaction = pSqlTrans
        Try
            mycommand.ExecuteNonQuery()
            ' Commit happens only for a transaction opened here; a shared transaction stays
            ' pending for the caller.
            If bOpenedConnAndTrans Then pSqlTrans.Commit()
        Catch myerror As Exception
            If bOpenedConnAndTrans Then pSqlTrans.Rollback()
            ErrorHandler.UnhandledExceptionHandler(myerror, , gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            Return -1
        Finally
            ' The caller's connection and transaction are left open. The parameters are ByVal, so
            ' setting them to Nothing here affects only the local copies.
            If bOpenedConnAndTrans Then
                pSQLConn.Close()
                pSQLConn.Dispose()
                pSQLConn = Nothing
                pSqlTrans.Dispose()
                pSqlTrans = Nothing
            End If
            mycommand.Dispose()
            mycommand = Nothing
        End Try
        Return 0
    End Function


    ''' <summary>
    ''' Deletes the files linked to one job detail, then the detail row, returning 0 on success and
    ''' -1 on failure. It follows the same ownership pattern as DeleteJobSection: it opens, commits
    ''' and disposes its own connection and transaction only when pSQLConn is Nothing.
    ''' </summary>
    Public Function DeleteJobDetail(pSQLConn As SqlConnection,
                                    pSqlTrans As SqlTransaction,
                                    pJobDetail As JobDetail) As Integer

        Dim bOpenedConnAndTrans As Boolean
        If pSQLConn Is Nothing Then
            bOpenedConnAndTrans = True
            pSQLConn = New SqlConnection(gConn)
        End If
        If bOpenedConnAndTrans Then
            pSQLConn.Open()
            pSqlTrans = pSQLConn.BeginTransaction
        End If

        ' File deletion runs first, in the same transaction. Its return value is not checked, so
        ' the detail delete proceeds whatever it reports.
        DeleteJobFiles(pSQLConn, pSqlTrans, 0, pJobDetail.ID)

        Dim mycommand As SqlCommand = pSQLConn.CreateCommand
        mycommand.Parameters.Add("@ID", SqlDbType.Int).Value = pJobDetail.ID
        mycommand.CommandText = "uspDeleteJobDetail"

        mycommand.CommandType = CommandType.StoredProcedure
        ' The command must be enlisted in the transaction, whether that transaction was passed in
        ' or begun above.
        mycommand.Transaction = pSqlTrans
        Try
            mycommand.ExecuteNonQuery()
            If bOpenedConnAndTrans Then pSqlTrans.Commit()
        Catch myerror As Exception
            ' On failure the transaction is rolled back only when it was opened here. With a
            ' shared transaction the -1 return tells the caller to roll back.
            If bOpenedConnAndTrans Then pSqlTrans.Rollback()
            ErrorHandler.UnhandledExceptionHandler(myerror, , gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            Return -1
        Finally
            ' Only objects created by this function are closed and disposed; a caller's connection
            ' and transaction remain usable.
            If bOpenedConnAndTrans Then
                pSQLConn.Close()
                pSQLConn.Dispose()
                pSQLConn = Nothing
                pSqlTrans.Dispose()
                pSqlTrans = Nothing
            End If
            mycommand.Dispose()
            mycommand = Nothing
        End Try
        Return 0
    End Function


End Module
