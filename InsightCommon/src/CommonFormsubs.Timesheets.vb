' Wraps SQL Server stored procedures for timesheets, credit-note redemption and rota copying,
' called from forms elsewhere in the module. Each routine opens its own connection from
' InsightSettings.gConn, adds typed parameters, runs one procedure and closes and disposes
' everything in Finally. Error handling differs by routine: some report through
' NorteVo.ErrorHandler and carry on, some report and rethrow, and some only rethrow.
' GetTimesheetsforWeek turns per-day reader rows into one DataTable row per group, with Monday to
' Sunday columns, plus seven locked-day flags. The credit-note routine calls RedeemCreditNote for
' each note and writes a history record after each one.
Imports SOLMELIN
Imports NorteVo.NorteVo
Imports System.Data.SqlClient
Imports System.Data
Imports DevExpress.Utils.Menu
Imports System.Security.Cryptography
Imports System.Text
Imports NorteVo
Imports DevExpress.XtraSpellChecker.Parser
Imports DevExpress.CodeParser
Imports DevExpress.XtraRichEdit.API.Word
Imports System.Web.UI.WebControls
Imports DevExpress.CodeParser.VB
Imports System.Data.Common
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.Reporting
Imports RMRDLL_Base
Imports DevExpress.XtraEditors
Imports System.Windows.Forms
Imports System
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraRichEdit
Imports DevExpress.Utils
Imports System.Drawing.Printing
Imports DevExpress.XtraEditors.Filtering
Imports DevExpress.XtraEditors.Repository
Imports System.Drawing.Drawing2D
Imports System.Net.Mail
Imports DevExpress.XtraPrinting.Native
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrinting.NativeBricks
Imports RMRDLL_Database
Imports DevExpress.XtraEditors.DXErrorProvider
Imports System.Data.OleDb
Imports MimeKit
Imports System.Web
Imports InsightCommon.CommonFormsubs
Imports DevExpress.DataAccess
Imports FluentFTP
Imports GrapeCity.ActiveReports.Editor.Document
Imports DevExpress.XtraRichEdit.Import
Imports RMRDLL
Imports DevExpress.XtraTreeList
Imports RMRDLL_Tasking
Imports DevExpress.XtraScheduler.Drawing
Imports DevExpress.CodeParser.CSharp
Imports RMRDLL_Search

Partial Public Module CommonFormsubs


    ''' <summary>
    ''' Applies an organisation's outstanding credit notes to an invoice being built. Each note
    ''' becomes a negative line appended to ptmpInvoiceLines, lowers the invoice subtotal, VAT and
    ''' gross totals, is stored through RedeemCreditNote, and gets a history record. Example: a
    ''' subtotal of 100 and a note worth 150 give a -100 net line with the note marked P, then a
    ''' closing info line showing the 50 balance.
    ''' </summary>
    Public Sub NOTUSEDRedeemCreditNotes(pOrgID As String,
                                        pInvoicelines As List(Of InvoiceLine),
                                        pInvoiceTotal As Decimal,
                                        ByRef pInvoice As Invoice,
                                        ByRef ptmpInvoiceLines As List(Of InvoiceLine))
        Dim strStatus As Char
        Dim decAmount As Decimal

        ' decTotalRedeemed adds up the positive amounts applied, for the early exit.
        ' decPartRedeemed holds the remainder from the latest note that exceeded the subtotal. It
        ' is never reset, so a later fully redeemed note leaves the earlier balance for the
        ' closing info line.
        Dim decTotalRedeemed As Decimal = 0.00
        Dim decPartRedeemed As Decimal = 0.00

        Dim lineCreditNote As InvoiceLine

        ' Note details are only fetched when the outstanding total for the organisation is
        ' positive. A zero or negative total leaves the invoice and line list untouched.
        If GetValueOfOSCreditNotes(pOrgID) > 0 Then
            lineCreditNote = Nothing

            Dim lstOSCreditNotes As List(Of CreditNote) = NotUsedGetOSCreditNotes(pOrgID)
            If lstOSCreditNotes IsNot Nothing Then
                For Each ocn As CreditNote In lstOSCreditNotes
                    'adding line to the invoice
                    decAmount = ocn.TransAmount

                    ' For a note already part redeemed (status P), RedeemAmount is added to
                    ' TransAmount before the comparison with the subtotal.
                    If CStr(ocn.Status) = "P" Then
                        ocn.TransAmount += ocn.RedeemAmount
                    End If

                    ' When the note is larger than what remains on the invoice, only the subtotal
                    ' is applied, the excess goes to decPartRedeemed and the status is P. Example:
                    ' subtotal 80, note 200 gives 80 applied and 120 remaining. Otherwise the
                    ' whole note is applied with status F.
                    If ocn.TransAmount > pInvoice.SubTotal Then
                        lineCreditNote.Desc = "  Credit Note: " & ocn.ID.ToString & "(Value " & decAmount.ToString("C") & ") Part Redeemed "
                        decPartRedeemed = ocn.TransAmount - pInvoice.SubTotal
                        ' TransAmount is cut to the applied amount, so the line, the invoice
                        ' totals and decTotalRedeemed all use what was applied, not the note's
                        ' full value.
                        ocn.TransAmount = pInvoice.SubTotal
                        strStatus = "P"c
                    Else
                        lineCreditNote.Desc = "  Credit Note: " & ocn.ID.ToString & "(Value " & decAmount.ToString("C") & ")"
                        strStatus = "F"c
                        ' A note that was already P but now fits completely keeps "Part Redeemed"
                        ' in its description, even though its new status is F.
                        If CStr(ocn.Status) = "P" Then
                            lineCreditNote.Desc += " Part Redeemed"
                        End If
                    End If

                    ' The line carries the applied amount as a negative net value, quantity 1 at
                    ' that unit price, and VAT at the standard rate rounded to two places away
                    ' from zero. Example: 33.33 at 20 gives -6.666, rounded to -6.67, so gross is
                    ' -40.00.
                    lineCreditNote.NetAmount = ocn.TransAmount * -1
                    Dim decAmt As Decimal = (ocn.TransAmount * InsightSettings.gVATRate_Standard / 100) * -1
                    lineCreditNote.VATAmount = Math.Round(decAmt, 2, MidpointRounding.AwayFromZero)
                    lineCreditNote.GrossAmount = lineCreditNote.NetAmount + lineCreditNote.VATAmount
                    lineCreditNote.Rate = 0.0
                    lineCreditNote.Quantity = 1
                    lineCreditNote.UnitPrice = lineCreditNote.NetAmount
                    lineCreditNote.Desc2 = ""
                    lineCreditNote.InvoiceDate = Today
                    ptmpInvoiceLines.Add(lineCreditNote)

                    ' Adding the negative line amounts lowers the invoice totals, so the next note
                    ' is compared against the reduced subtotal.
                    pInvoice.SubTotal += lineCreditNote.NetAmount
                    pInvoice.VATTotal += lineCreditNote.VATAmount
                    pInvoice.GrossTotal += lineCreditNote.GrossAmount

                    decTotalRedeemed += ocn.TransAmount

                    ' Stores the redemption with the line's net amount, which is negative, and the
                    ' status chosen above. RedeemCreditNote rethrows on failure, which ends this
                    ' routine before the history record for that note is written.
                    RedeemCreditNote(ocn.ID, ocn.CreditNoteDetailID, lineCreditNote.NetAmount, strStatus, pInvoice.Number)

                    ' The history entry, typed C with the credit note ID as FileName, records a
                    ' part or full redemption against the invoice number for the current user.
                    Dim tmpHistoryEvent As HistoryEvent = Nothing
                    tmpHistoryEvent.OrgId = pOrgID
                    tmpHistoryEvent.UserID = InsightSettings.gUser.ID

                    If CStr(strStatus) = "P" Then
                        tmpHistoryEvent.Narrative = "Credit Note " & ocn.ID.ToString & " Part Redeemed against Invoice No:" & pInvoice.Number.ToString & " Value (" & lineCreditNote.NetAmount.ToString("C") & ")"
                    Else
                        tmpHistoryEvent.Narrative = "Credit Note  Redeemed against Invoice No:" & pInvoice.Number.ToString & " Value (" & lineCreditNote.NetAmount.ToString("C") & ")"
                    End If

                    tmpHistoryEvent.TypeofEntry = "C"c
                    tmpHistoryEvent.FileName = ocn.ID.ToString
                    tmpHistoryEvent.AddHistoryRecord(InsightSettings.gConn, Nothing, Nothing, InsightSettings.gUser.ID)
                    tmpHistoryEvent = Nothing

                    ' Stops once the amount applied so far reaches pInvoiceTotal. Until then notes
                    ' are taken in the order the list returns them.
                    If decTotalRedeemed >= pInvoiceTotal Then
                        Exit For
                    End If
                Next

                ' After the loop, adds a text-only line giving the remaining balance. Its
                ' quantity, price, amounts and VAT rate are set to Nothing, and the invoice totals
                ' are not changed for it.
                If decPartRedeemed > 0 Then
                    lineCreditNote.Desc = "  For Info: Credit Note Balance " & decPartRedeemed.ToString("C")
                    lineCreditNote.Desc2 = ""
                    lineCreditNote.Quantity = Nothing
                    lineCreditNote.UnitPrice = Nothing
                    lineCreditNote.InvoiceDate = Today
                    lineCreditNote.NetAmount = Nothing
                    lineCreditNote.VATAmount = Nothing
                    lineCreditNote.GrossAmount = Nothing
                    lineCreditNote.Rate = 0.0
                    lineCreditNote.VATRate = Nothing
                    ptmpInvoiceLines.Add(lineCreditNote)
                End If


            End If

        End If

    End Sub

    ''' <summary>
    ''' Runs uspCopyOddWeekOrgRota for one client section from pEffectiveFrom, stamped with the
    ''' current user. Errors are reported through the handler and not rethrown, so the caller gets
    ''' no sign that the copy failed.
    ''' </summary>
    Public Sub CopyOddWeekOrgRota(pClientSectionID As Integer,
                                  pEffectiveFrom As Date)
        Dim sqlConn As New SqlConnection(InsightSettings.gConn)
        Dim sqlComm As SqlCommand = sqlConn.CreateCommand

        With sqlComm
            .Parameters.Add("@ClientSectionID", SqlDbType.Int).Value = pClientSectionID
            .Parameters.Add("@EffectiveFrom", SqlDbType.DateTime).Value = pEffectiveFrom
            .Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = InsightSettings.gUser.ID
            .CommandText = "uspCopyOddWeekOrgRota"
            .CommandType = CommandType.StoredProcedure
        End With

        Try
            sqlConn.Open()
            sqlComm.ExecuteNonQuery()

        Catch ex As Exception
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName,
                                   gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            ' Closing and disposing in Finally releases the connection and command on both the
            ' success and the failure path; every routine below follows the same pattern.
            sqlConn.Close()
            sqlConn.Dispose()
            sqlConn = Nothing
            sqlComm.Dispose()
            sqlComm = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Status is a single character: P for part redeemed and F for fully redeemed, as set by the
    ''' caller above. Errors are reported and then rethrown, so the caller does not carry on as if
    ''' the redemption succeeded.
    ''' </summary>
    Public Sub RedeemCreditNote(pCreditNoteId As Integer,
                                pCreditNoteDetailId As Integer,
                                pAmount As Decimal,
                                pStatus As Char,
                                pInvoiceNumber As Integer)
        Dim sqlConn As New SqlConnection(InsightSettings.gConn)
        Dim sqlComm As SqlCommand = sqlConn.CreateCommand

        With sqlComm
            .Parameters.Add("@CreditNoteID", SqlDbType.Int).Value = pCreditNoteId
            .Parameters.Add("@CreditNoteDetailID", SqlDbType.Int).Value = pCreditNoteDetailId
            .Parameters.Add("@InvoiceNumber", SqlDbType.Int).Value = pInvoiceNumber
            ' @Amount is SmallMoney, so the amount must fit that SQL type's range. @Status is
            ' NChar(1), which holds exactly the single status character.
            .Parameters.Add("@Amount", SqlDbType.SmallMoney).Value = pAmount
            .Parameters.Add("@Status", SqlDbType.NChar, 1).Value = pStatus

            .CommandText = "uspRedeemCreditNote"
            .CommandType = CommandType.StoredProcedure
        End With

        Try
            sqlConn.Open()
            sqlComm.ExecuteNonQuery()
        Catch ex As Exception
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName,
                                   gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            Throw
        Finally
            sqlConn.Close()
            sqlConn.Dispose()
            sqlConn = Nothing
            sqlComm.Dispose()
            sqlComm = Nothing
        End Try


    End Sub

    ''' <summary>
    ''' Fetches one week's timesheet entries for an employee ("E") or, for any other value, for a
    ''' client section, and pivots them into one DataTable row per group with ID, hours, status and
    ''' row-version columns for each weekday. pDailyLockedStatus is replaced by seven flags, index 0
    ''' for Monday through 6 for Sunday, set True where a locked entry falls on that day. On error
    ''' the problem is reported and the table built so far is returned.
    ''' </summary>
    Public Function GetTimesheetsforWeek(pClientOfEmployeeTimesheet As Char,
                                              pClientSectionId As Integer,
                                              pEmployeeID As String,
                                              pWeekStarting As Date,
                                              pType As Char,
                                              ByRef pDailyLockedStatus As List(Of Boolean)) As DataTable
        'Gets all relevent timesheets for the given week and returns them in a data table

        Dim sqlRdr As SqlDataReader = Nothing
        Dim sqlConn As New SqlConnection(InsightSettings.gConn)
        Dim sqlCommand As SqlCommand = sqlConn.CreateCommand

        ' The list is rebuilt on every call, so flags from an earlier week never carry over.
        pDailyLockedStatus = New List(Of Boolean)
        pDailyLockedStatus.Add(False)
        pDailyLockedStatus.Add(False)
        pDailyLockedStatus.Add(False)
        pDailyLockedStatus.Add(False)
        pDailyLockedStatus.Add(False)
        pDailyLockedStatus.Add(False)
        pDailyLockedStatus.Add(False)
        Dim intLockedstatus As Integer
        Dim strDayPrefix As String = ""
        Dim intDay As Integer
        Dim tblTimesheets As DataTable = New DataTable
        Dim tblRow As DataRow
        Dim strEmployeeId As String
        Dim strNarrative As String
        Dim intClientSectionId As Integer
        Dim strRate As String
        Dim strTimesheetType As String
        Dim strOrgID As String
        Dim dtePaymentDate As Date
        Dim strPrevEmployeeId As String = "InitialValue"
        Dim intPrevClientSectionId As Integer = -1
        Dim strPrevNarrative As String = "InitialValue"
        Dim strPrevTimesheetType As String = "InitialValue"
        Dim strPrevOrgID As String = "InitialValue"

        ' Each output row has the shared group columns, then four columns per weekday named by a
        ' three-letter prefix plus ID, Hours, Status or RowVersion. The prefixes chosen in the
        ' Select Case below must match these names exactly.
        tblTimesheets.Columns.Add("EmployeeID", GetType(String))
        tblTimesheets.Columns.Add("Type", GetType(Char))
        tblTimesheets.Columns.Add("WeekStartingDate", GetType(Date))
        tblTimesheets.Columns.Add("OrgID", GetType(String))
        tblTimesheets.Columns.Add("ClientSectionID", GetType(Integer))
        tblTimesheets.Columns.Add("Narrative", GetType(String))
        tblTimesheets.Columns.Add("Rate", GetType(String))
        tblTimesheets.Columns.Add("MonID", GetType(Integer))
        tblTimesheets.Columns.Add("MonHours", GetType(TimeSpan))
        tblTimesheets.Columns.Add("MonStatus", GetType(Integer))
        tblTimesheets.Columns.Add("MonRowVersion", GetType(String))
        tblTimesheets.Columns.Add("TueID", GetType(Integer))
        tblTimesheets.Columns.Add("TueHours", GetType(TimeSpan))
        tblTimesheets.Columns.Add("TueStatus", GetType(Integer))
        tblTimesheets.Columns.Add("TueRowVersion", GetType(String))
        tblTimesheets.Columns.Add("WedID", GetType(Integer))
        tblTimesheets.Columns.Add("WedHours", GetType(TimeSpan))
        tblTimesheets.Columns.Add("WedStatus", GetType(Integer))
        tblTimesheets.Columns.Add("WedRowVersion", GetType(String))
        tblTimesheets.Columns.Add("ThuID", GetType(Integer))
        tblTimesheets.Columns.Add("ThuHours", GetType(TimeSpan))
        tblTimesheets.Columns.Add("ThuStatus", GetType(Integer))
        tblTimesheets.Columns.Add("ThuRowVersion", GetType(String))
        tblTimesheets.Columns.Add("FriID", GetType(Integer))
        tblTimesheets.Columns.Add("FriHours", GetType(TimeSpan))
        tblTimesheets.Columns.Add("FriStatus", GetType(Integer))
        tblTimesheets.Columns.Add("FriRowVersion", GetType(String))
        tblTimesheets.Columns.Add("SatID", GetType(Integer))
        tblTimesheets.Columns.Add("SatHours", GetType(TimeSpan))
        tblTimesheets.Columns.Add("SatStatus", GetType(Integer))
        tblTimesheets.Columns.Add("SatRowVersion", GetType(String))
        tblTimesheets.Columns.Add("SunID", GetType(Integer))
        tblTimesheets.Columns.Add("SunHours", GetType(TimeSpan))
        tblTimesheets.Columns.Add("SunStatus", GetType(Integer))
        tblTimesheets.Columns.Add("SunRowVersion", GetType(String))


        With sqlCommand
            ' "E" queries by employee ID; any other value queries by client section. Only the key
            ' for the chosen mode is sent.
            If pClientOfEmployeeTimesheet = "E"c Then
                .CommandText = "uspGetEmployeeWeeklyTimesheet"
                .Parameters.Add("@ID", SqlDbType.NVarChar, 10).Value = pEmployeeID
            Else
                .CommandText = "uspGetClientWeeklyTimesheet"
                .Parameters.Add("@ClientSectionId", SqlDbType.Int).Value = pClientSectionId
            End If

            .Parameters.Add("@StartDate", SqlDbType.DateTime).Value = pWeekStarting
            ' The range spans seven days inclusive: a Monday start gives an end date on the
            ' following Sunday.
            .Parameters.Add("@EndDate", SqlDbType.DateTime).Value = pWeekStarting.AddDays(6)
            ' Comparing a Char with Nothing tests for the null character, so callers pass Nothing
            ' to send DBNull as the type filter.
            If pType = Nothing Then
                .Parameters.Add("@TypeRequired", SqlDbType.Char, 1).Value = DBNull.Value
            Else
                .Parameters.Add("@TypeRequired", SqlDbType.Char, 1).Value = pType
            End If


            .CommandType = CommandType.StoredProcedure
        End With

        Try

            sqlConn.Open()

            sqlRdr = sqlCommand.ExecuteReader

            ' The first working row is created before reading. Its Type is overwritten when the
            ' first group's details are filled in.
            tblRow = tblTimesheets.NewRow
            tblRow("Type") = pType
            tblRow("WeekStartingDate") = pWeekStarting


            ' Reader columns are read by position: 0 entry ID, 1 employee, 2 type, 5 payment date,
            ' 6 org, 7 client section, 8 narrative, 9 rate, 12 hours, 13 status, 16 row version.
            ' Nulls in the text and section columns become empty strings or 0. The date, ID,
            ' hours, status and version columns are read without null checks.
            Do While sqlRdr.Read
                If sqlRdr.IsDBNull(1) = False Then
                    strEmployeeId = sqlRdr.GetString(1)
                Else
                    strEmployeeId = ""
                End If
                If sqlRdr.IsDBNull(2) = False Then
                    strTimesheetType = sqlRdr.GetString(2)
                Else
                    strTimesheetType = ""
                End If
                dtePaymentDate = sqlRdr.GetDateTime(5)

                If sqlRdr.IsDBNull(6) = False Then
                    strOrgID = sqlRdr.GetString(6)
                Else
                    strOrgID = ""
                End If
                If sqlRdr.IsDBNull(7) = False Then
                    intClientSectionId = sqlRdr.GetInt32(7)
                Else
                    intClientSectionId = 0
                End If
                If sqlRdr.IsDBNull(8) = False Then
                    strNarrative = sqlRdr.GetString(8)
                Else
                    strNarrative = ""
                End If

                If sqlRdr.IsDBNull(9) = False Then
                    strRate = sqlRdr.GetString(9)
                Else
                    strRate = ""
                End If

                ' Maps the payment date's weekday to a column prefix and to a flag index that
                ' starts at Monday, since .NET numbers Sunday as 0. Example: a Wednesday entry
                ' fills the Wed columns and uses index 2; a Sunday entry uses index 6.
                Select Case dtePaymentDate.Date.DayOfWeek
                    Case DayOfWeek.Sunday
                        strDayPrefix = "Sun"
                        intDay = 6
                    Case DayOfWeek.Monday
                        strDayPrefix = "Mon"
                        intDay = 0
                    Case DayOfWeek.Tuesday
                        strDayPrefix = "Tue"
                        intDay = 1
                    Case DayOfWeek.Wednesday
                        strDayPrefix = "Wed"
                        intDay = 2
                    Case DayOfWeek.Thursday
                        strDayPrefix = "Thu"
                        intDay = 3
                    Case DayOfWeek.Friday
                        strDayPrefix = "Fri"
                        intDay = 4
                    Case DayOfWeek.Saturday
                        strDayPrefix = "Sat"
                        intDay = 5
                End Select

                ' A new output row starts when the group key changes from the previous entry. In
                ' either mode that means section or narrative; in employee mode also org, and in
                ' client mode also employee. Timesheet type applies in any mode, because And binds
                ' tighter than Or. Only the previous entry is compared, so each group's entries
                ' must arrive consecutively, or the group splits across several rows.
                If (pClientOfEmployeeTimesheet = "E"c And strOrgID <> strPrevOrgID) Or intClientSectionId <> intPrevClientSectionId Or strNarrative <> strPrevNarrative Or (pClientOfEmployeeTimesheet = "C"c And strEmployeeId <> strPrevEmployeeId Or strTimesheetType <> strPrevTimesheetType) Then
                    ' For the first group there is nothing to add yet, which shows as the previous
                    ' key still holding the InitialValue marker. Later groups add the finished row
                    ' and start a fresh one.
                    If (pClientOfEmployeeTimesheet = "E"c And strPrevOrgID <> "InitialValue") Or (pClientOfEmployeeTimesheet = "C"c And strPrevEmployeeId <> "InitialValue") Then
                        tblTimesheets.Rows.Add(tblRow)
                        tblRow = tblTimesheets.NewRow
                        tblRow("WeekStartingDate") = pWeekStarting
                    End If
                    tblRow("EmployeeID") = strEmployeeId
                    tblRow("Type") = strTimesheetType
                    tblRow("OrgID") = strOrgID
                    tblRow("ClientSectionID") = intClientSectionId
                    tblRow("Narrative") = strNarrative
                    tblRow("Rate") = strRate
                    strPrevEmployeeId = strEmployeeId
                    strPrevTimesheetType = strTimesheetType
                    strPrevOrgID = strOrgID
                    intPrevClientSectionId = intClientSectionId
                    strPrevNarrative = strNarrative
                End If

                ' If two entries in one group fall on the same weekday, the later one overwrites
                ' the earlier in these columns. The row-version bytes are kept as Base64 text to
                ' fit the String column.
                tblRow(strDayPrefix & "ID") = sqlRdr.GetInt32(0)
                tblRow(strDayPrefix & "Hours") = sqlRdr.GetTimeSpan(12)
                tblRow(strDayPrefix & "Status") = sqlRdr.GetInt16(13)
                tblRow(strDayPrefix & "RowVersion") = Convert.ToBase64String(sqlRdr.GetSqlBinary(16).Value)


                ' A status at or above the Locked enum value marks that weekday locked for the
                ' whole week, whichever group the entry belongs to.
                intLockedstatus = 0
                If Not tblRow(strDayPrefix & "Status") Is Nothing AndAlso
                Not TypeOf tblRow(strDayPrefix & "Status") Is DBNull Then
                    Integer.TryParse(tblRow(strDayPrefix & "Status").ToString, intLockedstatus)
                    If intLockedstatus >= SOLMELIN.MyEnums.Timesheet_Status_Locked Then
                        pDailyLockedStatus(intDay) = True
                    End If
                End If

            Loop
            ' Reading any entry sets strPrevOrgID, so the last row under construction is added
            ' whenever at least one entry was read. With none, the table stays empty.
            If strPrevOrgID <> "InitialValue" Then
                tblTimesheets.Rows.Add(tblRow)
            End If
            sqlRdr.Close()
            sqlRdr = Nothing

        Catch ex As Exception
            ' The error is reported with the employee, week and type as context and is not
            ' rethrown, so the caller may receive a partly filled table.
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, pEmployeeID & " " & pWeekStarting.ToShortDateString & " " & pType, gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally

            sqlConn.Close()
            sqlConn.Dispose()
            sqlConn = Nothing
            sqlCommand.Dispose()
            sqlCommand = Nothing

        End Try

        Return tblTimesheets
    End Function
    ''' <summary>
    ''' Sends extra hours for one employee, date, org, section and narrative to the procedure,
    ''' together with the standard VAT rate and the current user. pJobId and pJobDetailId go in as
    ''' inputs and are replaced by the output IDs, becoming 0 when the procedure returns NULL.
    ''' </summary>
    Public Sub UpdateExtraHoursOnActiveInvoice(
                                                pEmployeeID As String,
                                                pDate As Date,
                                                pOrgID As String,
                                                pClientSectionId As Integer,
                                                pNarrative As String,
                                                pHours As TimeSpan,
                                                ByRef pJobId As Integer,
                                                ByRef pJobDetailId As Integer)
        'Updates a timesheet entry to account for extra hours worked on a currently active invoice

        Dim sqlConn As New SqlConnection(InsightSettings.gConn)
        Dim sqlComm As SqlCommand = sqlConn.CreateCommand

        With sqlComm
            .Parameters.Add("@EmployeeID", SqlDbType.NVarChar, 10).Value = pEmployeeID
            .Parameters.Add("@Date", SqlDbType.DateTime).Value = pDate
            .Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = pOrgID
            .Parameters.Add("@ClientSectionID", SqlDbType.Int).Value = pClientSectionId
            .Parameters.Add("@Narrative", SqlDbType.NVarChar, 255).Value = pNarrative
            .Parameters.Add("@Total", SqlDbType.Time).Value = pHours
            .Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = InsightSettings.gUser.ID
            .Parameters.Add("@StandardVATRate", SqlDbType.Decimal).Value = InsightSettings.gVATRate_Standard
            .Parameters.Add("@JobID", SqlDbType.Int).Value = pJobId
            .Parameters.Add("@JobDetailID", SqlDbType.Int).Value = pJobDetailId
            .Parameters.Add("@UpdatedJobID", SqlDbType.Int).Direction = ParameterDirection.Output
            .Parameters.Add("@UpdatedJobDetailID", SqlDbType.Int).Direction = ParameterDirection.Output
            .Parameters.Add("@ReturnCode", SqlDbType.Int).Direction = ParameterDirection.Output
            .CommandText = "uspUpdateExtraHoursOnActiveInvoice"
            .CommandType = CommandType.StoredProcedure
        End With

        Try
            sqlConn.Open()
            sqlComm.ExecuteNonQuery()
            If sqlComm.Parameters("@UpdatedJobID").Value Is DBNull.Value Then
                pJobId = Nothing
            Else
                pJobId = CInt(sqlComm.Parameters("@UpdatedJobID").Value)
            End If
            If sqlComm.Parameters("@UpdatedJobDetailID").Value Is DBNull.Value Then
                pJobDetailId = Nothing
            Else
                pJobDetailId = CInt(sqlComm.Parameters("@UpdatedJobDetailID").Value)
            End If
        Catch ex As Exception
            ' The error is reported but not rethrown. If ExecuteNonQuery fails, pJobId and
            ' pJobDetailId keep the values the caller passed in.
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName,
                                       gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            sqlConn.Close()
            sqlConn.Dispose()
            sqlConn = Nothing
            sqlComm.Dispose()
            sqlComm = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Builds the branch's weekly timesheets through the procedure. It returns True on success;
    ''' failures are rethrown after the Finally cleanup, so False is never returned.
    ''' </summary>
    Public Function CreateWeeklyTimesheet(pBranchID As Integer,
                                             pWeekStartingDate As Date,
                                             pUserID As String,
                                             pClientSectionID As Integer) As Boolean
        'Generates the weekly Timesheets based on the rota,regular rates and indivudual employee leave for the given week, for the given branch
        Dim sqlConn As New SqlConnection(InsightSettings.gConn)
        Dim sqlComm As SqlCommand = sqlConn.CreateCommand
        With sqlComm
            .Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
            .Parameters.Add("@WeekStartingDate", SqlDbType.DateTime).Value = pWeekStartingDate
            .Parameters.Add("@ClientSectionID", SqlDbType.Int).Value = pClientSectionID
            .Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
            .CommandText = "uspCreateWeeklyTimesheet"
            .CommandType = CommandType.StoredProcedure
        End With
        Try
            sqlConn.Open()
            sqlComm.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        Finally
            sqlConn.Close()
            sqlConn.Dispose()
            sqlConn = Nothing
            sqlComm.Dispose()
            sqlComm = Nothing
        End Try
        CreateWeeklyTimesheet = True
    End Function

    ''' <summary>
    ''' Creates timesheets for one branch's bank holiday date. It returns True on success, and
    ''' exceptions propagate to the caller after cleanup.
    ''' </summary>
    Public Function CreateBankHolidayTimesheet(pBranchID As Integer,
                                             pBankHolidayDate As Date,
                                             pUserID As String) As Boolean
        Dim sqlConn As New SqlConnection(InsightSettings.gConn)
        Dim sqlComm As SqlCommand = sqlConn.CreateCommand
        With sqlComm
            .Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
            .Parameters.Add("@BankHolidayDate", SqlDbType.DateTime).Value = pBankHolidayDate
            .Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
            .CommandText = "uspCreateBankHolidayTimesheets"
            .CommandType = CommandType.StoredProcedure
        End With
        Try
            sqlConn.Open()
            sqlComm.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        Finally
            sqlConn.Close()
            sqlConn.Dispose()
            sqlConn = Nothing
            sqlComm.Dispose()
            sqlComm = Nothing
        End Try
        CreateBankHolidayTimesheet = True
    End Function

    ''' <summary>
    ''' Counts entries for the employee, calendar day and narrative; pDate.Date drops any time of
    ''' day before sending. On error the problem is reported and the count stays 0, so the result is
    ''' False, the same as when no entry exists.
    ''' </summary>
    Public Function CheckTimesheetEntryExists(pDate As Date, pEmployeeID As String, pNarrative As String) As Boolean
        Dim intTotalRecs As Integer = 0
        Dim sqlConn As New SqlConnection(InsightSettings.gConn)
        Dim sqlComm As SqlCommand = sqlConn.CreateCommand
        With sqlComm
            .Parameters.Add("@Date", SqlDbType.DateTime).Value = pDate.Date
            .Parameters.Add("@EmployeeID", SqlDbType.NVarChar, 10).Value = pEmployeeID
            .Parameters.Add("@Narrative", SqlDbType.NVarChar, 255).Value = pNarrative
            .Parameters.Add("@TotalRecs", SqlDbType.Int).Direction = ParameterDirection.Output
            .CommandText = "uspCheckTimesheetEntryExists"
            .CommandType = CommandType.StoredProcedure
        End With

        Try
            sqlConn.Open()
            sqlComm.ExecuteNonQuery()
            intTotalRecs = CInt(sqlComm.Parameters("@TotalRecs").Value)
        Catch ex As Exception
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName,
                                   gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            sqlConn.Close()
            sqlConn.Dispose()
            sqlConn = Nothing
            sqlComm.Dispose()
            sqlComm = Nothing
        End Try
        If intTotalRecs > 0 Then
            CheckTimesheetEntryExists = True
        Else
            CheckTimesheetEntryExists = False
        End If
    End Function

    ''' <summary>
    ''' Sets the reconciled flag and narrative on one timesheet exception as the given user. It
    ''' returns True on success and rethrows any exception, so False is never returned.
    ''' </summary>
    Public Function ReconcileEmployeeTimesheetException(pUserID As String,
                                                    pTimesheetID As Integer,
                                                    pReconciled As Boolean,
                                                    pNarrative As String) As Boolean
        'Updates timesheet exception record to be ignored when monitoring timesheet exceptions
        Dim sqlConn As New SqlConnection(InsightSettings.gConn)
        Dim sqlComm As SqlCommand = sqlConn.CreateCommand
        With sqlComm
            .Parameters.Add("@TimesheetID", SqlDbType.Int).Value = pTimesheetID
            .Parameters.Add("@Reconciled", SqlDbType.Bit).Value = pReconciled
            .Parameters.Add("@Narrative", SqlDbType.NVarChar, 255).Value = pNarrative
            .Parameters.Add("@User", SqlDbType.NVarChar, 10).Value = pUserID
            .CommandText = "uspReconcileTimesheetException"
            .CommandType = CommandType.StoredProcedure
        End With

        Try
            sqlConn.Open()
            sqlComm.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            sqlConn.Close()
            sqlConn.Dispose()
            sqlConn = Nothing
            sqlComm.Dispose()
            sqlComm = Nothing
        End Try
        ReconcileEmployeeTimesheetException = True
    End Function

    ''' <summary>
    ''' Same as the employee version, but the exception is identified by client section and date
    ''' instead of a timesheet ID. It returns True on success and rethrows failures.
    ''' </summary>
    Public Function ReconcileClientTimesheetException(pUserID As String,
                                                  pClientSectionID As Integer,
                                                  pDate As Date,
                                                  pReconciled As Boolean,
                                                  pNarrative As String) As Boolean
        'Updates timesheet exception record to be ignored when monitoring timesheet exceptions
        Dim sqlConn As New SqlConnection(InsightSettings.gConn)
        Dim sqlComm As SqlCommand = sqlConn.CreateCommand
        With sqlComm
            .Parameters.Add("@ClientSectionID", SqlDbType.Int).Value = pClientSectionID
            .Parameters.Add("@Date", SqlDbType.DateTime).Value = pDate
            .Parameters.Add("@Reconciled", SqlDbType.Bit).Value = pReconciled
            .Parameters.Add("@Narrative", SqlDbType.NVarChar, 255).Value = pNarrative
            .Parameters.Add("@User", SqlDbType.NVarChar, 10).Value = pUserID
            .CommandText = "uspReconcileClientTimesheetException"
            .CommandType = CommandType.StoredProcedure
        End With

        Try
            sqlConn.Open()
            sqlComm.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            sqlConn.Close()
            sqlConn.Dispose()
            sqlConn = Nothing
            sqlComm.Dispose()
            sqlComm = Nothing
        End Try
        ReconcileClientTimesheetException = True
    End Function

    ''' <summary>
    ''' Sends only a narrative for the section and date, with no reconciled flag. It returns True on
    ''' success and rethrows any failure to the caller.
    ''' </summary>
    Public Function UpdateReconciledNarrative(pUserID As String,
                                                  pClientSectionID As Integer,
                                                  pDate As Date,
                                                    pNarrative As String) As Boolean
        'Updates the reconciled narrative for the client section on the given date

        Dim sqlConn As New SqlConnection(InsightSettings.gConn)
        Dim sqlComm As SqlCommand = sqlConn.CreateCommand
        With sqlComm
            .Parameters.Add("@ClientSectionID", SqlDbType.Int).Value = pClientSectionID
            .Parameters.Add("@Date", SqlDbType.DateTime).Value = pDate
            .Parameters.Add("@Narrative", SqlDbType.NVarChar, 255).Value = pNarrative
            .Parameters.Add("@User", SqlDbType.NVarChar, 10).Value = pUserID
            .CommandText = "uspUpdateReconciledNarrative"
            .CommandType = CommandType.StoredProcedure
        End With

        Try
            sqlConn.Open()
            sqlComm.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            sqlConn.Close()
            sqlConn.Dispose()
            sqlConn = Nothing
            sqlComm.Dispose()
            sqlComm = Nothing
        End Try
        UpdateReconciledNarrative = True
    End Function

End Module
