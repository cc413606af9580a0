' Reads product and car lookup data through stored procedures on the gConn connection string,
' saves or deletes recurring all-day calendar appointments, and builds RecurrenceInfo XML strings.
' Each database routine creates, opens and releases its own connection, so none of them depend on
' each other's state. SaveRecurringCalendarEntry takes a recurrence rule string such as the one
' BuildAnnualRecurenceRule returns. It either deletes the given appointment or stores a rebuilt
' one, and hands the result back through its ByRef parameter. Both XML builders write one
' RecurrenceInfo element into a memory stream and return it without the XML declaration.
Imports DevExpress.LookAndFeel
Imports DevExpress.XtraEditors
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraGrid.Views.Base
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.Grid.ViewInfo
Imports SOLMELIN
Imports NorteVo
Imports System.IO
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports System.Xml

Partial Public Module CommonFormsubs

    ''' <summary>
    ''' Runs uspReadLinkedProductDetails2 and returns every table it yields in a new DataSet. A
    ''' SqlException is caught and ignored, so on a database error the caller gets whatever Fill had
    ''' loaded so far, possibly no tables at all. Other exception types still propagate after the
    ''' Finally block releases the adapter, command and connection.
    ''' </summary>
    Public Function ReadLinkedProductDetails(ByVal pBranchID As Integer, ByVal pProductCategoryID As String, ByVal pProductSubCategoryID As String, ByVal pProductCode As String, ByVal pActiveOnly As Boolean) As DataSet
        Dim pConn As New SqlConnection(gConn), pComm As SqlCommand
        Dim pParam As SqlParameter
        Dim pDA As New SqlDataAdapter
        Dim pDS As New DataSet

        pComm = pConn.CreateCommand
        pParam = pComm.Parameters.Add("@BranchID", SqlDbType.Int)
        pParam.Value = pBranchID
        ' The category, subcategory and product code parameters are all declared as NVarChar with
        ' a size of 10.
        pParam = pComm.Parameters.Add("@CategoryID", SqlDbType.NVarChar, 10)
        pParam.Value = pProductCategoryID
        pParam = pComm.Parameters.Add("@SubCategoryID", SqlDbType.NVarChar, 10)
        pParam.Value = pProductSubCategoryID
        pParam = pComm.Parameters.Add("@ProductCode", SqlDbType.NVarChar, 10)
        pParam.Value = pProductCode
        pParam = pComm.Parameters.Add("@ActiveOnly", SqlDbType.Bit)
        pParam.Value = pActiveOnly
        pComm.CommandText = "uspReadLinkedProductDetails2"
        pComm.CommandType = CommandType.StoredProcedure

        Try
            ' Because the connection is opened here, Fill leaves it open when it finishes. The
            ' Close in Finally is what releases it.
            pConn.Open()
            pDA.SelectCommand = pComm
            pDA.Fill(pDS)
        Catch ex As SqlException
            'No details
        Finally
            pDA.Dispose()
            pComm.Dispose()
            pConn.Close()
        End Try

        Return pDS

    End Function

    ''' <summary>
    ''' Clears the combo and then adds the second column of every row returned by uspGetCarMakes.
    ''' The items are cleared before the connection opens, so if the query fails the combo is left
    ''' empty or partly filled. The bare Throw passes the error on after Finally has disposed the
    ''' connection and command.
    ''' </summary>
    Public Sub LoadCarMakesCBO(ByVal pcboList As ComboBoxEdit)

        Dim pConn As New SqlConnection(gConn), pComm As SqlCommand
        Dim pDR As SqlDataReader

        pComm = pConn.CreateCommand
        pcboList.Properties.Items.Clear()

        pComm.CommandText = "uspGetCarMakes"
        pComm.CommandType = CommandType.StoredProcedure

        Try
            pConn.Open()

            'Add the rows from the database
            pDR = pComm.ExecuteReader()
            Do While pDR.Read
                ' Ordinal 1 is used here, while LoadCarModelsCBO reads ordinal 0. GetString throws
                ' if that column holds NULL or is not a string type.
                pcboList.Properties.Items.Add(pDR.GetString(1))
            Loop
            pDR.Close()
            pDR = Nothing

        Catch ex As Exception
            Throw
        Finally
            pConn.Close()
            pConn.Dispose()
            pConn = Nothing
            pComm.Dispose()
            pComm = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Fills the combo with the first column of each row that uspGetCarModels returns for the given
    ''' make. Errors are rethrown to the caller after the connection and command are disposed.
    ''' </summary>
    Public Sub LoadCarModelsCBO(ByVal pcboList As ComboBoxEdit, ByVal pCarMake As String)

        Dim pConn As SqlConnection
        Dim pComm As SqlCommand
        Dim pDR As SqlDataReader
        Dim pParam As SqlParameter


        ' In Visual Basic, comparing a String with Nothing treats Nothing as an empty string. Both
        ' Nothing and "" therefore leave before the combo is cleared, so its previous items stay
        ' in place.
        If pCarMake = Nothing Then Exit Sub

        pConn = New SqlConnection(gConn)
        pComm = pConn.CreateCommand

        pcboList.Properties.Items.Clear()

        pComm.CommandText = "uspGetCarModels"
        pComm.CommandType = CommandType.StoredProcedure

        ' The make is sent as VarChar with a size of 100.
        pParam = pComm.Parameters.Add("@Make", SqlDbType.VarChar, 100)
        pParam.Value = pCarMake

        Try
            pConn.Open()

            'Add the rows from the database
            pDR = pComm.ExecuteReader()
            Do While pDR.Read
                pcboList.Properties.Items.Add(pDR.GetString(0))
            Loop
            pDR.Close()
            pDR = Nothing

        Catch ex As Exception
            Throw
        Finally
            pConn.Close()
            pConn.Dispose()
            pConn = Nothing
            pComm.Dispose()
            pComm = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Returns True unless an exception occurs, and reports results through pAppointment. An empty
    ''' rule deletes a saved appointment (UniqueID not 0) and sets the reference to Nothing. A
    ''' non-empty rule saves a freshly built appointment and puts it in the reference. An empty rule
    ''' with UniqueID 0 changes nothing. If pAppointment is Nothing, reading UniqueID throws, and
    ''' the Catch block reports the error and returns False.
    ''' </summary>
    Public Function SaveRecurringCalendarEntry(ByVal pBranchID As Integer, ByVal pRecurrenceRule As String, ByRef pAppointment As Appointment, ByVal pAppointmentType As String, ByVal pSubType As String, ByVal pLinkedReference As String, ByVal pLinkedReferenceDescription As String) As Boolean

        Dim pNewAppointment As New Appointment

        Try
            Select Case pRecurrenceRule
                Case ""
                    'No need to do anything in this method just delete the appointment below
                Case Else
                    pNewAppointment.RecurrenceInfo = pRecurrenceRule


                    'Required to put back on calendar correctly
                    pNewAppointment.Custom_LinkedID = pLinkedReference
                    pNewAppointment.Subject = pLinkedReferenceDescription
                    pNewAppointment.Custom_AppointmentType = pAppointmentType
                    pNewAppointment.Custom_SubType = pSubType
                    pNewAppointment.Custom_BranchID = pBranchID

                    ' A UniqueID of 0 marks a new entry. For example, a call made at any time
                    ' today gives StartDate today at 00:00:00 and EndDate today at 23:59:59. An
                    ' existing entry keeps its ID and both dates.
                    If pAppointment.UniqueID = 0 Then
                        'New entry
                        pNewAppointment.StartDate = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 0, 0, 0)
                        pNewAppointment.EndDate = New DateTime(DateTime.Now.Year, DateTime.Now.Month, DateTime.Now.Day, 23, 59, 59)
                    Else
                        'Updating entry
                        pNewAppointment.UniqueID = pAppointment.UniqueID
                        pNewAppointment.StartDate = pAppointment.StartDate
                        pNewAppointment.EndDate = pAppointment.EndDate
                    End If

                    ' The description joins the type and the linked description with one space, so
                    ' "Service" and "ABC123" give "Service ABC123".
                    pNewAppointment.Description = pAppointmentType & " " & pLinkedReferenceDescription
                    ' These fixed values are written on every save. Apart from UniqueID and the
                    ' dates, nothing else from the passed appointment is carried over. Location,
                    ' reminder and OutLookEntryID are always cleared.
                    pNewAppointment.Type = 1
                    pNewAppointment.Label = 0
                    pNewAppointment.Status = 0
                    pNewAppointment.AllDay = True
                    pNewAppointment.ResourceID = 0
                    pNewAppointment.Location = Nothing
                    pNewAppointment.ReminderInfo = Nothing
                    pNewAppointment.OutLookEntryID = Nothing

            End Select

            'delete entry
            If pRecurrenceRule = "" And pAppointment.UniqueID <> 0 Then
                'Need to delete the appointment
                pAppointment.Delete(gConn)
                pAppointment = Nothing
            Else

                ' When the rule is empty and UniqueID is 0, neither branch runs, so nothing is
                ' written and the function still returns True.
                If pRecurrenceRule <> "" Then
                    'UPDATE or create new appointment now we know the repeat type
                    pNewAppointment.Update(gConn)
                    ' The caller's variable now refers to the newly built object rather than the
                    ' one it passed in.
                    pAppointment = pNewAppointment
                End If
            End If


        Catch ex As Exception
            ' The error is reported using the global user, application and mail settings, and
            ' False tells the caller the save did not complete.
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Builds a yearly rule anchored on the month and day of pDateTime. For month 3, day 5 and year
    ''' Y, it writes Start "03/05/Y 00:00:00", End "03/05/(Y+100) 00:00:00", DayNumber "05" and
    ''' Month "03". Only the year is taken from AddYears(100); the month and day in End always come
    ''' from the input. Type "3" is the value the yearly branch of NOTUSEDBuildRecurrenceRule
    ''' writes. WeekDays "2" is the Monday bit in the list given there.
    ''' </summary>
    Public Function BuildAnnualRecurenceRule(ByVal pDateTime As Date) As String

        Dim pStream As New MemoryStream
        Dim pWriter As New System.Xml.XmlTextWriter(pStream, System.Text.Encoding.UTF8)

        With pWriter
            .WriteStartDocument()
            .WriteStartElement("RecurrenceInfo") 'Info
            .WriteAttributeString("Id", Guid.NewGuid.ToString)
            .WriteAttributeString("Start", pDateTime.Month.ToString("00") & "/" & pDateTime.Day.ToString("00") & "/" & pDateTime.Year.ToString("0000") & " 00:00:00")
            .WriteAttributeString("End", pDateTime.Month.ToString("00") & "/" & pDateTime.Day.ToString("00") & "/" & pDateTime.AddYears(100).Year.ToString("0000") & " 00:00:00")
            .WriteAttributeString("DayNumber", pDateTime.Day.ToString("00"))
            .WriteAttributeString("WeekOfMonth", "0")
            .WriteAttributeString("WeekDays", "2")
            .WriteAttributeString("Month", pDateTime.Month.ToString("00"))
            .WriteAttributeString("OccurrenceCount", "10")
            .WriteAttributeString("Type", "3")

            .WriteEndElement() 'RecurrenceInfo

            .WriteEndDocument()
            .Flush()
        End With
        Dim pStreamReader As New StreamReader(pStream)
        ' Flush has already pushed the whole document into the stream. Seeking back to the start
        ' is needed, otherwise ReadToEnd begins at the end and returns an empty string.
        pStream.Seek(0, SeekOrigin.Begin)
        Dim RecurrenceXml As String = pStreamReader.ReadToEnd()

        ' Closing the writer also closes the MemoryStream. That is why the text is read before
        ' this call and not after it.
        pWriter.Close()

        ' Cutting at "<RecurrenceInfo" drops the XML declaration written by WriteStartDocument and
        ' anything else before the element. Callers receive only the element itself.
        Return RecurrenceXml.Substring(RecurrenceXml.IndexOf("<RecurrenceInfo"))

    End Function

    ''' <summary>
    ''' Returns Nothing when no frequency is selected. Otherwise it writes Start and End as today's
    ''' date, AllDay and OccurrenceCount, then adds Type and further attributes for frequency index
    ''' 0 (daily), 1 (weekly), 2 (monthly) or 3 (yearly). Text box values are copied in as typed,
    ''' without validation. If a later step throws, the error is reported and the element is closed
    ''' and returned with the attributes written up to that point.
    ''' </summary>
    Public Function NOTUSEDBuildRecurrenceRule(ByVal pgrpFrequency As RadioGroup, ByVal pgrpDaily As RadioGroup, ByVal pgrpMonthly As RadioGroup, ByVal pgrpYearly As RadioGroup, ByVal ptxtDailyEveryxDays As TextEdit, ByVal pchkMonday As CheckEdit, ByVal pchkTuesday As CheckEdit, ByVal pchkWednesday As CheckEdit, ByVal pchkThursday As CheckEdit, ByVal pchkFriday As CheckEdit, ByVal pchkSaturday As CheckEdit, ByVal pchkSunday As CheckEdit, ByVal ptxtWeeklyRecur As TextEdit, ByVal ptxtMonthlyDay As TextEdit, ByVal ptxtMonthlyDayMonth As TextEdit, ByVal pcboMonthlyCount As ComboBoxEdit, ByVal pcboMonthlyDay As ComboBoxEdit, ByVal ptxtMonthlyTheMonth As TextEdit, ByVal pcboYearlyMonth As ComboBoxEdit, ByVal ptxtYearlyEveryXMonths As TextEdit, ByVal pcboYearlyCount As ComboBoxEdit, ByVal pcboYearlyDay As ComboBoxEdit, ByVal pcboYearlyMonth2 As ComboBoxEdit) As String

        If pgrpFrequency.SelectedIndex = -1 Then
            Return Nothing
        End If

        Dim pStream As New MemoryStream
        Dim pWriter As New System.Xml.XmlTextWriter(pStream, System.Text.Encoding.UTF8)

        With pWriter
            .WriteStartDocument()
            .WriteStartElement("RecurrenceInfo") 'Info
            .WriteAttributeString("Id", Guid.NewGuid.ToString)
            .WriteAttributeString("Start", Now.Month.ToString("00") & "/" & Now.Day.ToString("00") & "/" & Now.Year.ToString("0000") & " 00:00:00")
            .WriteAttributeString("End", Now.Month.ToString("00") & "/" & Now.Day.ToString("00") & "/" & Now.Year.ToString("0000") & " 00:00:00")
            .WriteAttributeString("AllDay", "True")
            .WriteAttributeString("OccurrenceCount", "10")


            Try

                ' Select Case True runs the first Case whose expression is True. Here that amounts
                ' to choosing by pgrpFrequency.SelectedIndex.
                Select Case True
                    Case pgrpFrequency.SelectedIndex = 0
                        'Daily
                        If IsNothing(pgrpDaily) Then
                            ' Exit Function skips the rest of the method, so the daily branch
                            ' without a daily group returns Nothing rather than XML.
                            Exit Function
                        End If

                        .WriteAttributeString("Type", "0")

                        Select Case pgrpDaily.SelectedIndex
                            Case 0
                                'Every x days
                                .WriteAttributeString("Periodicity", ptxtDailyEveryxDays.Text)
                            Case 1
                                'Week day
                                .WriteAttributeString("WeekDays", "62")
                        End Select

                    Case pgrpFrequency.SelectedIndex = 1
                        'Weekly
                        .WriteAttributeString("Type", "1")

                        ' The checkboxes add bit values together. Monday, Wednesday and Friday
                        ' give 2 + 8 + 32 = 42. Saturday and Sunday give 65, the same value as
                        ' "weekend day" below. Monday to Friday gives 62, the same as "weekday",
                        ' and all seven days give 127, the same as "day". No boxes checked writes
                        ' "0".
                        Dim WeekVal As Decimal = 0
                        If pchkMonday.Checked Then WeekVal += 2
                        If pchkTuesday.Checked Then WeekVal += 4
                        If pchkWednesday.Checked Then WeekVal += 8
                        If pchkThursday.Checked Then WeekVal += 16
                        If pchkFriday.Checked Then WeekVal += 32
                        If pchkSaturday.Checked Then WeekVal += 64
                        If pchkSunday.Checked Then WeekVal += 1

                        .WriteAttributeString("WeekDays", WeekVal.ToString)

                        .WriteAttributeString("Periodicity", ptxtWeeklyRecur.Text)


                    Case pgrpFrequency.SelectedIndex = 2
                        'Monthly
                        .WriteAttributeString("Type", "2")
                        ' "Day N of every M months" form: the day number and the month interval
                        ' come straight from the two text boxes, and WeekOfMonth is fixed at 0.
                        If pgrpMonthly.SelectedIndex = 0 Then 'option day of month
                            .WriteAttributeString("DayNumber", ptxtMonthlyDay.Text)
                            .WriteAttributeString("WeekOfMonth", "0")
                            .WriteAttributeString("Periodicity", ptxtMonthlyDayMonth.Text)

                        ElseIf pgrpMonthly.SelectedIndex = 1 Then 'the x day every x months
                            ' The combo index is shifted by one, so the first entry gives "1".
                            ' With nothing selected the index is -1, which writes "0".
                            .WriteAttributeString("WeekOfMonth", (pcboMonthlyCount.SelectedIndex + 1).ToString)
                            ' Text that matches none of these cases writes no WeekDays attribute
                            ' at all.
                            Select Case pcboMonthlyDay.Text
                                Case "day"
                                    .WriteAttributeString("WeekDays", "127") '"day" set in db like this
                                Case "weekday"
                                    .WriteAttributeString("WeekDays", "62") '"weekday" set in db like this
                                Case "weekend day"
                                    .WriteAttributeString("WeekDays", "65") '"weekend day" set in db like this
                                Case "Monday"
                                    .WriteAttributeString("WeekDays", "2") 'Each day that is to be on this is the number 2,4,8,16,32,64,1 and if more than one day selected then add together. Sat/Sun = 65

                                Case "Tuesday"
                                    .WriteAttributeString("WeekDays", "4")
                                Case "Wednesday"
                                    .WriteAttributeString("WeekDays", "8")
                                Case "Thursday"
                                    .WriteAttributeString("WeekDays", "16")
                                Case "Friday"
                                    .WriteAttributeString("WeekDays", "32")
                                Case "Saturday"
                                    .WriteAttributeString("WeekDays", "64")
                                Case "Sunday"
                                    .WriteAttributeString("WeekDays", "1")
                            End Select
                            ' Periodicity is written in the "the Nth weekday" form from its own
                            ' text box, separate from the one used by the day-of-month option.
                            .WriteAttributeString("Periodicity", ptxtMonthlyTheMonth.Text)


                        End If


                    Case pgrpFrequency.SelectedIndex = 3
                        'Yearly
                        .WriteAttributeString("Type", "3")
                        ' Yearly day-of-month form: DayNumber is taken from
                        ' ptxtYearlyEveryXMonths.
                        If pgrpYearly.SelectedIndex = 0 Then 'Every xJanuary
                            .WriteAttributeString("DayNumber", ptxtYearlyEveryXMonths.Text)
                            .WriteAttributeString("WeekOfMonth", "0")
                            .WriteAttributeString("Weekdays", "2")
                            ' The month is the combo index plus one with no padding, so January
                            ' writes "1". BuildAnnualRecurenceRule writes "01".
                            .WriteAttributeString("Month", (pcboYearlyMonth.SelectedIndex + 1).ToString)

                        ElseIf pgrpYearly.SelectedIndex = 1 Then 'the x day every Augist
                            ' Same shift-by-one rule as the monthly branch: the first count entry
                            ' gives "1".
                            .WriteAttributeString("WeekOfMonth", (pcboYearlyCount.SelectedIndex + 1).ToString)
                            .WriteAttributeString("Month", (pcboYearlyMonth2.SelectedIndex + 1).ToString)
                            ' Uses the same text-to-bit mapping as the monthly branch, applied to
                            ' the yearly day combo.
                            Select Case pcboYearlyDay.Text
                                Case "day"
                                    .WriteAttributeString("WeekDays", "127") '"day" set in db like this
                                Case "weekday"
                                    .WriteAttributeString("WeekDays", "62") '"weekday" set in db like this
                                Case "weekend day"
                                    .WriteAttributeString("WeekDays", "65") '"weekend day" set in db like this
                                Case "Monday"
                                    .WriteAttributeString("WeekDays", "2") 'Each day that is to be on this is the number 2,4,8,16,32,64,1 and if more than one day selected then add together. Sat/Sun = 65

                                Case "Tuesday"
                                    .WriteAttributeString("WeekDays", "4")
                                Case "Wednesday"
                                    .WriteAttributeString("WeekDays", "8")
                                Case "Thursday"
                                    .WriteAttributeString("WeekDays", "16")
                                Case "Friday"
                                    .WriteAttributeString("WeekDays", "32")
                                Case "Saturday"
                                    .WriteAttributeString("WeekDays", "64")
                                Case "Sunday"
                                    .WriteAttributeString("WeekDays", "1")
                            End Select
                        End If
                End Select


            Catch ex As Exception
                ' Only errors raised inside the Select reach this handler. The element is still
                ' closed below, so a partial rule is returned instead of Nothing.
                ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)

            End Try

            .WriteEndElement() 'RecurrenceInfo

            .WriteEndDocument()
            .Flush()
        End With
        Dim pStreamReader As New StreamReader(pStream)
        pStream.Seek(0, SeekOrigin.Begin)
        Dim RecurrenceXml As String = pStreamReader.ReadToEnd()

        pWriter.Close()

        ' Uses the same stream read-back and declaration stripping as BuildAnnualRecurenceRule.
        Return RecurrenceXml.Substring(RecurrenceXml.IndexOf("<RecurrenceInfo"))

    End Function

End Module
