' Shared module helpers that connect DevExpress form editors, stock and task objects, and the
' database. One routine parses a scheduler recurrence XML string and pushes its values into radio
' groups, check boxes, text boxes and combo boxes. Another builds a high-priority Task whose
' reminder date depends on how far off the due date is. The stock routine picks AllocateStock or
' ReturnStock by the sign of a quantity, then writes the resulting balance into up to three
' product grids. The rest convert between feet-and-inches text and metres, and fill a combo box
' with users read through a stored procedure, while the recurrence, stock and user routines report
' caught exceptions through ErrorHandler with the global user, application and mail settings
' instead of rethrowing.
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Text
Imports System.Text.RegularExpressions
Imports System.Xml
Imports DevExpress.Utils
Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraScheduler.Drawing
Imports FluentFTP
Imports SOLMELIN
Imports NorteVo

Partial Public Module CommonFormsubs

    ''' <summary>
    ''' Expects XML whose root element is RecurrenceInfo, and its Type attribute picks the branch: 0
    ''' daily, 1 weekly, 2 monthly, 3 yearly, matching pgrpFrequency indexes 0 to 3. Each optional
    ''' attribute is read in its own Try because the attribute indexer returns Nothing for a missing
    ''' name and .Value then throws, so an absent attribute just leaves that control as it was.
    ''' Malformed XML, a missing root or a missing Type attribute reach the outer handler instead.
    ''' Any other Type value sets nothing.
    ''' </summary>
    Sub NOTUSEDReadRecurranceRule(ByVal pRecurranceRule As String, ByRef pgrpFrequency As RadioGroup, ByRef pgrpDaily As RadioGroup, ByRef pgrpMonthly As RadioGroup, ByRef pgrpYearly As RadioGroup, ByRef ptxtDailyEveryxDays As TextEdit, ByRef pchkMonday As CheckEdit, ByRef pchkTuesday As CheckEdit, ByRef pchkWednesday As CheckEdit, ByRef pchkThursday As CheckEdit, ByRef pchkFriday As CheckEdit, ByRef pchkSaturday As CheckEdit, ByRef pchkSunday As CheckEdit, ByRef ptxtWeeklyRecur As TextEdit, ByRef ptxtMonthlyDay As TextEdit, ByRef ptxtMonthlyDayMonth As TextEdit, ByRef pcboMonthlyCount As ComboBoxEdit, ByRef pcboMonthlyDay As ComboBoxEdit, ByRef ptxtMonthlyTheMonth As TextEdit, ByRef pcboYearlyMonth As ComboBoxEdit, ByRef ptxtYearlyEveryXMonths As TextEdit, ByRef pcboYearlyCount As ComboBoxEdit, ByRef pcboYearlyDay As ComboBoxEdit, ByRef pcboYearlyMonth2 As ComboBoxEdit)
        'Reads RecurrenceRule from Meetings table and populates the recurrence controls.
        Try
            Dim pXMLDoc = New XmlDocument()
            pXMLDoc.LoadXml(pRecurranceRule)

            Dim pRecurrenceXMLNode As XmlNode = pXMLDoc.SelectSingleNode("RecurrenceInfo")
            Dim pFrequency As String = ""
            pFrequency = pRecurrenceXMLNode.Attributes("Type").Value

            Select Case pFrequency
                Case "0"
                    'Daily
                    pgrpFrequency.SelectedIndex = 0
                    Dim pDailyrecur As String = Nothing
                    Try
                        pDailyrecur = pRecurrenceXMLNode.Attributes("Periodicity").Value
                    Catch ex As Exception
                        'There is no periodicity label in the xml
                    End Try
                    Dim pDailyWeekdays As String = Nothing
                    Try
                        pDailyWeekdays = pRecurrenceXMLNode.Attributes("WeekDays").Value
                    Catch ex As Exception
                        'There is no WeekDays label in the xml
                    End Try

                    ' In VB an empty string equals Nothing, so an empty attribute counts as
                    ' absent. When both Periodicity and WeekDays are present, the second test runs
                    ' last and leaves the weekday option selected.
                    If pDailyrecur <> Nothing Then
                        pgrpDaily.SelectedIndex = 0
                        ptxtDailyEveryxDays.Text = pDailyrecur
                    End If
                    If pDailyWeekdays <> Nothing Then
                        pgrpDaily.SelectedIndex = 1
                    End If

                Case "1"
                    'Weekly
                    pgrpFrequency.SelectedIndex = 1
                    Try
                        ptxtWeeklyRecur.Text = pRecurrenceXMLNode.Attributes("Periodicity").Value
                    Catch ex As Exception
                    End Try
                    Dim pSelectedDays As Decimal = 0.00
                    Try
                        pSelectedDays = CDec(pRecurrenceXMLNode.Attributes("WeekDays").Value)
                    Catch ex As Exception
                    End Try
                    ' All seven boxes are cleared first so that days from a previously shown rule
                    ' do not stay ticked.
                    pchkMonday.Checked = False
                    pchkTuesday.Checked = False
                    pchkWednesday.Checked = False
                    pchkThursday.Checked = False
                    pchkFriday.Checked = False
                    pchkSaturday.Checked = False
                    pchkSunday.Checked = False
                    ' WeekDays is a bit mask written out as a 7-character binary string. The
                    ' rightmost character (value 1) is Sunday, then Monday (2) and leftwards up to
                    ' Saturday (64). Example: 62 becomes 0111110, ticking Monday to Friday and
                    ' leaving Saturday and Sunday clear. A missing attribute gives 0 and no ticks,
                    ' and a value of 128 or more makes a longer string, which shifts every
                    ' position.
                    Dim pBinarySelectedDays As String = Convert.ToString(CLng(pSelectedDays), 2).PadLeft(7, "0"c)
                    If pBinarySelectedDays.Substring(5, 1) = "1" Then
                        pchkMonday.Checked = True
                    End If
                    If pBinarySelectedDays.Substring(4, 1) = "1" Then
                        pchkTuesday.Checked = True
                    End If
                    If pBinarySelectedDays.Substring(3, 1) = "1" Then
                        pchkWednesday.Checked = True
                    End If
                    If pBinarySelectedDays.Substring(2, 1) = "1" Then
                        pchkThursday.Checked = True
                    End If
                    If pBinarySelectedDays.Substring(1, 1) = "1" Then
                        pchkFriday.Checked = True
                    End If
                    If pBinarySelectedDays.Substring(0, 1) = "1" Then
                        pchkSaturday.Checked = True
                    End If
                    If pBinarySelectedDays.Substring(6, 1) = "1" Then
                        pchkSunday.Checked = True
                    End If

                Case "2"
                    'Monthly
                    pgrpFrequency.SelectedIndex = 2
                    Dim pWeekOfMonth As Decimal = 0.00
                    Try
                        pWeekOfMonth = CDec(pRecurrenceXMLNode.Attributes("WeekOfMonth").Value)
                    Catch ex As Exception
                    End Try
                    ' WeekOfMonth missing or zero selects the day-number form, and any other value
                    ' selects the ordinal-week-and-weekday form.
                    Select Case pWeekOfMonth
                        Case Is = 0.00
                            'Day Number format
                            pgrpMonthly.SelectedIndex = 0
                            Try
                                ptxtMonthlyDay.Text = pRecurrenceXMLNode.Attributes("DayNumber").Value
                            Catch ex As Exception
                            End Try
                            Try
                                ' Periodicity fills ptxtMonthlyDayMonth here and
                                ' ptxtMonthlyTheMonth in the ordinal form, so each form keeps its
                                ' own box.
                                ptxtMonthlyDayMonth.Text = pRecurrenceXMLNode.Attributes("Periodicity").Value
                            Catch ex As Exception
                            End Try
                        Case Else
                            'Count and Day format
                            pgrpMonthly.SelectedIndex = 1
                            Try
                                ' WeekOfMonth is 1-based and the combo index is 0-based, so
                                ' WeekOfMonth 2 selects index 1.
                                pcboMonthlyCount.SelectedIndex = CInt(pRecurrenceXMLNode.Attributes("WeekOfMonth").Value) - 1
                            Catch ex As Exception
                            End Try
                            Dim pSelectedDays As Decimal = 0.00
                            Try
                                pSelectedDays = CDec(pRecurrenceXMLNode.Attributes("WeekDays").Value)
                            Catch ex As Exception
                            End Try
                            ' Using the bit positions from the weekly branch, 127 is all seven
                            ' days, 62 is Monday to Friday, and 65 is Saturday plus Sunday. The
                            ' single-bit values 2 up to 64 and then 1 are Monday through Saturday
                            ' and then Sunday, giving combo indexes 0 to 9. Any other combination
                            ' leaves the combo unchanged.
                            Select Case pSelectedDays
                                Case 127
                                    pcboMonthlyDay.SelectedIndex = 0
                                Case 62
                                    pcboMonthlyDay.SelectedIndex = 1
                                Case 65
                                    pcboMonthlyDay.SelectedIndex = 2
                                Case 2
                                    pcboMonthlyDay.SelectedIndex = 3
                                Case 4
                                    pcboMonthlyDay.SelectedIndex = 4
                                Case 8
                                    pcboMonthlyDay.SelectedIndex = 5
                                Case 16
                                    pcboMonthlyDay.SelectedIndex = 6
                                Case 32
                                    pcboMonthlyDay.SelectedIndex = 7
                                Case 64
                                    pcboMonthlyDay.SelectedIndex = 8
                                Case 1
                                    pcboMonthlyDay.SelectedIndex = 9
                            End Select
                            'select case of sun, mon, tue, wed, thu, fri, sat, day 8=D,W,E
                            Try
                                ptxtMonthlyTheMonth.Text = pRecurrenceXMLNode.Attributes("Periodicity").Value
                            Catch ex As Exception
                            End Try
                    End Select
                Case "3"
                    'Yearly
                    pgrpFrequency.SelectedIndex = 3
                    ' WeekOfMonth is kept as text here and compared with "0", unlike the numeric
                    ' test in the monthly branch. A missing attribute therefore takes the
                    ' day-of-month form, but text such as "0.0" takes the ordinal form.
                    Dim pWeekOfMonth As String = "0"
                    Try
                        pWeekOfMonth = pRecurrenceXMLNode.Attributes("WeekOfMonth").Value
                    Catch ex As Exception
                    End Try
                    Select Case pWeekOfMonth
                        Case "0"
                            pgrpYearly.SelectedIndex = 0
                            '=Reccount if there is no week of month then is day of month
                            Try
                                ' The yearly day-of-month form puts DayNumber into
                                ' ptxtYearlyEveryXMonths and turns the 1-based Month attribute
                                ' into a 0-based index in pcboYearlyMonth.
                                ptxtYearlyEveryXMonths.Text = pRecurrenceXMLNode.Attributes("DayNumber").Value
                            Catch ex As Exception
                            End Try
                            Try
                                pcboYearlyMonth.SelectedIndex = CInt(pRecurrenceXMLNode.Attributes("Month").Value) - 1
                            Catch ex As Exception
                            End Try
                        Case Else
                            pgrpYearly.SelectedIndex = 1
                            'select case of month count, day
                            Try
                                pcboYearlyCount.SelectedIndex = CInt(pRecurrenceXMLNode.Attributes("WeekOfMonth").Value) - 1
                            Catch ex As Exception
                            End Try
                            Try
                                ' The ordinal form uses pcboYearlyMonth2 for the month, again
                                ' Month minus one. The weekday mask then maps to pcboYearlyDay
                                ' exactly as in the monthly branch.
                                pcboYearlyMonth2.SelectedIndex = CInt(pRecurrenceXMLNode.Attributes("Month").Value) - 1
                            Catch ex As Exception
                            End Try
                            Dim pSelectedDays As Decimal = 0.00
                            Try
                                pSelectedDays = CDec(pRecurrenceXMLNode.Attributes("WeekDays").Value)
                            Catch ex As Exception
                            End Try
                            Select Case pSelectedDays
                                Case 127
                                    pcboYearlyDay.SelectedIndex = 0
                                Case 62
                                    pcboYearlyDay.SelectedIndex = 1
                                Case 65
                                    pcboYearlyDay.SelectedIndex = 2
                                Case 2
                                    pcboYearlyDay.SelectedIndex = 3
                                Case 4
                                    pcboYearlyDay.SelectedIndex = 4
                                Case 8
                                    pcboYearlyDay.SelectedIndex = 5
                                Case 16
                                    pcboYearlyDay.SelectedIndex = 6
                                Case 32
                                    pcboYearlyDay.SelectedIndex = 7
                                Case 64
                                    pcboYearlyDay.SelectedIndex = 8
                                Case 1
                                    pcboYearlyDay.SelectedIndex = 9
                            End Select
                    End Select

            End Select

        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        End Try

    End Sub

    Public Sub SaveAppointmentTask(ByVal pOrgID As String, ByVal pTask As String, ByVal pDueDate As Date)
        Dim pNewReminder As New Task With {.LinkedReference = pOrgID _
                    , .TaskDetails = pTask _
                    , .DueDate = pDueDate.Date
                    }
        ' Whole days are counted from today's midnight to pDueDate, and the count is truncated.
        ' Example: a due date 20 days away falls in the middle band, so the reminder comes 11 days
        ' from today, and 40 days away gives a reminder 10 days from today. Anything under 7 days,
        ' including past dates, reminds on the due date itself and keeps pDueDate's time of day.
        Dim ts = pDueDate.Subtract(Now.Date)
        If ts.Days < 7 Then
            pNewReminder.ReminderDate = pDueDate
        ElseIf ts.Days < 30 Then
            pNewReminder.ReminderDate = pDueDate.AddDays(-9)
        Else
            pNewReminder.ReminderDate = pDueDate.AddDays(-30)
        End If
        pNewReminder.Priority = "H"c
        pNewReminder.Status = "N"c
        pNewReminder.Type = "I"c
        pNewReminder.AutoReminder = True
        pNewReminder.UserID = gUser.ID
        ' The task is only handed to UpdateLinkedReferenceTask with the user ID, and this method
        ' stores it nowhere else.
        pNewReminder.UpdateLinkedReferenceTask(gUser.ID) 'add job no, Org/Ind name


    End Sub

    ''' <summary>
    ''' Returns the signed number of units the stock call reported as moved, not the new balance.
    ''' Job types X, Q and B, and a zero quantity without pVoidNoReturn, skip all stock work and
    ''' return pNoOfUnits unchanged. thisJob is read before the Try, so a Nothing job throws to the
    ''' caller.
    ''' </summary>
    Public Function UpdateStockLevelsonGridViewsandDB(ByVal pProductCode As String, ByVal pNoOfUnits As Decimal, ByVal pStockItem As Boolean, ByVal pBranchID As Integer, thisJob As Job, ByRef gvAllProducts As GridView, ByRef gvAllProductsSingleCurrency As GridView, ByRef gvFavourites As GridView, ByVal pComments As String, ByVal pVoidNoReturn As Boolean, ByVal pValueNET As Decimal, ByVal pValueVAT As Decimal, ByVal pValueGross As Decimal, ByVal pUnitPrice As Decimal, ByVal pVATRate As Decimal) As Decimal
        If thisJob.TypeOfJob = "X" Or thisJob.TypeOfJob = "Q" Or thisJob.TypeOfJob = "B" Or (pNoOfUnits = 0.00 And pVoidNoReturn = False) Then
            Return pNoOfUnits
        End If
        Dim pUnitsMoved As Decimal = 0
        Dim pNewStockBalance As Decimal = 0
        Try
            ' The sign of pNoOfUnits picks the movement. Negative goes to AllocateStock as a
            ' positive quantity under "Sale", positive goes to ReturnStock under "Void", and zero
            ' with pVoidNoReturn goes to ReturnStock under "Void-NR". pUnitsMoved is passed into
            ' each call, and whatever it holds afterwards becomes the result.
            If pNoOfUnits < 0.0 Then
                'TRANSACTION is a Voided SaleStockMovement, need to re-add the subtracted stock by entering a negative stock transaction
                pNewStockBalance = AllocateStock(Nothing, Nothing, "Sale", thisJob.OrgId, pBranchID, pProductCode, pNoOfUnits * -1, gUser.ID, pStockItem, thisJob.ISOCurrencyCode, pUnitsMoved, pComments, pValueNET, pValueVAT, pValueGross, Nothing, thisJob.Id, 0, pUnitPrice, pVATRate)
            ElseIf pNoOfUnits > 0.0 Then
                'TRANSACTION is a Voided ReturnStockMovement, need to re-subtract the added back stock by entering a positive stock transaction (undo the voided stock)
                pNewStockBalance = ReturnStock(Nothing, Nothing, "Void", thisJob.OrgId, pBranchID, pProductCode, pNoOfUnits, Nothing, gUser.ID, pStockItem, pUnitsMoved, pComments, pValueNET, pValueVAT, pValueGross, thisJob.Id, 0, pUnitPrice, pVATRate)
            ElseIf pNoOfUnits = 0.0 And pVoidNoReturn Then
                'No units returned
                pNewStockBalance = ReturnStock(Nothing, Nothing, "Void-NR", thisJob.OrgId, pBranchID, pProductCode, pNoOfUnits, Nothing, gUser.ID, pStockItem, pUnitsMoved, pComments, pValueNET, pValueVAT, pValueGross, thisJob.Id, 0, pUnitPrice, pVATRate)
            End If
            ' Only stock items refresh the grids. In each grid, the first row whose ProductCode
            ' and BranchID texts both match gets the new balance, and then the loop stops. Both
            ' cells are read on every row because And does not short-circuit, so a Nothing cell
            ' throws and ends in the Catch below.
            If pStockItem = True Then
                'Update stock levels on the CURRENT grid view
                If gvAllProducts IsNot Nothing Then
                    If gvAllProducts.DataRowCount > 0 Then
                        For i As Integer = 0 To gvAllProducts.DataRowCount - 1
                            If gvAllProducts.GetRowCellValue(i, gvAllProducts.Columns("ProductCode")).ToString = pProductCode And gvAllProducts.GetRowCellValue(i, gvAllProducts.Columns("BranchID")).ToString = pBranchID.ToString Then
                                gvAllProducts.SetRowCellValue(i, gvAllProducts.Columns("StockLevel"), pNewStockBalance)
                                Exit For
                            End If
                        Next
                    End If
                End If
                If gvAllProductsSingleCurrency IsNot Nothing Then
                    If gvAllProductsSingleCurrency.DataRowCount > 0 Then
                        For i As Integer = 0 To gvAllProductsSingleCurrency.DataRowCount - 1
                            If gvAllProductsSingleCurrency.GetRowCellValue(i, gvAllProductsSingleCurrency.Columns("ProductCode")).ToString = pProductCode And gvAllProductsSingleCurrency.GetRowCellValue(i, gvAllProductsSingleCurrency.Columns("BranchID")).ToString = pBranchID.ToString Then
                                gvAllProductsSingleCurrency.SetRowCellValue(i, gvAllProductsSingleCurrency.Columns("StockLevel"), pNewStockBalance)
                                Exit For
                            End If
                        Next
                    End If
                End If
                If gvFavourites IsNot Nothing Then
                    If gvFavourites.DataRowCount > 0 Then
                        For i As Integer = 0 To gvFavourites.DataRowCount - 1
                            If gvFavourites.GetRowCellValue(i, gvFavourites.Columns("ProductCode")).ToString = pProductCode And gvFavourites.GetRowCellValue(i, gvFavourites.Columns("BranchID")).ToString = pBranchID.ToString Then
                                ' StockLevel is made editable before the value is written into the
                                ' favourites grid, and it stays editable afterwards.
                                gvFavourites.Columns("StockLevel").OptionsColumn.AllowEdit = True
                                gvFavourites.SetRowCellValue(i, gvFavourites.Columns("StockLevel"), pNewStockBalance)
                                Exit For
                            End If
                        Next
                    End If
                End If
            End If
        Catch ex As Exception
            ' After an error is reported the function still returns pUnitsMoved below.
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        End Try

        'Update the ISC calculated net,VAT,gross values (when returned no cost incurred)
        If pNoOfUnits < 0.0 Then
            ' Negating here restores the caller's sign after AllocateStock was given a positive
            ' quantity. For example, input -3 with 3 units moved returns -3. After a caught error,
            ' whatever pUnitsMoved held at that point is returned.
            pUnitsMoved *= -1
        End If
        Return pUnitsMoved
    End Function

    ''' <summary>
    ''' Reads runs of digits from text such as 6'2. A run starting at position 0 is feet, and every
    ''' other run is inches, with a later run overwriting an earlier one so only the last counts.
    ''' Text not starting with a digit leaves feet at 0. Example: "6'2" gives 6 / 3.2808399 = 1.8288
    ''' plus 2 * 0.025400051 = 0.0508, total 1.8796, rounded to 1.88.
    ''' </summary>
    Public Function ConvertToMetres(ByVal pFeetInches As String) As Decimal
        Dim pFeet As Integer
        Dim pInches As Integer
        Try
            ' Item.Value is converted implicitly to Integer. A digit run too large for Integer
            ' throws, and the empty Catch then keeps whatever was parsed so far, with the rest
            ' left at zero.
            For Each Item As Match In Regex.Matches(pFeetInches, "\d+")
                If Item.Index = 0 Then
                    pFeet = Item.Value
                Else
                    pInches = Item.Value
                End If
            Next
        Catch ex As Exception
        End Try
        Return Math.Round(CDec(pFeet / 3.2808399 + pInches * 0.025400051), 2)

    End Function

    Public Function ConvertToFeetInces(ByVal pMetres As String) As String
        ' pMetres must be numeric, or CDec throws to the caller. Total inches are rounded with
        ' banker's rounding, then split into whole feet and leftover inches. Example: 1.78 m is
        ' 70.08 inches, giving 5 feet and 10 inches, so "5'-10""".
        Dim pFeet As Integer = CInt(Math.Round(CDbl(CDec(pMetres)) * 39.370079, 0)) \ 12
        ' Both lines round the same total, so feet and inches come from one value. \ and Mod
        ' truncate toward zero, so a negative input gives negative feet and inches: -1.78 m gives
        ' -5 feet and -10 inches.
        Dim pInches As Integer = CInt(Math.Round(CDbl(CDec(pMetres)) * 39.370079, 0)) Mod 12
        Return pFeet.ToString & "'-" & pInches.ToString & """"

    End Function

    ''' <summary>
    ''' Appends one entry per row from uspReadUsers, called with UserID NULL and UnlockRecords
    ''' false, to the combo's existing items without clearing them, and returns how many were added.
    ''' Each entry is column 0, " - ", column 2, two spaces, then column 1, so all three columns
    ''' must be non-null strings or GetString throws.
    ''' </summary>
    Public Function LoadUsers(ByVal pCBOUserList As ComboBoxEdit) As Integer
        Dim pCount As Integer
        Dim pConn As SqlConnection = New SqlConnection(gConn)
        Dim pSelectCmd As SqlCommand = pConn.CreateCommand
        pSelectCmd.CommandText = "uspReadUsers"
        pSelectCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        pSelectCmd.Parameters.Add("@UnlockRecords", SqlDbType.Bit).Value = False
        pSelectCmd.CommandType = CommandType.StoredProcedure

        Try
            pConn.Open()

            Dim pDR As SqlDataReader = pSelectCmd.ExecuteReader()
            Do While pDR.Read()

                pCBOUserList.Properties.Items.Add(pDR.GetString(0) & " - " & pDR.GetString(2) & "  " & pDR.GetString(1))
                pCount += 1
            Loop
            pDR.Close()
            pDR = Nothing
        Catch ex As Exception
            ' If a read fails partway, the items already added stay in the combo and the returned
            ' count matches them.
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            pConn.Close()
            pConn.Dispose()
            pConn = Nothing
            pSelectCmd.Dispose()
            pSelectCmd = Nothing
        End Try
        Return pCount

    End Function

End Module
