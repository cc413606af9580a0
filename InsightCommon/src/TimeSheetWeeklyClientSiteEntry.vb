' Holds one employee's timesheet line for a single week and client site as a bindable object, with
' an ID, hours, status and row-version string for each of the seven days counted from
' WeekStartingDate. AddUpdateDelete opens one SQL connection and passes each selected day in turn
' to ProcessDailyTimesheetEntry. That method runs either the delete or the update stored procedure
' for the day and returns the day's ID, which the caller writes back into that day's ID property.
' After a successful save it also calls SetDayRowVersion, so the next save sends the row version
' the database just returned. A negative return code from either procedure is raised as a
' concurrency exception.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports SOLMELIN

Public Class TimeSheetWeeklyClientSiteEntry
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Shared header fields apply to every day; the Mon to Sun groups that follow each hold one
    ''' daily database row: its ID, hours as a TimeSpan, status code and row version kept as a
    ''' Base64 string.
    ''' </summary>
    Dim _EmployeeID As String
    Dim _Type As Char
    Dim _WeekStartingDate As DateTime
    Dim _OrgID As String
    Dim _ClientSectionID As Int32
    Dim _Narrative As String
    Dim _Rate As String
    Dim _MonID As Int32
    Dim _MonHours As TimeSpan
    Dim _MonStatus As Int32
    Dim _MonRowVersion As String
    Dim _TueID As Int32
    Dim _TueHours As TimeSpan
    Dim _TueStatus As Int32
    Dim _TueRowVersion As String
    Dim _WedID As Int32
    Dim _WedHours As TimeSpan
    Dim _WedStatus As Int32
    Dim _WedRowVersion As String
    Dim _ThuID As Int32
    Dim _ThuHours As TimeSpan
    Dim _ThuStatus As Int32
    Dim _ThuRowVersion As String
    Dim _FriID As Int32
    Dim _FriHours As TimeSpan
    Dim _FriStatus As Int32
    Dim _FriRowVersion As String
    Dim _SatID As Int32
    Dim _SatHours As TimeSpan
    Dim _SatStatus As Int32
    Dim _SatRowVersion As String
    Dim _SunID As Int32
    Dim _SunHours As TimeSpan
    Dim _SunStatus As Int32
    Dim _SunRowVersion As String

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Every notifying setter below goes through here, and each first checks that the value really
    ''' changed, so bound controls are not refreshed when the same value is assigned again.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    ''' <summary>
    ''' EmployeeID, Type and WeekStartingDate assign their fields without raising PropertyChanged,
    ''' so bindings are not told when these three change.
    ''' </summary>
    Public Property EmployeeID() As String
        Get
            Return _EmployeeID
        End Get
        Set(ByVal value As String)
            _EmployeeID = value
        End Set
    End Property

    Public Property Type() As Char
        Get
            Return _Type
        End Get
        Set(ByVal value As Char)
            _Type = value
        End Set
    End Property

    Public Property WeekStartingDate() As DateTime
        Get
            Return _WeekStartingDate
        End Get
        Set(ByVal value As DateTime)
            _WeekStartingDate = value
        End Set
    End Property

    Public Property OrgID() As String
        Get
            Return _OrgID
        End Get
        Set(ByVal value As String)
            ' VB string comparison treats Nothing and "" as equal, so changing OrgID from Nothing
            ' to "" counts as no change and raises no event; Narrative, Rate and the row-version
            ' setters behave the same way.
            If _OrgID <> value Then
                _OrgID = value
                NotifyPropertyChanged("OrgID")
            End If
        End Set
    End Property

    Public Property ClientSectionID() As Int32
        Get
            Return _ClientSectionID
        End Get
        Set(ByVal value As Int32)
            If _ClientSectionID <> value Then
                _ClientSectionID = value
                NotifyPropertyChanged("ClientSectionID")
            End If
        End Set
    End Property

    Public Property Narrative() As String
        Get
            Return _Narrative
        End Get
        Set(ByVal value As String)
            If _Narrative <> value Then
                _Narrative = value
                NotifyPropertyChanged("Narrative")
            End If
        End Set
    End Property

    Public Property Rate() As String
        Get
            Return _Rate
        End Get
        Set(ByVal value As String)
            If _Rate <> value Then
                _Rate = value
                NotifyPropertyChanged("Rate")
            End If
        End Set
    End Property

    Public Property MonID() As Int32
        Get
            Return _MonID
        End Get
        Set(ByVal value As Int32)
            If _MonID <> value Then
                _MonID = value
                NotifyPropertyChanged("MonID")
            End If
        End Set
    End Property

    Public Property MonHours() As TimeSpan
        Get
            Return _MonHours
        End Get
        Set(ByVal value As TimeSpan)
            ' TimeSpan comparison is by value, so assigning 8:00 when 8:00 is already stored
            ' raises nothing.
            If _MonHours <> value Then
                _MonHours = value
                NotifyPropertyChanged("MonHours")
            End If
        End Set
    End Property

    Public Property MonStatus() As Int32
        Get
            Return _MonStatus
        End Get
        Set(ByVal value As Int32)
            If _MonStatus <> value Then
                _MonStatus = value
                NotifyPropertyChanged("MonStatus")
            End If
        End Set
    End Property

    ''' <summary>
    ''' Holds the day row's timestamp encoded as Base64; ProcessDailyTimesheetEntry decodes it to
    ''' bytes for the procedure, and SetDayRowVersion replaces it after a save.
    ''' </summary>
    Public Property MonRowVersion() As String
        Get
            Return _MonRowVersion
        End Get
        Set(ByVal value As String)
            If _MonRowVersion <> value Then
                _MonRowVersion = value
                NotifyPropertyChanged("MonRowVersion")
            End If
        End Set
    End Property

    Public Property TueID() As Int32
        Get
            Return _TueID
        End Get
        Set(ByVal value As Int32)
            If _TueID <> value Then
                _TueID = value
                NotifyPropertyChanged("TueID")
            End If
        End Set
    End Property

    Public Property TueHours() As TimeSpan
        Get
            Return _TueHours
        End Get
        Set(ByVal value As TimeSpan)
            If _TueHours <> value Then
                _TueHours = value
                NotifyPropertyChanged("TueHours")
            End If
        End Set
    End Property

    Public Property TueStatus() As Int32
        Get
            Return _TueStatus
        End Get
        Set(ByVal value As Int32)
            If _TueStatus <> value Then
                _TueStatus = value
                NotifyPropertyChanged("TueStatus")
            End If
        End Set
    End Property

    Public Property TueRowVersion() As String
        Get
            Return _TueRowVersion
        End Get
        Set(ByVal value As String)
            If _TueRowVersion <> value Then
                _TueRowVersion = value
                NotifyPropertyChanged("TueRowVersion")
            End If
        End Set
    End Property

    Public Property WedID() As Int32
        Get
            Return _WedID
        End Get
        Set(ByVal value As Int32)
            If _WedID <> value Then
                _WedID = value
                NotifyPropertyChanged("WedID")
            End If
        End Set
    End Property

    Public Property WedHours() As TimeSpan
        Get
            Return _WedHours
        End Get
        Set(ByVal value As TimeSpan)
            If _WedHours <> value Then
                _WedHours = value
                NotifyPropertyChanged("WedHours")
            End If
        End Set
    End Property

    Public Property WedStatus() As Int32
        Get
            Return _WedStatus
        End Get
        Set(ByVal value As Int32)
            If _WedStatus <> value Then
                _WedStatus = value
                NotifyPropertyChanged("WedStatus")
            End If
        End Set
    End Property

    Public Property WedRowVersion() As String
        Get
            Return _WedRowVersion
        End Get
        Set(ByVal value As String)
            If _WedRowVersion <> value Then
                _WedRowVersion = value
                NotifyPropertyChanged("WedRowVersion")
            End If
        End Set
    End Property

    Public Property ThuID() As Int32
        Get
            Return _ThuID
        End Get
        Set(ByVal value As Int32)
            If _ThuID <> value Then
                _ThuID = value
                NotifyPropertyChanged("ThuID")
            End If
        End Set
    End Property

    Public Property ThuHours() As TimeSpan
        Get
            Return _ThuHours
        End Get
        Set(ByVal value As TimeSpan)
            If _ThuHours <> value Then
                _ThuHours = value
                NotifyPropertyChanged("ThuHours")
            End If
        End Set
    End Property

    Public Property ThuStatus() As Int32
        Get
            Return _ThuStatus
        End Get
        Set(ByVal value As Int32)
            If _ThuStatus <> value Then
                _ThuStatus = value
                NotifyPropertyChanged("ThuStatus")
            End If
        End Set
    End Property

    Public Property ThuRowVersion() As String
        Get
            Return _ThuRowVersion
        End Get
        Set(ByVal value As String)
            If _ThuRowVersion <> value Then
                _ThuRowVersion = value
                NotifyPropertyChanged("ThuRowVersion")
            End If
        End Set
    End Property

    Public Property FriID() As Int32
        Get
            Return _FriID
        End Get
        Set(ByVal value As Int32)
            If _FriID <> value Then
                _FriID = value
                NotifyPropertyChanged("FriID")
            End If
        End Set
    End Property

    Public Property FriHours() As TimeSpan
        Get
            Return _FriHours
        End Get
        Set(ByVal value As TimeSpan)
            If _FriHours <> value Then
                _FriHours = value
                NotifyPropertyChanged("FriHours")
            End If
        End Set
    End Property

    Public Property FriStatus() As Int32
        Get
            Return _FriStatus
        End Get
        Set(ByVal value As Int32)
            If _FriStatus <> value Then
                _FriStatus = value
                NotifyPropertyChanged("FriStatus")
            End If
        End Set
    End Property

    Public Property FriRowVersion() As String
        Get
            Return _FriRowVersion
        End Get
        Set(ByVal value As String)
            If _FriRowVersion <> value Then
                _FriRowVersion = value
                NotifyPropertyChanged("FriRowVersion")
            End If
        End Set
    End Property

    Public Property SatID() As Int32
        Get
            Return _SatID
        End Get
        Set(ByVal value As Int32)
            If _SatID <> value Then
                _SatID = value
                NotifyPropertyChanged("SatID")
            End If
        End Set
    End Property

    Public Property SatHours() As TimeSpan
        Get
            Return _SatHours
        End Get
        Set(ByVal value As TimeSpan)
            If _SatHours <> value Then
                _SatHours = value
                NotifyPropertyChanged("SatHours")
            End If
        End Set
    End Property

    Public Property SatStatus() As Int32
        Get
            Return _SatStatus
        End Get
        Set(ByVal value As Int32)
            If _SatStatus <> value Then
                _SatStatus = value
                NotifyPropertyChanged("SatStatus")
            End If
        End Set
    End Property

    Public Property SatRowVersion() As String
        Get
            Return _SatRowVersion
        End Get
        Set(ByVal value As String)
            If _SatRowVersion <> value Then
                _SatRowVersion = value
                NotifyPropertyChanged("SatRowVersion")
            End If
        End Set
    End Property

    Public Property SunID() As Int32
        Get
            Return _SunID
        End Get
        Set(ByVal value As Int32)
            If _SunID <> value Then
                _SunID = value
                NotifyPropertyChanged("SunID")
            End If
        End Set
    End Property

    Public Property SunHours() As TimeSpan
        Get
            Return _SunHours
        End Get
        Set(ByVal value As TimeSpan)
            If _SunHours <> value Then
                _SunHours = value
                NotifyPropertyChanged("SunHours")
            End If
        End Set
    End Property

    Public Property SunStatus() As Int32
        Get
            Return _SunStatus
        End Get
        Set(ByVal value As Int32)
            If _SunStatus <> value Then
                _SunStatus = value
                NotifyPropertyChanged("SunStatus")
            End If
        End Set
    End Property

    Public Property SunRowVersion() As String
        Get
            Return _SunRowVersion
        End Get
        Set(ByVal value As String)
            If _SunRowVersion <> value Then
                _SunRowVersion = value
                NotifyPropertyChanged("SunRowVersion")
            End If
        End Set
    End Property

    Public Function Read() As BindingList(Of TimeSheetWeeklyClientSiteEntry)
        Return Nothing
    End Function

    ''' <summary>
    ''' pMode selects the delete procedure when it is Deleted and the update procedure for any other
    ''' state; pDayChanged is "*" for all seven days, or a string holding the day digits 1 (Mon) to
    ''' 7 (Sun) to process, e.g. "135" saves Monday, Wednesday and Friday only. pDayChanged must not
    ''' be Nothing, because Or evaluates Contains even when the first test fails.
    ''' </summary>
    Public Function AddUpdateDelete(ByVal pMode As DataRowState, ByVal pDayChanged As String) As Boolean

        ' One connection is opened here and shared by every day call, so
        ' ProcessDailyTimesheetEntry uses it as given and does not close it.
        Dim SqlConn As New SqlConnection(gConn)

        Try
            SqlConn.Open()
            ' Days run in order Mon to Sun with no transaction; if a later day throws, earlier
            ' days stay written and their ID properties already hold the returned values.
            If pDayChanged = "*" Or pDayChanged.Contains("1") Then
                MonID = ProcessDailyTimesheetEntry(SqlConn, pMode, MonID, MonHours, MonStatus, MonRowVersion, WeekStartingDate)
            End If

            If pDayChanged = "*" Or pDayChanged.Contains("2") Then
                ' Each day's date is WeekStartingDate plus its offset, e.g. Thursday is
                ' AddDays(3); SetDayRowVersion relies on this same offset to find which day's row
                ' version to update.
                TueID = ProcessDailyTimesheetEntry(SqlConn, pMode, TueID, TueHours, TueStatus, TueRowVersion, WeekStartingDate.AddDays(1))
            End If

            If pDayChanged = "*" Or pDayChanged.Contains("3") Then
                WedID = ProcessDailyTimesheetEntry(SqlConn, pMode, WedID, WedHours, WedStatus, WedRowVersion, WeekStartingDate.AddDays(2))
            End If

            If pDayChanged = "*" Or pDayChanged.Contains("4") Then
                ThuID = ProcessDailyTimesheetEntry(SqlConn, pMode, ThuID, ThuHours, ThuStatus, ThuRowVersion, WeekStartingDate.AddDays(3))
            End If

            If pDayChanged = "*" Or pDayChanged.Contains("5") Then
                FriID = ProcessDailyTimesheetEntry(SqlConn, pMode, FriID, FriHours, FriStatus, FriRowVersion, WeekStartingDate.AddDays(4))
            End If

            If pDayChanged = "*" Or pDayChanged.Contains("6") Then
                SatID = ProcessDailyTimesheetEntry(SqlConn, pMode, SatID, SatHours, SatStatus, SatRowVersion, WeekStartingDate.AddDays(5))
            End If

            If pDayChanged = "*" Or pDayChanged.Contains("7") Then
                SunID = ProcessDailyTimesheetEntry(SqlConn, pMode, SunID, SunHours, SunStatus, SunRowVersion, WeekStartingDate.AddDays(6))
            End If

        Catch ex As Exception
            Throw
        Finally
            ' Runs on success and on failure, so the shared connection is always closed before an
            ' exception reaches the caller.
            SqlConn.Close()
            SqlConn.Dispose()
            SqlConn = Nothing
        End Try

        ' Failures surface only as exceptions, so reaching this line means every selected day was
        ' processed.
        Return True

    End Function

    ''' <summary>
    ''' Saves or deletes one day's row and returns the ID to store for that day. On delete, and when
    ''' a delete is skipped, the result is 0 because lNewID is never assigned on those paths. If
    ''' pSqlConn is Nothing, the method opens its own connection and closes it afterwards; a passed
    ''' connection is assumed to be open already.
    ''' </summary>
    Private Function ProcessDailyTimesheetEntry(ByVal pSqlConn As SqlConnection, ByVal pMode As DataRowState, ByVal pDayID As Int32, ByVal pDayHours As TimeSpan, ByVal pDayStatus As Int32, ByVal pDayRowVersion As String, ByVal pDate As DateTime) As Int32
        Dim lReturnValue As Int32 = 0
        Dim lNewID As Int32
        Dim lCloseConnection As Boolean
        If pSqlConn Is Nothing Then
            lCloseConnection = True
            pSqlConn = New SqlConnection(gConn)
        End If

        Dim lcmd As SqlCommand = pSqlConn.CreateCommand
        lcmd.CommandType = CommandType.StoredProcedure

        Try
            If lCloseConnection Then
                pSqlConn.Open()
            End If

            ' When pDayID is 0 or less the day has no row to delete, so no command text is set and
            ' the execution block below is skipped.
            If pMode = DataRowState.Deleted Then
                If pDayID > 0 Then
                    lcmd.CommandText = "uspDeleteTimesheetEntry"
                    lcmd.Parameters.Add("@ID", SqlDbType.Int).Value = pDayID
                    lcmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = gUser.ID
                    lcmd.Parameters.Add("@ReturnCode", SqlDbType.Int).Direction = ParameterDirection.Output
                End If

            Else
                ' The update procedure receives the day's current ID together with the shared
                ' header fields; @CreatedID then supplies the ID to keep.
                lcmd.Parameters.Add("@ID", SqlDbType.Int).Value = pDayID
                lcmd.Parameters.Add("@EmployeeID", SqlDbType.NVarChar, 10).Value = EmployeeID
                lcmd.Parameters.Add("@Type", SqlDbType.Char, 1).Value = Type

                'As we ae no longer inputting start and end times, these are set to null
                lcmd.Parameters.Add("@StartTime", SqlDbType.DateTime).Value = DBNull.Value
                lcmd.Parameters.Add("@EndTime", SqlDbType.DateTime).Value = DBNull.Value
                lcmd.Parameters.Add("@Date", SqlDbType.DateTime).Value = pDate

                ' The OrgID = Nothing test is also true for "", so an empty OrgID is sent as NULL
                ' as well.
                If OrgID = Nothing Then
                    lcmd.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = DBNull.Value
                Else
                    lcmd.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = OrgID
                End If

                ' For an Int32, Nothing means 0, so a ClientSectionID of 0 is sent as NULL rather
                ' than as 0.
                If ClientSectionID = Nothing Then
                    lcmd.Parameters.Add("@ClientSectionID", SqlDbType.Int).Value = DBNull.Value
                Else
                    lcmd.Parameters.Add("@ClientSectionID", SqlDbType.Int).Value = ClientSectionID
                End If

                lcmd.Parameters.Add("@Narrative", SqlDbType.NVarChar, 255).Value = Narrative
                lcmd.Parameters.Add("@Rate", SqlDbType.Char, 3).Value = Rate

                'We don't have breaks for this screen
                lcmd.Parameters.Add("@BreaksTotal", SqlDbType.Time, 7).Value = DBNull.Value
                ' Since breaks are always NULL here, the daily total and the overall total are
                ' both the entered hours for the day.
                lcmd.Parameters.Add("@DailyTotal", SqlDbType.Time, 7).Value = pDayHours
                lcmd.Parameters.Add("@Total", SqlDbType.Time, 7).Value = pDayHours
                ' A status of 0 means the day has not been given one yet, so it is sent as the
                ' new-entry status; any other value is passed through unchanged.
                If pDayStatus = 0 Then
                    lcmd.Parameters.Add("@Status", SqlDbType.SmallInt).Value = MyEnums.Timesheet_Status_New
                Else
                    lcmd.Parameters.Add("@Status", SqlDbType.SmallInt).Value = pDayStatus
                End If
                lcmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = gUser.ID
                lcmd.Parameters.Add("@StandardVATRate", SqlDbType.Decimal).Value = gVATRate_Standard
                lcmd.Parameters.Add("@ReturnCode", SqlDbType.Int).Direction = ParameterDirection.Output
                lcmd.CommandText = "uspUpdateTimesheetEntry2"

                lcmd.Parameters.Add("@CreatedID", SqlDbType.Int).Direction = ParameterDirection.Output
                'As original row version may be one needed to update in DB
                If pDayRowVersion Is Nothing Then
                    lcmd.Parameters.Add("@OriginalRowVersion", SqlDbType.Timestamp).Value = DBNull.Value
                Else
                    ' The stored Base64 text is decoded back to the 8-byte timestamp the procedure
                    ' compares against the row; a string that is not valid Base64 throws
                    ' FormatException here.
                    lcmd.Parameters.Add("@OriginalRowVersion", SqlDbType.Timestamp).Value = Convert.FromBase64String(pDayRowVersion)
                End If
                lcmd.Parameters.Add("@NewRowVersion", SqlDbType.Binary, 8).Direction = ParameterDirection.Output

            End If

            ' Empty command text means the delete was skipped because the day had no row, so
            ' nothing runs and lReturnValue stays 0.
            If lcmd.CommandText <> "" Then
                lcmd.ExecuteNonQuery()

                ' Both procedures report through @ReturnCode; it is checked only after the Finally
                ' block so that the command and any owned connection are released before the
                ' concurrency exception is thrown.
                lReturnValue = CInt(lcmd.Parameters("@ReturnCode").Value)

                If pMode <> DataRowState.Deleted Then
                    lNewID = CInt(lcmd.Parameters("@CreatedID").Value)
                    ' Keep the row version returned by the save so the next save sends it.
                    Dim lNewRowVersion As Object = lcmd.Parameters("@NewRowVersion").Value
                    ' The row version is kept only when the save was accepted and the procedure
                    ' returned one, so a rejected save leaves the old version in place.
                    If lReturnValue >= 0 AndAlso lNewRowVersion IsNot Nothing AndAlso Not IsDBNull(lNewRowVersion) Then
                        SetDayRowVersion(pDate, Convert.ToBase64String(CType(lNewRowVersion, Byte())))
                    End If
                End If

            End If

        Catch ex As Exception
            Throw
        Finally
            ' Only a connection this method created is closed here; the shared one from
            ' AddUpdateDelete is left open for the next day.
            If lCloseConnection Then
                pSqlConn.Close()
                pSqlConn.Dispose()
                pSqlConn = Nothing
            End If

            lcmd.Dispose()
            lcmd = Nothing

        End Try

        ' A negative code means the row version no longer matched, because someone else had
        ' changed the row; the day's ID and row version are left as they were.
        If lReturnValue < 0 Then
            Throw New Exception("Record Not Updated as it was changed by someone else")
        End If

        Return lNewID

    End Function

    ''' <summary>
    ''' Maps a saved date back to its day slot by counting whole days from WeekStartingDate, e.g. a
    ''' date of WeekStartingDate.AddDays(5) gives 5 and sets SatRowVersion.
    ''' </summary>
    Private Sub SetDayRowVersion(ByVal pDate As DateTime, ByVal pRowVersion As String)
        Select Case pDate.Subtract(WeekStartingDate).Days
            Case 0 : MonRowVersion = pRowVersion
            Case 1 : TueRowVersion = pRowVersion
            Case 2 : WedRowVersion = pRowVersion
            Case 3 : ThuRowVersion = pRowVersion
            Case 4 : FriRowVersion = pRowVersion
            Case 5 : SatRowVersion = pRowVersion
            ' An offset outside 0 to 6 matches no case, so no row version is changed.
            Case 6 : SunRowVersion = pRowVersion
        End Select
    End Sub

End Class
