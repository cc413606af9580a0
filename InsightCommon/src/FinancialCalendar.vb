' Keeps a table of financial years, each with its start, end and four quarter start dates, and
' answers date questions against it. FinancialDates.Add inserts one year through
' uspInsertFinancialDates. FinancialCalendar.Read loads all years into FinancialYearDates and
' notes which one contains today. GetWeekNumber, GetQuarterNumber and GetFinancialYearDates each
' scan that list for the first year whose range contains the given date and throw when none does,
' so Read must run first. Database errors are rethrown to the caller rather than handled here.
Imports System.Data.SqlClient

Public Structure FinancialDates
    Public YearName As String
    Public YearStart As Date
    Public YearEnd As Date
    Public Q1Start As Date
    Public Q2Start As Date
    Public Q3Start As Date
    Public Q4Start As Date
    ''' <summary>
    ''' Inserts this year's dates with the given user ID; any database error reaches the caller
    ''' after the connection is closed.
    ''' </summary>
    Public Sub Add(pUserId As String)

        Dim Conn As New SqlConnection(gConn)
        Dim l_cmd As SqlCommand = Conn.CreateCommand
        l_cmd.CommandText = "uspInsertFinancialDates"
        l_cmd.CommandType = CommandType.StoredProcedure
        l_cmd.Parameters.Add("@YearName", SqlDbType.NVarChar, 10).Value = YearName
        l_cmd.Parameters.Add("@YearStart", SqlDbType.DateTime).Value = YearStart
        l_cmd.Parameters.Add("@YearEnd", SqlDbType.DateTime).Value = YearEnd
        l_cmd.Parameters.Add("@Q1Start", SqlDbType.DateTime).Value = Q1Start
        l_cmd.Parameters.Add("@Q2Start", SqlDbType.DateTime).Value = Q2Start
        l_cmd.Parameters.Add("@Q3Start", SqlDbType.DateTime).Value = Q3Start
        l_cmd.Parameters.Add("@Q4Start", SqlDbType.DateTime).Value = Q4Start
        l_cmd.Parameters.Add("@User", SqlDbType.NVarChar, 10).Value = pUserId

        Try
            Conn.Open()
            l_cmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw
        Finally
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing
            l_cmd.Dispose()
            l_cmd = Nothing
        End Try

    End Sub
End Structure
Public Structure FinancialCalendar
    ''' <summary>
    ''' Position in FinancialYearDates of the year containing today, or -1 when Read found none.
    ''' </summary>
    Public CurrentYearIdx As Integer
    Public FinancialYearDates As List(Of FinancialDates)
    ''' <summary>
    ''' Replaces FinancialYearDates with a fresh list on each call and resets CurrentYearIdx to -1
    ''' before reading.
    ''' </summary>
    Public Sub Read()
        Dim Conn As New SqlConnection(gConn)
        Dim l_cmd As SqlCommand = Conn.CreateCommand
        l_cmd.CommandText = "uspReadFinancialDates"
        l_cmd.CommandType = CommandType.StoredProcedure
        ' One FinancialDates value is reused for every row. Being a structure, it is copied into
        ' the list on Add, and every field is assigned on each row (NULL becomes an empty name or
        ' a zero date), so nothing carries over between rows.
        Dim FinDates As New FinancialDates
        Dim idx As Integer = -1
        CurrentYearIdx = -1

        FinancialYearDates = New List(Of FinancialDates)

        Try
            Conn.Open()
            Dim myReader As SqlDataReader = l_cmd.ExecuteReader
            While myReader.Read
                idx += 1
                If Not myReader.IsDBNull(0) Then
                    FinDates.YearName = myReader.GetString(0)
                Else
                    FinDates.YearName = ""
                End If
                If Not myReader.IsDBNull(1) Then
                    FinDates.YearStart = myReader.GetDateTime(1)
                Else
                    FinDates.YearStart = Nothing
                End If
                If Not myReader.IsDBNull(2) Then
                    FinDates.YearEnd = myReader.GetDateTime(2)
                Else
                    FinDates.YearEnd = Nothing
                End If
                If Not myReader.IsDBNull(3) Then
                    FinDates.Q1Start = myReader.GetDateTime(3)
                Else
                    FinDates.Q1Start = Nothing
                End If
                If Not myReader.IsDBNull(4) Then
                    FinDates.Q2Start = myReader.GetDateTime(4)
                Else
                    FinDates.Q2Start = Nothing
                End If
                If Not myReader.IsDBNull(5) Then
                    FinDates.Q3Start = myReader.GetDateTime(5)
                Else
                    FinDates.Q3Start = Nothing
                End If
                If Not myReader.IsDBNull(6) Then
                    FinDates.Q4Start = myReader.GetDateTime(6)
                Else
                    FinDates.Q4Start = Nothing
                End If

                Me.FinancialYearDates.Add(FinDates)

                ' If several rows cover today, the last one read sets CurrentYearIdx.
                If Now.Date >= FinDates.YearStart And Now.Date <= FinDates.YearEnd Then
                    CurrentYearIdx = idx
                End If

            End While

            myReader.Close()

        Catch ex As Exception
            Throw
        Finally
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing
            l_cmd.Dispose()
            l_cmd = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Returns 0 when no years are loaded. Otherwise it finds the year containing pDate, takes the
    ''' week-start date for pDate from DateUtils.GetWeekStartDate using gWeekStartDay, and counts
    ''' weeks from YearStart plus one.
    ''' </summary>
    Public Function GetWeekNumber(pDate As Date) As Integer
        If Me.FinancialYearDates Is Nothing OrElse Me.FinancialYearDates.Count = 0 Then
            GetWeekNumber = 0
        Else
            Dim idx As Integer
            Dim FinDate As FinancialDates
            Dim weekNo As Integer
            Dim wsDate As Date
            Dim ts As TimeSpan
            Dim foundIt As Boolean
            Try
                idx = -1
                For Each FinDate In Me.FinancialYearDates
                    idx = idx + 1
                    If pDate.Date >= FinDate.YearStart And pDate.Date <= FinDate.YearEnd Then
                        foundIt = True
                        Exit For
                    End If
                Next
                If Not foundIt Then
                    Throw New Exception("Financial Year Dates not setup for this Year. Please restart Inisght to setup dates")
                End If
                wsDate = (New NorteVo.DateUtils).GetWeekStartDate(gWeekStartDay, pDate)
                ts = wsDate.Subtract(Me.FinancialYearDates(idx).YearStart)
                ' The / gives a fractional result before Ceiling. A week start 2 days before
                ' YearStart gives -2/7, which rounds up to 0, so week 1; a week start 5 days after
                ' gives 5/7, which rounds up to 1, so week 2; exactly 7 days after also gives week
                ' 2.
                weekNo = CInt(Math.Ceiling((ts.Days / 7)) + 1)

            Catch ex As Exception
                Throw
            End Try
            GetWeekNumber = weekNo
        End If
    End Function
    ''' <summary>
    ''' Returns "Qn" followed by the month and two-digit year of that quarter's last day, which is
    ''' the day before the next quarter starts, or YearEnd for Q4. A date inside the year but before
    ''' Q1Start returns an empty string. FinancialYearDates must already be loaded, as the loop
    ''' needs a list to scan.
    ''' </summary>
    Public Function GetQuarterNumber(pDate As Date) As String
        Dim foundIt As Boolean
        GetQuarterNumber = ""
        Dim idx As Integer = -1
        Dim FinDate As FinancialDates
        For Each FinDate In Me.FinancialYearDates
            idx = idx + 1
            If pDate.Date >= FinDate.YearStart And pDate.Date <= FinDate.YearEnd Then
                foundIt = True
                Exit For
            End If
        Next
        If Not foundIt Then
            Throw New Exception("Financial Year Dates not setup for this Year. Please restart Inisght to setup dates")
        End If

        ' Time of day is dropped so that a moment late on a quarter's last day still compares as
        ' that day, not past the midnight bound.
        pDate = pDate.Date
        If pDate >= Me.FinancialYearDates(idx).Q1Start And pDate <= Me.FinancialYearDates(idx).Q2Start.AddDays(-1) Then
            GetQuarterNumber = "Q1 " & Me.FinancialYearDates(idx).Q2Start.AddDays(-1).ToString("MMM yy")
        ElseIf pDate >= Me.FinancialYearDates(idx).Q2Start And pDate <= Me.FinancialYearDates(idx).Q3Start.AddDays(-1) Then
            GetQuarterNumber = "Q2 " & Me.FinancialYearDates(idx).Q3Start.AddDays(-1).ToString("MMM yy")
        ElseIf pDate >= Me.FinancialYearDates(idx).Q3Start And pDate <= Me.FinancialYearDates(idx).Q4Start.AddDays(-1) Then
            GetQuarterNumber = "Q3 " & Me.FinancialYearDates(idx).Q4Start.AddDays(-1).ToString("MMM yy")
        ElseIf pDate >= Me.FinancialYearDates(idx).Q4Start And pDate <= Me.FinancialYearDates(idx).YearEnd Then
            GetQuarterNumber = "Q4 " & Me.FinancialYearDates(idx).YearEnd.ToString("MMM yy")
        End If

    End Function
    ''' <summary>
    ''' Returns a copy of the first loaded year whose start and end include pDate, and throws when
    ''' none does.
    ''' </summary>
    Public Function GetFinancialYearDates(pDate As Date) As FinancialDates
        Dim foundIt As Boolean

        GetFinancialYearDates = Nothing
        Dim idx As Integer = -1
        Dim FinDate As FinancialDates
        For Each FinDate In Me.FinancialYearDates
            idx = idx + 1
            If pDate.Date >= FinDate.YearStart And pDate.Date <= FinDate.YearEnd Then
                foundIt = True
                Exit For
            End If
        Next
        If Not foundIt Then
            Throw New Exception("Financial Year Dates not setup for this Year. Please restart Inisght to setup dates")
        End If

        Return Me.FinancialYearDates(idx)
    End Function
End Structure
