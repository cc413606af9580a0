' Represents one timesheet line for data binding and saves or deletes it through stored
' procedures. Most properties raise PropertyChanged only when the value actually changes, so bound
' views are not sent redundant events. ProcessEntry saves the row through uspUpdateTimesheetEntry2
' or deletes it, depending on the DataRowState passed, and after a save refreshes ID and
' RowVersion from the procedure's outputs. LockUnlock sends the current Status and returns a new
' row version. Both methods either borrow the caller's connection or create, open and dispose
' their own, and both take the acting user from gUser.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports InsightSettings

Public Class TimeSheetEntry
    Implements INotifyPropertyChanged

    Private _ID As Integer
    Private _EmployeeID As String
    Private _Type As Char
    Private _StartTime As DateTime
    Private _EndTime As DateTime
    Private _EntryDate As DateTime
    Private _OrgID As String
    Private _ClientSectionID As Integer
    Private _Narrative As String
    Private _Rate As String
    Private _BreaksTotal As TimeSpan
    Private _DailyTotal As TimeSpan
    Private _Total As TimeSpan
    Private _Status As Integer
    Private _AddedByEmployee As Boolean
    Private _LastUpdatedTime As DateTime
    Private _LastUpdatedUser As String
    ''' <summary>
    ''' Holds the base64 text of the 8-byte row version returned by the database; ProcessEntry and
    ''' LockUnlock convert between this text and the raw bytes.
    ''' </summary>
    Private _RowVersion As String

    ''' <summary>
    ''' Raised by the change-checking setters below; EmployeeID, Type, StartTime, EndTime, EntryDate
    ''' and RowVersion set their fields without raising it.
    ''' </summary>
    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' The name is passed exactly as given, so it must match the property name for bound controls
    ''' to refresh.
    ''' </summary>
    Private Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            If _ID <> value Then
                _ID = value
                NotifyPropertyChanged("ID")
            End If
        End Set
    End Property
    Public Property EmployeeID() As String
        Get
            Return _EmployeeID
        End Get
        Set(value As String)
            _EmployeeID = value
        End Set
    End Property
    Public Property Type() As Char
        Get
            Return _Type
        End Get
        Set(value As Char)
            _Type = value
        End Set
    End Property
    Public Property StartTime() As DateTime
        Get
            Return _StartTime
        End Get
        Set(value As DateTime)
            _StartTime = value
        End Set
    End Property
    Public Property EndTime() As DateTime
        Get
            Return _EndTime
        End Get
        Set(value As DateTime)
            _EndTime = value
        End Set
    End Property
    Public Property EntryDate() As DateTime
        Get
            Return _EntryDate
        End Get
        Set(value As DateTime)
            _EntryDate = value
        End Set
    End Property
    Public Property OrgID() As String
        Get
            Return _OrgID
        End Get
        Set(value As String)
            ' VB string comparison treats Nothing and an empty string as equal, so changing OrgID
            ' between these two raises no event.
            If _OrgID <> value Then
                _OrgID = value
                NotifyPropertyChanged("OrgID")
            End If

        End Set
    End Property
    Public Property ClientSectionID() As Integer
        Get
            Return _ClientSectionID
        End Get
        Set(value As Integer)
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
        Set(value As String)
            If _Narrative <> value Then
                _Narrative = value
                NotifyPropertyChanged("Narrative")
            End If
        End Set
    End Property
    Public Property BreaksTotal() As TimeSpan
        Get
            Return _BreaksTotal
        End Get
        Set(value As TimeSpan)
            If _BreaksTotal <> value Then
                _BreaksTotal = value
                NotifyPropertyChanged("BreaksTotal")
            End If
        End Set
    End Property
    Public Property DailyTotal() As TimeSpan
        Get
            Return _DailyTotal
        End Get
        Set(value As TimeSpan)
            If _DailyTotal <> value Then
                _DailyTotal = value
                NotifyPropertyChanged("DailyTotal")
            End If
        End Set
    End Property
    Public Property Total() As TimeSpan
        Get
            Return _Total
        End Get
        Set(value As TimeSpan)
            If _Total <> value Then
                _Total = value
                NotifyPropertyChanged("Total")
            End If
        End Set
    End Property
    Public Property Status() As Integer
        Get
            Return _Status
        End Get
        Set(value As Integer)
            If _Status <> value Then
                _Status = value
                NotifyPropertyChanged("Status")
            End If
        End Set
    End Property
    Public Property Rate() As String
        Get
            Return _Rate
        End Get
        Set(value As String)
            If _Rate <> value Then
                _Rate = value
                NotifyPropertyChanged("Rate")
            End If

        End Set
    End Property
    Public Property AddedByEmployee() As Boolean
        Get
            Return _AddedByEmployee
        End Get
        Set(value As Boolean)
            If _AddedByEmployee <> value Then
                _AddedByEmployee = value
                NotifyPropertyChanged("AddedByEmployee")
            End If
        End Set
    End Property
    Public Property LastUpdatedTime() As DateTime
        Get
            Return _LastUpdatedTime
        End Get
        Set(value As DateTime)
            If _LastUpdatedTime <> value Then
                _LastUpdatedTime = value
                NotifyPropertyChanged("LastUpdatedTime")
            End If
        End Set
    End Property
    Public Property LastUpdatedUser() As String
        Get
            Return _LastUpdatedUser
        End Get
        Set(value As String)
            If _LastUpdatedUser <> value Then
                _LastUpdatedUser = value
                NotifyPropertyChanged("LastUpdatedUser")
            End If
        End Set
    End Property
    Public Property RowVersion() As String
        Get
            Return _RowVersion
        End Get
        Set(value As String)
            _RowVersion = value
        End Set
    End Property
    ''' <summary>
    ''' Sends the entry's ID and current Status with gUser's ID to uspLockUnlockTimesheetEntry. It
    ''' returns the new row version as base64 when the procedure reports ReturnCode 1, otherwise
    ''' Nothing. _RowVersion itself is not changed here; the caller decides what to do with the
    ''' returned value.
    ''' </summary>
    Public Function LockUnlock(pSqlConn As SqlConnection) As String

        Dim mCreateConn As Boolean
        Dim mNewRowVersion As String = Nothing

        ' With no connection given, the method owns a new one, opening it below and disposing it
        ' in Finally. A passed connection is used as it is and must already be open, since only an
        ' owned one is opened.
        If pSqlConn Is Nothing Then
            mCreateConn = True
            pSqlConn = New SqlConnection(gConn)
        End If

        Dim mSqlCmd As SqlCommand = pSqlConn.CreateCommand
        mSqlCmd.CommandType = CommandType.StoredProcedure

        Try

            If mCreateConn = True Then
                pSqlConn.Open()
            End If

            mSqlCmd.CommandText = "uspLockUnlockTimesheetEntry"

            mSqlCmd.Parameters.Add("@ID", SqlDbType.Int).Value = _ID
            mSqlCmd.Parameters.Add("@Status", SqlDbType.Int).Value = _Status
            mSqlCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = gUser.ID
            mSqlCmd.Parameters.Add("@ReturnCode", SqlDbType.Int).Direction = ParameterDirection.Output

            ' The row version comes back as 8 raw bytes and is returned as base64 text, the same
            ' form _RowVersion holds.
            mSqlCmd.Parameters.Add("@NewRowVersion", SqlDbType.Binary, 8).Direction = ParameterDirection.Output

            mSqlCmd.ExecuteNonQuery()

            ' Any other return code, for example 0, leaves mNewRowVersion as Nothing, which is
            ' what the caller receives.
            If CInt(mSqlCmd.Parameters("@ReturnCode").Value) = 1 Then
                mNewRowVersion = Convert.ToBase64String(mSqlCmd.Parameters("@NewRowVersion").Value)
            End If

            Return mNewRowVersion

        Catch ex As Exception
            Throw
        Finally
            ' A borrowed connection is left open for the caller; only the command is disposed on
            ' every path.
            If mCreateConn = True Then
                pSqlConn.Close()
                pSqlConn.Dispose()
                pSqlConn = Nothing
            End If
            mSqlCmd.Dispose()
            mSqlCmd = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Saves or deletes the entry on the given or a new connection and returns True whenever no
    ''' exception is raised. In Deleted mode it runs uspDeleteTimesheetEntry for an entry with a
    ''' positive ID. In any other mode it sends the full row to uspUpdateTimesheetEntry2 and then
    ''' reads back the ID and row version.
    ''' </summary>
    Public Function ProcessEntry(pSqlConn As SqlConnection, pMode As DataRowState) As Boolean

        'Check to see if the connection passed is null, if it is we create a new one
        Dim mCreateConn As Boolean

        If pSqlConn Is Nothing Then
            mCreateConn = True
            pSqlConn = New SqlConnection(gConn)
        End If

        'Create the command object
        Dim mSqlCmd As SqlCommand = pSqlConn.CreateCommand
        mSqlCmd.CommandType = CommandType.StoredProcedure


        Try
            'Open the connection if necessary
            If mCreateConn = True Then
                pSqlConn.Open()
            End If

            If pMode = DataRowState.Deleted Then
                ' With an ID of 0 or less, no command text is set, so the check further down skips
                ' execution and the method still returns True.
                If _ID > 0 Then
                    mSqlCmd.CommandText = "uspDeleteTimesheetEntry"
                    mSqlCmd.Parameters.Add("@ID", SqlDbType.Int).Value = _ID
                    mSqlCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = gUser.ID
                    mSqlCmd.Parameters.Add("@ReturnCode", SqlDbType.Int).Direction = ParameterDirection.Output
                End If
            Else
                mSqlCmd.Parameters.Add("@ID", SqlDbType.Int).Value = _ID
                mSqlCmd.Parameters.Add("@EmployeeID", SqlDbType.NVarChar, 10).Value = _EmployeeID
                mSqlCmd.Parameters.Add("@Type", SqlDbType.Char, 1).Value = _Type

                ' A DateTime left at Nothing (MinValue) is sent as NULL rather than as a date SQL
                ' DateTime cannot hold; the same applies to EndTime below.
                If _StartTime = Nothing Then
                    mSqlCmd.Parameters.Add("@StartTime", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    mSqlCmd.Parameters.Add("@StartTime", SqlDbType.DateTime).Value = _StartTime
                End If

                If _EndTime = Nothing Then
                    mSqlCmd.Parameters.Add("@EndTime", SqlDbType.DateTime).Value = DBNull.Value
                Else
                    mSqlCmd.Parameters.Add("@EndTime", SqlDbType.DateTime).Value = _EndTime
                End If

                mSqlCmd.Parameters.Add("@Date", SqlDbType.DateTime).Value = _EntryDate


                ' OrgID = Nothing is also True for an empty string, so both Nothing and "" are
                ' stored as NULL.
                If _OrgID = Nothing Then
                    mSqlCmd.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = DBNull.Value
                Else
                    mSqlCmd.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = _OrgID
                End If

                ' A ClientSectionID of 0 is sent as NULL instead of as the number 0.
                If _ClientSectionID = 0 Then
                    mSqlCmd.Parameters.Add("@ClientSectionID", SqlDbType.Int).Value = DBNull.Value
                Else
                    mSqlCmd.Parameters.Add("@ClientSectionID", SqlDbType.Int).Value = _ClientSectionID
                End If

                mSqlCmd.Parameters.Add("@Narrative", SqlDbType.NVarChar, 255).Value = _Narrative
                mSqlCmd.Parameters.Add("@Rate", SqlDbType.Char, 3).Value = _Rate

                ' Comparing a TimeSpan with Nothing tests for TimeSpan.Zero, so a zero break or
                ' daily total is sent as NULL, while Total below is always sent, zero included.
                If _BreaksTotal = Nothing Then
                    mSqlCmd.Parameters.Add("@BreaksTotal", SqlDbType.Time, 7).Value = DBNull.Value
                Else
                    mSqlCmd.Parameters.Add("@BreaksTotal", SqlDbType.Time, 7).Value = _BreaksTotal
                End If

                If _DailyTotal = Nothing Then
                    mSqlCmd.Parameters.Add("@DailyTotal", SqlDbType.Time, 7).Value = DBNull.Value
                Else
                    mSqlCmd.Parameters.Add("@DailyTotal", SqlDbType.Time, 7).Value = _DailyTotal
                End If

                mSqlCmd.Parameters.Add("@Total", SqlDbType.Time, 7).Value = _Total

                ' A Status of 0 is replaced with SOLMELIN.MyEnums.Timesheet_Status_New, so an
                ' entry whose Status was never set is saved with that value.
                If _Status = 0 Then
                    mSqlCmd.Parameters.Add("@Status", SqlDbType.SmallInt).Value = SOLMELIN.MyEnums.Timesheet_Status_New
                Else
                    mSqlCmd.Parameters.Add("@Status", SqlDbType.SmallInt).Value = _Status
                End If

                mSqlCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = gUser.ID

                ' The global gVATRate_Standard value goes with every save, whatever the entry's
                ' Rate code.
                mSqlCmd.Parameters.Add("@StandardVATRate", SqlDbType.Decimal).Value = gVATRate_Standard

                mSqlCmd.Parameters.Add("@ReturnCode", SqlDbType.Int).Direction = ParameterDirection.Output

                mSqlCmd.CommandText = "uspUpdateTimesheetEntry2"
                ' The @CreatedID output is read after the call and replaces _ID, so the same
                ' object can be saved again with the ID the procedure reports.
                mSqlCmd.Parameters.Add("@CreatedID", SqlDbType.Int).Direction = ParameterDirection.Output

                ' An entry that has never had a row version sends DBNull; otherwise the stored
                ' base64 text is decoded back to the bytes it came from.
                If _RowVersion Is Nothing Then
                    mSqlCmd.Parameters.Add("@OriginalRowVersion", SqlDbType.Timestamp).Value = DBNull.Value
                Else
                    mSqlCmd.Parameters.Add("@OriginalRowVersion", SqlDbType.Timestamp).Value = Convert.FromBase64String(_RowVersion)
                End If

                mSqlCmd.Parameters.Add("@NewRowVersion", SqlDbType.Binary, 8).Direction = ParameterDirection.Output

            End If

            ' CommandText is empty only in the delete case with no positive ID, and that case
            ' skips execution entirely.
            If mSqlCmd.CommandText <> "" Then

                Call mSqlCmd.ExecuteNonQuery()

                ' Only a save reads outputs back. _ID is written directly to the field, so no
                ' PropertyChanged is raised for ID, and _RowVersion is replaced only when a
                ' non-null version is returned.
                If pMode <> DataRowState.Deleted Then
                    ' Update the generated ID
                    _ID = CInt(mSqlCmd.Parameters("@CreatedID").Value)
                    If Not IsDBNull(mSqlCmd.Parameters("@NewRowVersion").Value) Then
                        _RowVersion = Convert.ToBase64String(CType(mSqlCmd.Parameters("@NewRowVersion").Value, Byte()))
                    End If
                End If

            End If

        Catch ex As Exception
            Throw
        Finally
            ' As in LockUnlock, only a connection created in this method is closed and disposed.
            If mCreateConn = True Then
                pSqlConn.Close()
                pSqlConn.Dispose()
                pSqlConn = Nothing
            End If
            mSqlCmd.Dispose()
            mSqlCmd = Nothing
        End Try
        ' This line is reached only when nothing threw, so True is returned for saves, deletes and
        ' skipped deletes alike; errors surface as exceptions instead.
        Return True

    End Function

End Class
