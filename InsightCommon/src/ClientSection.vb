' Holds one client section record (an address with phone and notes, six decimal numbers, a
' schedule of hour and minute pairs per weekday in Odd and Even sets, a parent link, a status and
' map coordinates) and moves it to and from SQL Server through stored procedures. GetDetails
' clears every field except ID and refills them from uspReadClientSections. Add inserts through
' uspInsertClientSection and writes the generated key back into ID. Update and Delete then address
' the row by that ID. getLatLong geocodes the joined address lines into Latitude and Longitude in
' memory only, so it must run before Add or Update for the coordinates to be saved. Each database
' method opens and disposes its own connection from InsightSettings.gConn, so no connection is
' shared between calls.
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors

''' <summary>
''' As a Structure this is a value type: assigning it copies every field, and calling GetDetails,
''' Add or getLatLong on a copy changes only that copy, so call them on the variable that is kept.
''' </summary>
Public Structure ClientSection
    ''' <summary>
    ''' Key of the row; GetDetails, Update and Delete read it as their only identifying input, and
    ''' Add overwrites it with the key the insert returns.
    ''' </summary>
    Public ID As Integer
    ''' <summary>
    ''' Single character written as NChar(1); when read back, CChar keeps only the first character
    ''' of the stored string.
    ''' </summary>
    Public Type As Char
    ''' <summary>
    ''' OrgID and PersonID are written as SQL NULL when they are Nothing or empty, and are otherwise
    ''' limited to NVarChar(10).
    ''' </summary>
    Public OrgID As String
    Public PersonID As String
    Public AddressLine1 As String
    Public AddressLine2 As String
    Public AddressLine3 As String
    Public AddressLine4 As String
    Public AddressLine5 As String
    Public Postcode As String
    Public Phone As String
    Public Notes As String
    Public LastUpdatedTime As DateTime
    Public LastUpdatedUser As String
    Public Title As String
    ''' <summary>
    ''' Six values written as decimal(7,4), which allows at most three digits before the point and
    ''' four after.
    ''' </summary>
    Public Number1 As Decimal
    Public Number2 As Decimal
    Public Number3 As Decimal
    Public Number4 As Decimal
    Public Number5 As Decimal
    Public Number6 As Decimal
    ''' <summary>
    ''' Single character, sent as Char(1) rather than the NChar(1) used for Type.
    ''' </summary>
    Public ScheduleType As Char
    ''' <summary>
    ''' Hour and minute counts for each weekday, in an Odd set and an Even set; they are read as
    ''' 16-bit values and written as Int.
    ''' </summary>
    Public OddMonHours As Integer
    Public OddMonMins As Integer
    Public OddTueHours As Integer
    Public OddTueMins As Integer
    Public OddWedHours As Integer
    Public OddWedMins As Integer
    Public OddThuHours As Integer
    Public OddThuMins As Integer
    Public OddFriHours As Integer
    Public OddFriMins As Integer
    Public OddSatHours As Integer
    Public OddSatMins As Integer
    Public OddSunHours As Integer
    Public OddSunMins As Integer
    Public EvenMonHours As Integer
    Public EvenMonMins As Integer
    Public EvenTueHours As Integer
    Public EvenTueMins As Integer
    Public EvenWedHours As Integer
    Public EvenWedMins As Integer
    Public EvenThuHours As Integer
    Public EvenThuMins As Integer
    Public EvenFriHours As Integer
    Public EvenFriMins As Integer
    Public EvenSatHours As Integer
    Public EvenSatMins As Integer
    Public EvenSunHours As Integer
    Public EvenSunMins As Integer
    ''' <summary>
    ''' Zero stands for no parent: Add and Update send 0 as NULL, and a NULL read back leaves it at
    ''' 0 after GetDetails clears it.
    ''' </summary>
    Public ParentID As Integer
    ''' <summary>
    ''' Sent by Update as NVarChar(10); Add does not pass it.
    ''' </summary>
    Public Status As String
    ''' <summary>
    ''' Latitude and Longitude are set by getLatLong and written as decimal(18,9); zero is what both
    ''' hold when geocoding fails or nothing was stored.
    ''' </summary>
    Public Latitude As Decimal
    Public Longitude As Decimal

    ''' <summary>
    ''' Loads the record whose key is in ID. Every other field is cleared first, so a column that
    ''' comes back NULL leaves its field at the empty or zero default instead of keeping a value
    ''' from the record previously held in this instance.
    ''' </summary>
    Public Sub GetDetails()
        Type = Nothing
        OrgID = ""
        PersonID = ""
        AddressLine1 = ""
        AddressLine2 = ""
        AddressLine3 = ""
        AddressLine4 = ""
        AddressLine5 = ""
        Postcode = ""
        Phone = ""
        Notes = ""
        ' Nothing gives DateTime.MinValue here and 0 for the Decimal and Char-valued fields below,
        ' not a null.
        LastUpdatedTime = Nothing
        LastUpdatedUser = ""
        Title = ""
        Number1 = Nothing
        Number2 = Nothing
        Number3 = Nothing
        Number4 = Nothing
        Number5 = Nothing
        Number6 = Nothing
        ScheduleType = Nothing
        OddMonHours = 0
        OddMonMins = 0
        OddTueHours = 0
        OddTueMins = 0
        OddWedHours = 0
        OddWedMins = 0
        OddThuHours = 0
        OddThuMins = 0
        OddFriHours = 0
        OddFriMins = 0
        OddSatHours = 0
        OddSatMins = 0
        OddSunHours = 0
        OddSunMins = 0
        EvenMonHours = 0
        EvenMonMins = 0
        EvenTueHours = 0
        EvenTueMins = 0
        EvenWedHours = 0
        EvenWedMins = 0
        EvenThuHours = 0
        EvenThuMins = 0
        EvenFriHours = 0
        EvenFriMins = 0
        EvenSatHours = 0
        EvenSatMins = 0
        EvenSunHours = 0
        EvenSunMins = 0
        ParentID = 0
        Status = ""
        Latitude = Nothing
        Longitude = Nothing

        ' A new connection is made per call, and the Finally block closes and disposes it whatever
        ' the outcome.
        Dim cn As New SqlConnection(InsightSettings.gConn)
        Dim cmd As SqlCommand = cn.CreateCommand
        cmd.CommandType = CommandType.StoredProcedure
        ' ID must be set before the call; it is the only parameter sent.
        cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        Try
            cn.Open()
            cmd.CommandText = "uspReadClientSections"
            'Get the data
            Dim reader As SqlDataReader = cmd.ExecuteReader()
            ' Each row returned overwrites the fields, so with several rows the last one wins, and
            ' with no rows the instance keeps the cleared defaults and its ID.
            While reader.Read

                ' Columns are read by position, so this mapping depends on the procedure's column
                ' order: 0 to 13 are key, type, links, address, phone, notes and audit fields, 14
                ' to 19 the numbers, 20 the title, 21 the schedule type, 22 to 49 the schedule
                ' pairs, then parent, status, latitude and longitude.
                If Not reader.IsDBNull(0) Then
                    Me.ID = reader.GetInt32(0)
                End If
                If Not reader.IsDBNull(1) Then
                    Me.Type = CChar(reader.GetString(1))
                End If
                If Not reader.IsDBNull(2) Then
                    Me.OrgID = reader.GetString(2)
                End If
                If Not reader.IsDBNull(3) Then
                    Me.PersonID = reader.GetString(3)
                End If
                If Not reader.IsDBNull(4) Then
                    Me.AddressLine1 = reader.GetString(4)
                End If
                If Not reader.IsDBNull(5) Then
                    Me.AddressLine2 = reader.GetString(5)
                End If
                If Not reader.IsDBNull(6) Then
                    Me.AddressLine3 = reader.GetString(6)
                End If
                If Not reader.IsDBNull(7) Then
                    Me.AddressLine4 = reader.GetString(7)
                End If
                If Not reader.IsDBNull(8) Then
                    Me.AddressLine5 = reader.GetString(8)
                End If
                If Not reader.IsDBNull(9) Then
                    Me.Postcode = reader.GetString(9)
                End If
                If Not reader.IsDBNull(10) Then
                    Me.Phone = reader.GetString(10)
                End If
                If Not reader.IsDBNull(11) Then
                    Me.Notes = reader.GetString(11)
                End If
                If Not reader.IsDBNull(12) Then
                    ' Only GetDetails fills the update time; it is never written back.
                    Me.LastUpdatedTime = reader.GetDateTime(12)
                End If
                If Not reader.IsDBNull(13) Then
                    Me.LastUpdatedUser = reader.GetString(13)
                End If
                If Not reader.IsDBNull(14) Then
                    Me.Number1 = reader.GetDecimal(14)
                End If
                If Not reader.IsDBNull(15) Then
                    Me.Number2 = reader.GetDecimal(15)
                End If
                If Not reader.IsDBNull(16) Then
                    Me.Number3 = reader.GetDecimal(16)
                End If
                If Not reader.IsDBNull(17) Then
                    Me.Number4 = reader.GetDecimal(17)
                End If
                If Not reader.IsDBNull(18) Then
                    Me.Number5 = reader.GetDecimal(18)
                End If
                If Not reader.IsDBNull(19) Then
                    Me.Number6 = reader.GetDecimal(19)
                End If
                If Not reader.IsDBNull(20) Then
                    Me.Title = reader.GetString(20)
                End If
                If Not reader.IsDBNull(21) Then
                    Me.ScheduleType = CChar(reader.GetString(21))
                End If
                If Not reader.IsDBNull(22) Then
                    ' GetInt16 does not convert, so these schedule columns must come back as
                    ' smallint or the read throws InvalidCastException.
                    Me.OddMonHours = reader.GetInt16(22)
                End If
                If Not reader.IsDBNull(23) Then
                    Me.OddMonMins = reader.GetInt16(23)
                End If
                If Not reader.IsDBNull(24) Then
                    Me.OddTueHours = reader.GetInt16(24)
                End If
                If Not reader.IsDBNull(25) Then
                    Me.OddTueMins = reader.GetInt16(25)
                End If
                If Not reader.IsDBNull(26) Then
                    Me.OddWedHours = reader.GetInt16(26)
                End If
                If Not reader.IsDBNull(27) Then
                    Me.OddWedMins = reader.GetInt16(27)
                End If
                If Not reader.IsDBNull(28) Then
                    Me.OddThuHours = reader.GetInt16(28)
                End If
                If Not reader.IsDBNull(29) Then
                    Me.OddThuMins = reader.GetInt16(29)
                End If
                If Not reader.IsDBNull(30) Then
                    Me.OddFriHours = reader.GetInt16(30)
                End If
                If Not reader.IsDBNull(31) Then
                    Me.OddFriMins = reader.GetInt16(31)
                End If
                If Not reader.IsDBNull(32) Then
                    Me.OddSatHours = reader.GetInt16(32)
                End If
                If Not reader.IsDBNull(33) Then
                    Me.OddSatMins = reader.GetInt16(33)
                End If
                If Not reader.IsDBNull(34) Then
                    Me.OddSunHours = reader.GetInt16(34)
                End If
                If Not reader.IsDBNull(35) Then
                    Me.OddSunMins = reader.GetInt16(35)
                End If
                If Not reader.IsDBNull(36) Then
                    Me.EvenMonHours = reader.GetInt16(36)
                End If
                If Not reader.IsDBNull(37) Then
                    Me.EvenMonMins = reader.GetInt16(37)
                End If
                If Not reader.IsDBNull(38) Then
                    Me.EvenTueHours = reader.GetInt16(38)
                End If
                If Not reader.IsDBNull(39) Then
                    Me.EvenTueMins = reader.GetInt16(39)
                End If
                If Not reader.IsDBNull(40) Then
                    Me.EvenWedHours = reader.GetInt16(40)
                End If
                If Not reader.IsDBNull(41) Then
                    Me.EvenWedMins = reader.GetInt16(41)
                End If
                If Not reader.IsDBNull(42) Then
                    Me.EvenThuHours = reader.GetInt16(42)
                End If
                If Not reader.IsDBNull(43) Then
                    Me.EvenThuMins = reader.GetInt16(43)
                End If
                If Not reader.IsDBNull(44) Then
                    Me.EvenFriHours = reader.GetInt16(44)
                End If
                If Not reader.IsDBNull(45) Then
                    Me.EvenFriMins = reader.GetInt16(45)
                End If
                If Not reader.IsDBNull(46) Then
                    Me.EvenSatHours = reader.GetInt16(46)
                End If
                If Not reader.IsDBNull(47) Then
                    Me.EvenSatMins = reader.GetInt16(47)
                End If
                If Not reader.IsDBNull(48) Then
                    Me.EvenSunHours = reader.GetInt16(48)
                End If
                If Not reader.IsDBNull(49) Then
                    Me.EvenSunMins = reader.GetInt16(49)
                End If
                If Not reader.IsDBNull(50) Then
                    ' ParentID is read as a 32-bit int, unlike the 16-bit schedule columns.
                    Me.ParentID = reader.GetInt32(50)
                End If
                If Not reader.IsDBNull(51) Then
                    Me.Status = reader.GetString(51)
                End If
                If Not reader.IsDBNull(52) Then
                    Me.Latitude = reader.GetDecimal(52)
                End If
                If Not reader.IsDBNull(53) Then
                    Me.Longitude = reader.GetDecimal(53)
                End If
            End While
            reader.Close()
        Catch ee As Exception
            ' Rethrows the original exception unchanged; the Finally block below still releases
            ' the connection and command first.
            Throw
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            cmd.Dispose()
            cmd = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Writes every field of this instance to the row whose key is ID, recording pUserId as the
    ''' user. A reply of fewer than one affected row only shows a message; database errors are
    ''' rethrown to the caller.
    ''' </summary>
    Public Sub Update(ByVal pUserId As String)
        'Create and open connection to database (uses common connection string from InsightSettings.gConn)
        Dim cn As New SqlConnection(InsightSettings.gConn)

        'Define the command
        Dim cmd As SqlCommand = cn.CreateCommand

        'Add the parameter for the Stored Procedure
        cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        cmd.Parameters.Add("@Type", SqlDbType.NChar, 1).Value = Type
        ' In Visual Basic comparing a String with Nothing is also true for an empty string, so
        ' both Nothing and "" are sent as NULL here, while "A1" is sent as-is.
        If Me.OrgID = Nothing Then
            cmd.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            cmd.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = OrgID
        End If
        If Me.PersonID = Nothing Then
            cmd.Parameters.Add("@PersonID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            cmd.Parameters.Add("@PersonID", SqlDbType.NVarChar, 10).Value = PersonID
        End If
        ' Text parameters carry fixed sizes; ADO.NET cuts a longer input string to the declared
        ' size, so a 35-character AddressLine1 is sent as its first 30 characters.
        cmd.Parameters.Add("@AddressLine1", SqlDbType.NVarChar, 30).Value = AddressLine1
        cmd.Parameters.Add("@AddressLine2", SqlDbType.NVarChar, 30).Value = AddressLine2
        cmd.Parameters.Add("@AddressLine3", SqlDbType.NVarChar, 30).Value = AddressLine3
        cmd.Parameters.Add("@AddressLine4", SqlDbType.NVarChar, 30).Value = AddressLine4
        cmd.Parameters.Add("@AddressLine5", SqlDbType.NVarChar, 30).Value = AddressLine5
        cmd.Parameters.Add("@Postcode", SqlDbType.NVarChar, 8).Value = Postcode
        cmd.Parameters.Add("@Phone", SqlDbType.NVarChar, 30).Value = Phone
        cmd.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = Notes
        cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserId
        cmd.Parameters.Add("@Title", SqlDbType.NVarChar, 50).Value = Title
        cmd.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = Status
        ' The decimal parameters are built by hand so precision and scale can be set: with
        ' precision 7 and scale 4, 123.4567 fits, but 1234.5 needs four integer digits and will
        ' not.
        Dim Param As SqlParameter = New SqlParameter
        Param.ParameterName = "@Number1"
        Param.DbType = DbType.Decimal
        Param.Value = Number1
        Param.Precision = 7
        Param.Scale = 4
        cmd.Parameters.Add(Param)
        Param = New SqlParameter
        Param.ParameterName = "@Number2"
        Param.DbType = DbType.Decimal
        Param.Value = Number2
        Param.Precision = 7
        Param.Scale = 4
        cmd.Parameters.Add(Param)
        Param = New SqlParameter
        Param.ParameterName = "@Number3"
        Param.DbType = DbType.Decimal
        Param.Value = Number3
        Param.Precision = 7
        Param.Scale = 4
        cmd.Parameters.Add(Param)
        Param = New SqlParameter
        Param.ParameterName = "@Number4"
        Param.DbType = DbType.Decimal
        Param.Value = Number4
        Param.Precision = 7
        Param.Scale = 4
        cmd.Parameters.Add(Param)
        Param = New SqlParameter
        Param.ParameterName = "@Number5"
        Param.DbType = DbType.Decimal
        Param.Value = Number5
        Param.Precision = 7
        Param.Scale = 4
        cmd.Parameters.Add(Param)
        Param = New SqlParameter
        Param.ParameterName = "@Number6"
        Param.DbType = DbType.Decimal
        Param.Value = Number6
        Param.Precision = 7
        Param.Scale = 4
        cmd.Parameters.Add(Param)
        ' ScheduleType is bound as a Char, which converts to a one-character string.
        cmd.Parameters.Add("@ScheduleType", SqlDbType.Char, 1).Value = ScheduleType
        cmd.Parameters.Add("@OddMonHours", SqlDbType.Int).Value = OddMonHours
        cmd.Parameters.Add("@OddMonMins", SqlDbType.Int).Value = OddMonMins
        cmd.Parameters.Add("@OddTueHours", SqlDbType.Int).Value = OddTueHours
        cmd.Parameters.Add("@OddTueMins", SqlDbType.Int).Value = OddTueMins
        cmd.Parameters.Add("@OddWedHours", SqlDbType.Int).Value = OddWedHours
        cmd.Parameters.Add("@OddWedMins", SqlDbType.Int).Value = OddWedMins
        cmd.Parameters.Add("@OddThuHours", SqlDbType.Int).Value = OddThuHours
        cmd.Parameters.Add("@OddThuMins", SqlDbType.Int).Value = OddThuMins
        cmd.Parameters.Add("@OddFriHours", SqlDbType.Int).Value = OddFriHours
        cmd.Parameters.Add("@OddFriMins", SqlDbType.Int).Value = OddFriMins
        cmd.Parameters.Add("@OddSatHours", SqlDbType.Int).Value = OddSatHours
        cmd.Parameters.Add("@OddSatMins", SqlDbType.Int).Value = OddSatMins
        cmd.Parameters.Add("@OddSunHours", SqlDbType.Int).Value = OddSunHours
        cmd.Parameters.Add("@OddSunMins", SqlDbType.Int).Value = OddSunMins
        cmd.Parameters.Add("@EvenMonHours", SqlDbType.Int).Value = EvenMonHours
        cmd.Parameters.Add("@EvenMonMins", SqlDbType.Int).Value = EvenMonMins
        cmd.Parameters.Add("@EvenTueHours", SqlDbType.Int).Value = EvenTueHours
        cmd.Parameters.Add("@EvenTueMins", SqlDbType.Int).Value = EvenTueMins
        cmd.Parameters.Add("@EvenWedHours", SqlDbType.Int).Value = EvenWedHours
        cmd.Parameters.Add("@EvenWedMins", SqlDbType.Int).Value = EvenWedMins
        cmd.Parameters.Add("@EvenThuHours", SqlDbType.Int).Value = EvenThuHours
        cmd.Parameters.Add("@EvenThuMins", SqlDbType.Int).Value = EvenThuMins
        cmd.Parameters.Add("@EvenFriHours", SqlDbType.Int).Value = EvenFriHours
        cmd.Parameters.Add("@EvenFriMins", SqlDbType.Int).Value = EvenFriMins
        cmd.Parameters.Add("@EvenSatHours", SqlDbType.Int).Value = EvenSatHours
        cmd.Parameters.Add("@EvenSatMins", SqlDbType.Int).Value = EvenSatMins
        cmd.Parameters.Add("@EvenSunHours", SqlDbType.Int).Value = EvenSunHours
        cmd.Parameters.Add("@EvenSunMins", SqlDbType.Int).Value = EvenSunMins
        ' The 0-for-none rule for ParentID is kept here so a section with no parent is stored as
        ' NULL rather than 0.
        If ParentID = 0 Then
            cmd.Parameters.Add("@ParentID", SqlDbType.Int).Value = System.DBNull.Value
        Else
            cmd.Parameters.Add("@ParentID", SqlDbType.Int).Value = ParentID
        End If
        ' Coordinates use precision 18 and scale 9, so a value such as 51.123456789 keeps all nine
        ' decimal places.
        Param = New SqlParameter
        Param.ParameterName = "@Latitude"
        Param.DbType = DbType.Decimal
        Param.Value = Latitude
        Param.Precision = 18
        Param.Scale = 9
        cmd.Parameters.Add(Param)
        Param = New SqlParameter
        Param.ParameterName = "@Longitude"
        Param.DbType = DbType.Decimal
        Param.Value = Longitude
        Param.Precision = 18
        Param.Scale = 9
        cmd.Parameters.Add(Param)
        'Define the command type & stored procedure name
        cmd.CommandText = "uspUpdateClientSection"
        cmd.CommandType = CommandType.StoredProcedure

        'Open connection & execute the command, then close the connection
        Try
            cn.Open()
            ' ExecuteNonQuery returns the number of rows affected, or -1 when the procedure
            ' suppresses row counts; either 0 or -1 triggers the message below.
            Dim reply As Integer = cmd.ExecuteNonQuery
            If reply < 1 Then
                ' The failure is only shown to the user; no exception is raised and the method
                ' returns normally, so the caller cannot detect an update that changed no row.
                XtraMessageBox.Show("Routine:Delivery Address Record Not Updated - Response Code " & reply.ToString)
            End If
        Catch ee As Exception
            Throw
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            cmd.Dispose()
            cmd = Nothing

        End Try
    End Sub

    Public Function Add(ByVal pUserId As String) As Integer
        'Create and open connection to database (uses common connection string from InsightSettings.gConn)
        Dim cn As New SqlConnection(InsightSettings.gConn)

        'Define the command
        Dim cmd As SqlCommand = cn.CreateCommand

        'Add the parameters for the Stored Procedure
        'Create the parameters. ID is automatically created as it is output
        cmd.Parameters.Add("@Type", SqlDbType.NChar, 1).Value = Type
        If Me.OrgID = Nothing Then
            cmd.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            cmd.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = OrgID
        End If
        If Me.PersonID = Nothing Then
            cmd.Parameters.Add("@PersonID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            cmd.Parameters.Add("@PersonID", SqlDbType.NVarChar, 10).Value = PersonID
        End If
        cmd.Parameters.Add("@AddressLine1", SqlDbType.NVarChar, 30).Value = AddressLine1
        cmd.Parameters.Add("@AddressLine2", SqlDbType.NVarChar, 30).Value = AddressLine2
        cmd.Parameters.Add("@AddressLine3", SqlDbType.NVarChar, 30).Value = AddressLine3
        cmd.Parameters.Add("@AddressLine4", SqlDbType.NVarChar, 30).Value = AddressLine4
        cmd.Parameters.Add("@AddressLine5", SqlDbType.NVarChar, 30).Value = AddressLine5
        cmd.Parameters.Add("@Postcode", SqlDbType.NVarChar, 8).Value = Postcode
        cmd.Parameters.Add("@Phone", SqlDbType.NVarChar, 30).Value = Phone
        cmd.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = Notes
        cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserId
        cmd.Parameters.Add("@Title", SqlDbType.NVarChar, 50).Value = Title
        Dim Param As SqlParameter = New SqlParameter
        Param.ParameterName = "@Number1"
        Param.DbType = DbType.Decimal
        Param.Value = Number1
        Param.Precision = 7
        Param.Scale = 4
        cmd.Parameters.Add(Param)
        Param = New SqlParameter
        Param.ParameterName = "@Number2"
        Param.DbType = DbType.Decimal
        Param.Value = Number2
        Param.Precision = 7
        Param.Scale = 4
        cmd.Parameters.Add(Param)
        Param = New SqlParameter
        Param.ParameterName = "@Number3"
        Param.DbType = DbType.Decimal
        Param.Value = Number3
        Param.Precision = 7
        Param.Scale = 4
        cmd.Parameters.Add(Param)
        Param = New SqlParameter
        Param.ParameterName = "@Number4"
        Param.DbType = DbType.Decimal
        Param.Value = Number4
        Param.Precision = 7
        Param.Scale = 4
        cmd.Parameters.Add(Param)
        Param = New SqlParameter
        Param.ParameterName = "@Number5"
        Param.DbType = DbType.Decimal
        Param.Value = Number5
        Param.Precision = 7
        Param.Scale = 4
        cmd.Parameters.Add(Param)
        Param = New SqlParameter
        Param.ParameterName = "@Number6"
        Param.DbType = DbType.Decimal
        Param.Value = Number6
        Param.Precision = 7
        Param.Scale = 4
        cmd.Parameters.Add(Param)
        cmd.Parameters.Add("@ScheduleType", SqlDbType.Char, 1).Value = ScheduleType
        cmd.Parameters.Add("@OddMonHours", SqlDbType.Int).Value = OddMonHours
        cmd.Parameters.Add("@OddMonMins", SqlDbType.Int).Value = OddMonMins
        cmd.Parameters.Add("@OddTueHours", SqlDbType.Int).Value = OddTueHours
        cmd.Parameters.Add("@OddTueMins", SqlDbType.Int).Value = OddTueMins
        cmd.Parameters.Add("@OddWedHours", SqlDbType.Int).Value = OddWedHours
        cmd.Parameters.Add("@OddWedMins", SqlDbType.Int).Value = OddWedMins
        cmd.Parameters.Add("@OddThuHours", SqlDbType.Int).Value = OddThuHours
        cmd.Parameters.Add("@OddThuMins", SqlDbType.Int).Value = OddThuMins
        cmd.Parameters.Add("@OddFriHours", SqlDbType.Int).Value = OddFriHours
        cmd.Parameters.Add("@OddFriMins", SqlDbType.Int).Value = OddFriMins
        cmd.Parameters.Add("@OddSatHours", SqlDbType.Int).Value = OddSatHours
        cmd.Parameters.Add("@OddSatMins", SqlDbType.Int).Value = OddSatMins
        cmd.Parameters.Add("@OddSunHours", SqlDbType.Int).Value = OddSunHours
        cmd.Parameters.Add("@OddSunMins", SqlDbType.Int).Value = OddSunMins
        cmd.Parameters.Add("@EvenMonHours", SqlDbType.Int).Value = EvenMonHours
        cmd.Parameters.Add("@EvenMonMins", SqlDbType.Int).Value = EvenMonMins
        cmd.Parameters.Add("@EvenTueHours", SqlDbType.Int).Value = EvenTueHours
        cmd.Parameters.Add("@EvenTueMins", SqlDbType.Int).Value = EvenTueMins
        cmd.Parameters.Add("@EvenWedHours", SqlDbType.Int).Value = EvenWedHours
        cmd.Parameters.Add("@EvenWedMins", SqlDbType.Int).Value = EvenWedMins
        cmd.Parameters.Add("@EvenThuHours", SqlDbType.Int).Value = EvenThuHours
        cmd.Parameters.Add("@EvenThuMins", SqlDbType.Int).Value = EvenThuMins
        cmd.Parameters.Add("@EvenFriHours", SqlDbType.Int).Value = EvenFriHours
        cmd.Parameters.Add("@EvenFriMins", SqlDbType.Int).Value = EvenFriMins
        cmd.Parameters.Add("@EvenSatHours", SqlDbType.Int).Value = EvenSatHours
        cmd.Parameters.Add("@EvenSatMins", SqlDbType.Int).Value = EvenSatMins
        cmd.Parameters.Add("@EvenSunHours", SqlDbType.Int).Value = EvenSunHours
        cmd.Parameters.Add("@EvenSunMins", SqlDbType.Int).Value = EvenSunMins
        If ParentID = 0 Then
            cmd.Parameters.Add("@ParentID", SqlDbType.Int).Value = System.DBNull.Value
        Else
            cmd.Parameters.Add("@ParentID", SqlDbType.Int).Value = ParentID
        End If
        Param = New SqlParameter
        Param.ParameterName = "@Latitude"
        Param.DbType = DbType.Decimal
        Param.Value = Latitude
        Param.Precision = 18
        Param.Scale = 9
        cmd.Parameters.Add(Param)
        Param = New SqlParameter
        Param.ParameterName = "@Longitude"
        Param.DbType = DbType.Decimal
        Param.Value = Longitude
        Param.Precision = 18
        Param.Scale = 9
        cmd.Parameters.Add(Param)
        ' Output parameter receiving the new key; it is only readable after ExecuteNonQuery has
        ' completed.
        cmd.Parameters.Add("@Identity", SqlDbType.Int).Direction = ParameterDirection.Output
        'Define the command type & stored procedure name
        cmd.CommandText = "uspInsertClientSection"
        cmd.CommandType = CommandType.StoredProcedure

        'Open connection & execute the command, then close the connection
        Try
            cn.Open()
            Dim reply As Integer = cmd.ExecuteNonQuery

            ' A reply below 1 shows a plain message box but does not stop the method, which still
            ' reads the output key below.
            If reply < 1 Then
                MsgBox("Record Not Updated - Response Code " & reply.ToString)
            End If
            ' CInt of a DBNull throws, so if the procedure leaves @Identity unset the call fails
            ' here and the exception propagates through the Catch.
            Me.ID = CInt(cmd.Parameters("@Identity").Value)

        Catch ee As Exception
            Throw
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            cmd.Dispose()
            cmd = Nothing

        End Try
        ' Returned after the Finally block has released the connection; on an exception this line
        ' is never reached.
        Return Me.ID
    End Function

    ''' <summary>
    ''' Removes the row whose key is ID and reports whether any row was affected. Returning from
    ''' inside the Try still runs the Finally cleanup, and database errors are rethrown rather than
    ''' turned into False.
    ''' </summary>
    Public Function Delete(PUserID As String) As Boolean
        'Create and open connection to database (uses common connection string from InsightSettings.gConn)
        Dim cn As New SqlConnection(InsightSettings.gConn)

        'Define the command
        Dim cmd As SqlCommand = cn.CreateCommand

        'Add the parameter for the Stored Procedure
        cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID

        'Define the command type & stored procedure name
        cmd.CommandText = "uspDeleteClientSection"
        cmd.CommandType = CommandType.StoredProcedure

        'Open connection & execute the command, then close the connection
        Try
            cn.Open()

            ' One or more affected rows gives True; 0, or -1 when counts are suppressed, gives
            ' False.
            If cmd.ExecuteNonQuery < 1 Then
                Return False
            Else
                Return True
            End If
        Catch ee As Exception
            Throw
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            cmd.Dispose()
            cmd = Nothing

        End Try
    End Function

    ''' <summary>
    ''' Geocodes the address lines into Latitude and Longitude and returns True when a result was
    ''' found. Failures of any kind are reported through NorteVo.ErrorHandler and come back as False
    ''' with both coordinates set to 0, rather than as an exception. Only this instance changes;
    ''' nothing is saved to the database.
    ''' </summary>
    Public Function getLatLong() As Boolean
        ' The result is set through the function name and starts as True; only the no-result and
        ' exception paths set it to False.
        getLatLong = True

        Dim addressing As New NorteVo.Addressing
        Dim goog As New NorteVo.Addressing.GoogeGeocodeResults
        ' Non-blank lines after AddressLine1 are joined with ", ": with AddressLine1 "1 High St",
        ' AddressLine2 blank, AddressLine3 "Town" and Postcode "AB1 2CD" the string becomes "1
        ' High St, Town, AB1 2CD".
        Dim AddressString As String = AddressLine1
        If Not String.IsNullOrWhiteSpace(AddressLine2) Then
            AddressString = AddressString & ", " & AddressLine2
        End If
        If Not String.IsNullOrWhiteSpace(AddressLine3) Then
            AddressString = AddressString & ", " & AddressLine3
        End If
        If Not String.IsNullOrWhiteSpace(AddressLine4) Then
            AddressString = AddressString & ", " & AddressLine4
        End If
        If Not String.IsNullOrWhiteSpace(AddressLine5) Then
            AddressString = AddressString & ", " & AddressLine5
        End If
        If Not String.IsNullOrWhiteSpace(Postcode) Then
            AddressString = AddressString & ", " & Postcode
        End If

        Try
            ' The geocoding call takes the current user, application name, company name and mail
            ' settings from InsightSettings alongside the address and the default ISO country
            ' code.
            goog = addressing.GetGoogleGeoCodeing(InsightSettings.gUser.ID, InsightSettings.gAppName, InsightSettings.gAppName, InsightSettings.gCompanyName, InsightSettings.gSMTPServer,
                                                   InsightSettings.gSMTPServerPort, InsightSettings.gSMTPServerUseSSL, InsightSettings.gEmailUserName,
                                                   InsightSettings.gEmailPassword, AddressString, InsightSettings.gDefault_ISOCountryCode)

            ' Only the first result is used when several matches come back; its coordinates are
            ' converted to Decimal with CDec.
            If goog IsNot Nothing AndAlso goog.results.Count > 0 Then
                Latitude = CDec(goog.results(0).geometry.location.lat)
                Longitude = CDec(goog.results(0).geometry.location.lng)
            Else
                ' No match clears both coordinates to 0 so a stale position from an earlier
                ' address is not kept.
                Latitude = Nothing
                Longitude = Nothing
                getLatLong = False
            End If

        Catch ex As Exception
            ' The exception is reported with the application version built as major.minor and then
            ' absorbed; the coordinates are cleared and False is returned instead of rethrowing.
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", InsightSettings.gDebug, False, InsightSettings.gUser.ID,
                                                            InsightSettings.gAppName, InsightSettings.gAppVersionMajor & "." & InsightSettings.gAppVersionMinor,
                                                            InsightSettings.gCompanyName, Nothing, InsightSettings.gSMTPServer,
                                                            InsightSettings.gSMTPServerPort, InsightSettings.gSMTPServerUseSSL, InsightSettings.gEmailUserName,
                                                            InsightSettings.gEmailPassword)
            Latitude = Nothing
            Longitude = Nothing
            getLatLong = False
        End Try
    End Function

End Structure
