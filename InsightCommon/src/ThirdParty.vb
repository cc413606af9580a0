' Holds one person's record as a mutable value type and moves it to and from SQL Server through
' stored procedures. The caller must set ID before GetDetails. GetDetails resets the fields, fills
' them from three result sets, then makes sure the person's document folder exists through
' CreateDirectory, which also sets Dir. Add and Update send the same large parameter set; Add
' first takes a new ID from GetNewId, and both generate a Password when none is set. The other
' methods each load one related list, run one action keyed on ID, or build display strings from
' the loaded fields. Because ThirdParty is a Structure, these methods change only the instance
' they run on, so changes made to a copy taken from a list or property are not seen in the
' original.
Imports System.IO
Imports System.Data.SqlClient
Imports System.Windows.Forms
Imports SOLMELIN
Imports MimeKit
Imports MimeKit.Text
Imports DevExpress.XtraEditors
Imports NorteVo

''' <summary>
''' Assigning a ThirdParty copies every field. The List fields hold references, though, so two
''' copies share the same list objects until a loader gives one of them a new list.
''' </summary>
Public Structure ThirdParty
    Public ID As String
    Public TypeOfPerson As String
    Public BranchID As Integer
    Public Surname As String
    Public Forename As String
    Public MiddleName As String
    Public Title As String
    ''' <summary>
    ''' A single-character code. GetDetails defaults it to a space and keeps only the first
    ''' character of the stored value, which CChar takes from the string.
    ''' </summary>
    Public Gender As Char
    Public Suffix As String
    ''' <summary>
    ''' The default Date (Nothing) means no birth date: Add and Update then send DBNull, and
    ''' GetDetails leaves Age at 0.
    ''' </summary>
    Public DateofBirth As Date
    ''' <summary>
    ''' Fractional age in years, worked out by GetDetails at read time from DateofBirth and today's
    ''' date. Add and Update never send it.
    ''' </summary>
    Public Age As Double
    Public AddressLine1 As String
    Public AddressLine2 As String
    Public AddressLine3 As String
    Public AddressLine4 As String
    Public AddressLine5 As String
    Public Postcode As String
    Public HomePhone As String
    Public WorkPhone As String
    Public WorkExtensionNumber As String
    Public Mobile As String
    Public Fax As String
    Public EmailAddress As String
    ''' <summary>
    ''' One-character code, defaulted to a space like Gender, and sent as NChar(1).
    ''' </summary>
    Public PreferredContactMethod As Char
    Public PreferredContactTime As String
    Public Notes As String
    Public Dept As String
    Public Status As String
    Public LastUpdatedTime As Date
    Public LastUpdatedUser As String
    Public JobTitle As String
    Public ID2 As String
    Public SubType As String
    Public NINumber As String
    ''' <summary>
    ''' Integer, so Nothing in GetDetails sets it to 0. Add and Update always send a number, never
    ''' DBNull.
    ''' </summary>
    Public PaymentTerms As Integer
    Public SalesPerson As String
    Public ISOCountryCode As String
    Public ISOCurrencyCode As String
    Public ISOLanguageCode As String
    Public MultipleJobsPerInvoice As Boolean
    Public TemplateType As Char
    Public PaymentTermsRecurrenceInfo As String
    ''' <summary>
    ''' Sent with precision 4 and scale 2, so the value must fit two digits before the point, for
    ''' example 25.5 or 99.99.
    ''' </summary>
    Public HolidayEntitlement As Decimal
    Public MaritalStatus As Char
    Public CriminalConviction As Boolean
    Public CriminalConvictionDetails As String
    Public DateStarted As Date
    Public DateFinished As Date
    Public Department As String
    Public LineManager As String
    ''' <summary>
    ''' Sent to the database on every Add and Update. An empty value is replaced by NewPassword
    ''' first, and ResetPassword overwrites it with the value the reset procedure returns.
    ''' </summary>
    Public Password As String
    Public RegistrationNumber As String
    Public Apprentice As Boolean
    Public AllowProductRequests As Boolean
    Public EthnicOrigin As String
    Public ReasonNoNIN As String
    Public PlaceOfBirth As String
    Public BirthSurname As String
    Public Disability As String
    Public Nationality As String
    Public ReasonForLeaving As String
    Public ReEmploy As Boolean
    ''' <summary>
    ''' Full path of the person's document folder. Only CreateDirectory sets it, and it keeps its
    ''' old value when CreateDirectory returns early because a root path is empty.
    ''' </summary>
    Public Dir As String
    ''' <summary>
    ''' Filled only by GetTrainingLog. GetDetails neither loads nor clears it.
    ''' </summary>
    Public TrainingLog As List(Of TrainingLog)
    ''' <summary>
    ''' Section IDs from the second result set of GetDetails. GetDetails sets it to Nothing first,
    ''' so it stays Nothing if the load fails before that set is read.
    ''' </summary>
    Public ClientSectionIDs As List(Of Integer)
    ''' <summary>
    ''' Loaded both by the third result set of GetDetails and by GetNextOfKins. Each of them starts
    ''' from a new empty list.
    ''' </summary>
    Public EmployeeNextOfKins As List(Of EmployeeNextOfKin)
    ''' <summary>
    ''' Filled by GetEmployeeAbsences for a date range. GetDetails does not touch it.
    ''' </summary>
    Public EmployeeAbsences As List(Of EmployeeAbsence)

    ''' <summary>
    ''' Loads the record whose key is already in ID. The two root paths are passed through unchanged
    ''' to CreateDirectory once the data is read. ID, TrainingLog, EmployeeAbsences, Dir,
    ''' ReasonNoNIN, PlaceOfBirth, BirthSurname and Disability are not reset here. Every other
    ''' listed field is reset, so a null column or a missing row leaves that field at its default
    ''' rather than at a value from an earlier load.
    ''' </summary>
    Public Sub GetDetails(pInsightPathCurrent As String, pInsightStaffPathCurrent As String)
        'set defaults
        TypeOfPerson = ""
        BranchID = 0
        Surname = ""
        Forename = ""
        MiddleName = ""
        Title = ""
        Gender = " "
        Suffix = ""
        DateofBirth = Nothing
        Age = 0
        AddressLine1 = ""
        AddressLine2 = ""
        AddressLine3 = ""
        AddressLine4 = ""
        AddressLine5 = ""
        Postcode = ""
        HomePhone = ""
        WorkPhone = ""
        WorkExtensionNumber = ""
        Mobile = ""
        Fax = ""
        EmailAddress = ""
        PreferredContactMethod = " "
        PreferredContactTime = " "
        Notes = ""
        Dept = " "
        Status = ""
        LastUpdatedTime = Nothing
        LastUpdatedUser = ""
        JobTitle = ""
        ID2 = ""
        SubType = ""
        NINumber = ""
        ' Assigning Nothing to an Integer, Boolean or Decimal field stores 0 or False, so these
        ' fields have the same defaults as a new structure.
        PaymentTerms = Nothing
        SalesPerson = ""
        ISOCountryCode = ""
        ISOCurrencyCode = ""
        ISOLanguageCode = ""
        MultipleJobsPerInvoice = Nothing
        TemplateType = " "
        PaymentTermsRecurrenceInfo = ""
        HolidayEntitlement = Nothing
        MaritalStatus = " "
        EthnicOrigin = ""
        Nationality = ""
        CriminalConviction = Nothing
        CriminalConvictionDetails = ""
        DateStarted = Nothing
        DateFinished = Nothing
        Department = ""
        LineManager = ""
        Password = ""
        RegistrationNumber = ""
        Apprentice = Nothing
        AllowProductRequests = Nothing
        ' Set to Nothing, not to an empty list, until the second result set has been read further
        ' down.
        ClientSectionIDs = Nothing
        ' A new list, so kin from an earlier load are not kept and then added again when the third
        ' result set is appended.
        EmployeeNextOfKins = New List(Of EmployeeNextOfKin)

        ReasonForLeaving = ""
        ReEmploy = Nothing


        ' Each database method in this structure opens its own connection from the shared
        ' connection string and closes and disposes it in Finally. No connection stays open
        ' between calls.
        Dim lConnection As New SqlConnection(InsightSettings.gConn)
        Dim lSqlCommand As SqlCommand = lConnection.CreateCommand
        lSqlCommand.CommandType = CommandType.StoredProcedure
        ' ID is the only input to the read. This parameter is added before the Try, so it is in
        ' place for the procedure call.
        lSqlCommand.Parameters.Add("@ID", SqlDbType.NVarChar, 10).Value = ID
        Try
            lConnection.Open()
            'Read ThirdParty
            lSqlCommand.CommandText = "uspReadThirdParty"
            ' The procedure must return three result sets in this order: the person row, the
            ' section IDs, then the next-of-kin rows. The NextResult calls below depend on that
            ' order.
            Dim myReader As SqlDataReader = lSqlCommand.ExecuteReader()
            ' Column ordinals 0 to 56 are fixed by the procedure's select list, not by the order
            ' of the fields above. If more than one row comes back, the last one wins; if none
            ' does, the defaults above remain.
            While myReader.Read()
                If Not myReader.IsDBNull(0) Then ID = myReader.GetString(0)
                If Not myReader.IsDBNull(1) Then TypeOfPerson = myReader.GetString(1)
                If Not myReader.IsDBNull(2) Then Surname = myReader.GetString(2)
                If Not myReader.IsDBNull(3) Then Forename = myReader.GetString(3)
                If Not myReader.IsDBNull(4) Then MiddleName = myReader.GetString(4)
                If Not myReader.IsDBNull(5) Then Title = myReader.GetString(5)
                If Not myReader.IsDBNull(6) Then Suffix = myReader.GetString(6)
                ' CChar keeps only the first character of the stored string.
                If Not myReader.IsDBNull(7) Then Gender = CChar(myReader.GetString(7))
                If Not myReader.IsDBNull(8) Then
                    ' Age is recomputed on each load from DateofBirth and DateTime.Today.
                    DateofBirth = myReader.GetDateTime(8)
                    ' Determine the 'today'.
                    Dim toDay As DateTime = DateTime.Today

                    ' Determine the age in years.
                    Dim numYears As Integer = toDay.Year - DateofBirth.Year
                    ' Moves the birth date into the current year. For someone born on 29 February,
                    ' AddYears gives 28 February in a non-leap year.
                    Dim lastBirthDate As DateTime = DateofBirth.AddYears(numYears)
                    ' If last birthday has not arrived yet this year,
                    ' subtract 1 from the previous result (numYears).
                    If lastBirthDate > toDay Then
                        ' The birthday has not come yet this year, so go back to last year's
                        ' birthday and count one fewer whole year.
                        lastBirthDate = lastBirthDate.AddYears(-1)
                        numYears -= 1
                    End If

                    ' Determine number of days between last birthday and
                    ' next birthday.
                    Dim nextBirthDate As DateTime = lastBirthDate.AddYears(1)
                    ' The length of the current birthday year, 365 or 366 days, depending on
                    ' whether a 29 February falls between the two birthdays.
                    Dim daysBetweenBirthdays As Double =
                        (nextBirthDate - lastBirthDate).Days

                    ' Determine number of days between last birthday and
                    ' this day.
                    Dim daysSinceLastBirthdate As Double =
                        (toDay - lastBirthDate).Days

                    ' Whole years plus the fraction of the current birthday year already passed.
                    ' For example, with 33 whole years and 300 days gone of a 365-day span, 33 +
                    ' 300/365 ≈ 33.82.
                    Age = numYears + daysSinceLastBirthdate / daysBetweenBirthdays
                End If
                If Not myReader.IsDBNull(9) Then AddressLine1 = myReader.GetString(9)
                If Not myReader.IsDBNull(10) Then AddressLine2 = myReader.GetString(10)
                If Not myReader.IsDBNull(11) Then AddressLine3 = myReader.GetString(11)
                If Not myReader.IsDBNull(12) Then AddressLine4 = myReader.GetString(12)
                If Not myReader.IsDBNull(13) Then AddressLine5 = myReader.GetString(13)
                If Not myReader.IsDBNull(14) Then Postcode = myReader.GetString(14)
                If Not myReader.IsDBNull(15) Then HomePhone = myReader.GetString(15)
                If Not myReader.IsDBNull(16) Then WorkPhone = myReader.GetString(16)
                If Not myReader.IsDBNull(17) Then WorkExtensionNumber = myReader.GetString(17)
                If Not myReader.IsDBNull(18) Then Mobile = myReader.GetString(18)
                If Not myReader.IsDBNull(19) Then Fax = myReader.GetString(19)
                If Not myReader.IsDBNull(20) Then EmailAddress = myReader.GetString(20)
                If Not myReader.IsDBNull(21) Then PreferredContactMethod = CChar(myReader.GetString(21))
                If Not myReader.IsDBNull(22) Then PreferredContactTime = myReader.GetString(22)
                If Not myReader.IsDBNull(23) Then Notes = myReader.GetString(23)
                If Not myReader.IsDBNull(24) Then Dept = myReader.GetString(24)
                If Not myReader.IsDBNull(25) Then Status = myReader.GetString(25)
                If Not myReader.IsDBNull(26) Then LastUpdatedTime = myReader.GetDateTime(26)
                If Not myReader.IsDBNull(27) Then LastUpdatedUser = myReader.GetString(27)
                If Not myReader.IsDBNull(28) Then JobTitle = myReader.GetString(28)
                If Not myReader.IsDBNull(29) Then ID2 = myReader.GetString(29)
                If Not myReader.IsDBNull(30) Then SubType = myReader.GetString(30)
                If Not myReader.IsDBNull(31) Then NINumber = myReader.GetString(31)
                ' BranchID comes back at column 32 even though it is declared near the top. Each
                ' ordinal must match the procedure, not the field list.
                If Not myReader.IsDBNull(32) Then BranchID = myReader.GetInt32(32)
                If Not myReader.IsDBNull(33) Then PaymentTerms = myReader.GetInt32(33)
                If Not myReader.IsDBNull(34) Then SalesPerson = myReader.GetString(34)
                If Not myReader.IsDBNull(35) Then ISOCountryCode = myReader.GetString(35)
                If Not myReader.IsDBNull(36) Then ISOCurrencyCode = myReader.GetString(36)
                If Not myReader.IsDBNull(37) Then ISOLanguageCode = myReader.GetString(37)
                If Not myReader.IsDBNull(38) Then MultipleJobsPerInvoice = myReader.GetBoolean(38)
                If Not myReader.IsDBNull(39) Then TemplateType = CChar(myReader.GetString(39))
                If Not myReader.IsDBNull(40) Then PaymentTermsRecurrenceInfo = myReader.GetString(40)
                If Not myReader.IsDBNull(41) Then HolidayEntitlement = myReader.GetDecimal(41)
                If Not myReader.IsDBNull(42) Then MaritalStatus = CChar(myReader.GetString(42))
                If Not myReader.IsDBNull(43) Then DateStarted = myReader.GetDateTime(43)
                If Not myReader.IsDBNull(44) Then DateFinished = myReader.GetDateTime(44)
                If Not myReader.IsDBNull(45) Then Department = myReader.GetString(45)
                If Not myReader.IsDBNull(46) Then LineManager = myReader.GetString(46)
                If Not myReader.IsDBNull(47) Then Password = myReader.GetString(47)
                If Not myReader.IsDBNull(48) Then RegistrationNumber = myReader.GetString(48)
                If Not myReader.IsDBNull(49) Then Apprentice = myReader.GetBoolean(49)
                If Not myReader.IsDBNull(50) Then AllowProductRequests = myReader.GetBoolean(50)
                If Not myReader.IsDBNull(51) Then EthnicOrigin = myReader.GetString(51)
                If Not myReader.IsDBNull(52) Then CriminalConviction = myReader.GetBoolean(52)
                If Not myReader.IsDBNull(53) Then CriminalConvictionDetails = myReader.GetString(53)
                If Not myReader.IsDBNull(54) Then ReasonForLeaving = myReader.GetString(54)
                If Not myReader.IsDBNull(55) Then ReEmploy = myReader.GetBoolean(55)
                If Not myReader.IsDBNull(56) Then Nationality = myReader.GetString(56)

            End While
            ' Moves to the second result set. Every row in it contributes one section ID from its
            ' first column.
            myReader.NextResult()
            Dim lClientSectionIDs As New List(Of Integer)
            While myReader.Read
                ' Null IDs are skipped, so the list can be shorter than the number of rows.
                If Not myReader.IsDBNull(0) Then lClientSectionIDs.Add(myReader.GetInt32(0))
            End While
            ' Replaces the Nothing set above only once the second set has been read completely.
            ClientSectionIDs = lClientSectionIDs
            'result 3 = EmployeeKinIDs
            myReader.NextResult()
            ' Third result set: one row per next of kin, with the same six columns that
            ' GetNextOfKins reads.
            While myReader.Read()
                Dim lKin As New EmployeeNextOfKin
                ' The kin's EmployeeID comes from this record, not from the row.
                lKin.EmployeeID = ID
                If Not myReader.IsDBNull(0) Then lKin.NextOfKinID = myReader.GetString(0)
                If Not myReader.IsDBNull(1) Then lKin.RelationShip = myReader.GetString(1)
                If Not myReader.IsDBNull(2) Then lKin.Name = myReader.GetString(2)
                If Not myReader.IsDBNull(3) Then lKin.Mobile = myReader.GetString(3)
                If Not myReader.IsDBNull(4) Then lKin.HomePhone = myReader.GetString(4)
                If Not myReader.IsDBNull(5) Then lKin.EmailAddress = myReader.GetString(5)
                EmployeeNextOfKins.Add(lKin)
            End While
            ' The reader is closed before the folder check. A failure to create the folder is
            ' still thrown from this method, after all the fields have been loaded.
            myReader.Close()
            'Check that document directory exists
            CreateDirectory(pInsightPathCurrent, pInsightStaffPathCurrent)
        Catch ex As Exception
            ' Throw on its own rethrows the original exception with its stack trace. Only the
            ' Finally cleanup runs before it reaches the caller.
            Throw
        Finally
            ' Runs on success and on failure. The command is disposed after the connection has
            ' been closed.
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lSqlCommand.Dispose()
            lSqlCommand = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Reads all training entries for ID into a new TrainingLog list, one element per row.
    ''' </summary>
    Public Sub GetTrainingLog()
        Dim lConnection As New SqlConnection(InsightSettings.gConn)
        Dim lSqlCommand As SqlCommand = lConnection.CreateCommand
        lSqlCommand.CommandText = "uspGetTrainingLog"
        lSqlCommand.CommandType = CommandType.StoredProcedure
        lSqlCommand.Parameters.Add("@ID", SqlDbType.NVarChar, 10).Value = ID
        Try
            lConnection.Open()
            Dim myReader As SqlDataReader = lSqlCommand.ExecuteReader()
            ' The list is replaced only after the reader opens. If the connection or the query
            ' fails, the previous list stays as it was.
            Me.TrainingLog = New List(Of TrainingLog)
            While myReader.Read()
                Dim lTrainingLog As TrainingLog = Nothing
                If Not myReader.IsDBNull(0) Then lTrainingLog.ID = myReader.GetInt32(0)
                If Not myReader.IsDBNull(1) Then lTrainingLog.ThirdPartyID = myReader.GetString(1)
                If Not myReader.IsDBNull(2) Then lTrainingLog.Type = myReader.GetString(2)
                If Not myReader.IsDBNull(3) Then lTrainingLog.Title = myReader.GetString(3)
                If Not myReader.IsDBNull(4) Then lTrainingLog.TrainingDate = myReader.GetDateTime(4)
                If Not myReader.IsDBNull(5) Then lTrainingLog.Provider = myReader.GetString(5)
                If Not myReader.IsDBNull(6) Then lTrainingLog.CertificateNumber = myReader.GetString(6)
                If Not myReader.IsDBNull(7) Then lTrainingLog.ExpiryDate = myReader.GetDateTime(7)
                If Not myReader.IsDBNull(8) Then
                    ' The money column is read as SqlMoney and converted to Decimal. A null column
                    ' takes the else branch instead.
                    lTrainingLog.Cost = CDec(myReader.GetSqlMoney(8))
                Else
                    lTrainingLog.Cost = Nothing
                End If
                If Not myReader.IsDBNull(9) Then lTrainingLog.FileName = myReader.GetString(9)
                If Not myReader.IsDBNull(10) Then lTrainingLog.Notes = myReader.GetString(10)

                ' Entries are kept in the order the procedure returns them.
                Me.TrainingLog.Add(lTrainingLog)
            End While

            myReader.Close()
        Catch ex As Exception
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lSqlCommand.Dispose()
            lSqlCommand = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Reloads next-of-kin rows for ID without rereading the rest of the record. It fills the same
    ''' list as the third result set of GetDetails.
    ''' </summary>
    Public Sub GetNextOfKins()
        ' The list is emptied before the connection opens, so any failure leaves it empty rather
        ' than holding old entries.
        EmployeeNextOfKins = New List(Of EmployeeNextOfKin)
        Dim lConnection As New SqlConnection(InsightSettings.gConn)
        Dim lSqlCommand As SqlCommand = lConnection.CreateCommand
        lSqlCommand.CommandType = CommandType.StoredProcedure
        lSqlCommand.CommandText = "uspGetEmployeeNextOfKins"
        lSqlCommand.Parameters.Add("@EmployeeID", SqlDbType.NVarChar, 10).Value = ID
        Try
            lConnection.Open()
            Dim myReader As SqlDataReader = lSqlCommand.ExecuteReader()
            While myReader.Read()
                Dim lEmployeeNextOfKin As New EmployeeNextOfKin
                ' EmployeeID is stamped from this record, as in GetDetails.
                lEmployeeNextOfKin.EmployeeID = ID
                If Not myReader.IsDBNull(0) Then lEmployeeNextOfKin.NextOfKinID = myReader.GetString(0)
                If Not myReader.IsDBNull(1) Then lEmployeeNextOfKin.RelationShip = myReader.GetString(1)
                If Not myReader.IsDBNull(2) Then lEmployeeNextOfKin.Name = myReader.GetString(2)
                If Not myReader.IsDBNull(3) Then lEmployeeNextOfKin.Mobile = myReader.GetString(3)
                If Not myReader.IsDBNull(4) Then lEmployeeNextOfKin.HomePhone = myReader.GetString(4)
                If Not myReader.IsDBNull(5) Then lEmployeeNextOfKin.EmailAddress = myReader.GetString(5)
                EmployeeNextOfKins.Add(lEmployeeNextOfKin)
            End While
            myReader.Close()
        Catch ex As Exception
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lSqlCommand.Dispose()
            lSqlCommand = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Loads the absences for ID within the given date range. How the two dates bound the range is
    ''' decided by the procedure.
    ''' </summary>
    Public Sub GetEmployeeAbsences(pStartDate As Date, pEndDate As Date)
        Dim lConnection As New SqlConnection(InsightSettings.gConn)
        Dim lSqlCommand As SqlCommand = lConnection.CreateCommand
        lSqlCommand.CommandText = "uspGetEmployeeAbsences"
        lSqlCommand.CommandType = CommandType.StoredProcedure
        lSqlCommand.Parameters.Add("@EmployeeID", SqlDbType.NVarChar, 10).Value = ID
        ' Both range ends are sent as DateTime with their time parts, so the caller controls
        ' whether a boundary day is included.
        lSqlCommand.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = pStartDate
        lSqlCommand.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = pEndDate
        Try
            lConnection.Open()
            Dim myReader As SqlDataReader = lSqlCommand.ExecuteReader()
            ' A new list is made for each call, after the reader opens, so an earlier result is
            ' kept when opening fails.
            EmployeeAbsences = New List(Of EmployeeAbsence)
            While myReader.Read()
                Dim lEmployeeAbsence As EmployeeAbsence = Nothing
                lEmployeeAbsence.EmployeeID = ID
                If Not myReader.IsDBNull(0) Then lEmployeeAbsence.ID = myReader.GetInt32(0)
                ' Absence type is a one-character code; TypeDesc at column 9 carries its text.
                If Not myReader.IsDBNull(1) Then lEmployeeAbsence.Type = CChar(myReader.GetString(1))
                If Not myReader.IsDBNull(2) Then lEmployeeAbsence.StartDate = myReader.GetDateTime(2)
                If Not myReader.IsDBNull(3) Then lEmployeeAbsence.EndDate = myReader.GetDateTime(3)
                If Not myReader.IsDBNull(4) Then lEmployeeAbsence.Days = myReader.GetDecimal(4)
                ' Column 5 is read as a TimeSpan, so the procedure must return a time-typed column
                ' there.
                If Not myReader.IsDBNull(5) Then lEmployeeAbsence.Hours = myReader.GetTimeSpan(5)
                If Not myReader.IsDBNull(6) Then lEmployeeAbsence.TimesheetID = myReader.GetInt32(6)
                If Not myReader.IsDBNull(7) Then lEmployeeAbsence.Notes = myReader.GetString(7)
                If Not myReader.IsDBNull(8) Then lEmployeeAbsence.AppointmentID = myReader.GetInt32(8)
                If Not myReader.IsDBNull(9) Then lEmployeeAbsence.TypeDesc = myReader.GetString(9)
                EmployeeAbsences.Add(lEmployeeAbsence)
            End While
            myReader.Close()
        Catch ex As Exception
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lSqlCommand.Dispose()
            lSqlCommand = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Returns the absence requests for ID as a DataTable whose columns are whatever the procedure
    ''' selects. The three flags are passed through unchanged as bit parameters, and the procedure
    ''' decides how they combine.
    ''' </summary>
    Public Function GetAbsenceRequests(pIncludeAll As Boolean, pIncludePending As Boolean, pIncludeChecked As Boolean) As DataTable
        Dim ldt As New DataTable
        Dim lConnection As New SqlConnection(InsightSettings.gConn)
        Dim lSqlCommand As SqlCommand = lConnection.CreateCommand
        lSqlCommand.CommandText = "uspGetAbsenceRequests"
        lSqlCommand.CommandType = CommandType.StoredProcedure
        lSqlCommand.Parameters.Add("@ID", SqlDbType.NVarChar, 10).Value = ID
        lSqlCommand.Parameters.Add("@IncludeAll", SqlDbType.Bit).Value = pIncludeAll
        lSqlCommand.Parameters.Add("@IncludePending", SqlDbType.Bit).Value = pIncludePending
        lSqlCommand.Parameters.Add("@IncludeChecked", SqlDbType.Bit).Value = pIncludeChecked
        Dim lda As New SqlDataAdapter(lSqlCommand)
        Try
            lConnection.Open()
            ' Fill reads every row into ldt. On an error the exception is rethrown and no table is
            ' returned.
            lda.Fill(ldt)
        Catch ex As Exception
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lda.Dispose()
            lda = Nothing
            lSqlCommand.Dispose()
            lSqlCommand = Nothing
        End Try
        ' An empty table, not Nothing, is returned when no rows match.
        Return ldt
    End Function
    ''' <summary>
    ''' Makes sure the folder named after ID exists under one of two roots, and records its full
    ''' path in Dir.
    ''' </summary>
    Public Sub CreateDirectory(pInsightPathCurrent As String, pInsightStaffPathCurrent As String)
        ' Both roots must be non-empty; otherwise the method returns without changes and Dir keeps
        ' its old value.
        If String.IsNullOrEmpty(pInsightPathCurrent) Or String.IsNullOrEmpty(pInsightStaffPathCurrent) Then
            Exit Sub 'we are probably checking a ThirdParty Combo
        End If
        Dim lDir As String
        ' The exact, case-sensitive TypeOfPerson values "Staff" and "Applicant" go under the staff
        ' root. Every other type goes under the general root.
        If TypeOfPerson = "Staff" Or TypeOfPerson = "Applicant" Then
            ' For example, a staff root R and ID 123 give R\Person 123.
            lDir = pInsightStaffPathCurrent & "\Person " & ID
        Else
            lDir = pInsightPathCurrent & "\Person " & ID
        End If
        Dim myDirInfo As New DirectoryInfo(lDir)
        If Not myDirInfo.Exists Then
            ' The folder is created only if it is missing, so repeated calls for the same person
            ' reuse it.
            myDirInfo.Create()
        End If
        ' FullName is the absolute form of lDir, so Dir is absolute even when a root path is
        ' relative.
        Me.Dir = myDirInfo.FullName
    End Sub
    Public Sub Update(pUserId As String, pInsightPathCurrent As String, pInsightStaffPathCurrent As String)

        Dim lConnection As New SqlConnection(InsightSettings.gConn)
        Dim lSqlCommand As SqlCommand = lConnection.CreateCommand
        ' A DateofBirth equal to the default Date is sent as DBNull. Any other value is sent
        ' without its time part.
        If DateofBirth.Date = Nothing Then
            lSqlCommand.Parameters.Add("@DateOfBirth", SqlDbType.DateTime).Value = DBNull.Value
        Else
            lSqlCommand.Parameters.Add("@DateOfBirth", SqlDbType.DateTime).Value = DateofBirth.Date
        End If
        lSqlCommand.Parameters.Add("@AddressLine1", SqlDbType.NVarChar, 30).Value = AddressLine1
        lSqlCommand.Parameters.Add("@AddressLine2", SqlDbType.NVarChar, 30).Value = AddressLine2
        lSqlCommand.Parameters.Add("@AddressLine3", SqlDbType.NVarChar, 30).Value = AddressLine3
        lSqlCommand.Parameters.Add("@AddressLine4", SqlDbType.NVarChar, 30).Value = AddressLine4
        lSqlCommand.Parameters.Add("@AddressLine5", SqlDbType.NVarChar, 30).Value = AddressLine5
        lSqlCommand.Parameters.Add("@EmailAddress", SqlDbType.NVarChar, 250).Value = EmailAddress
        lSqlCommand.Parameters.Add("@Fax", SqlDbType.NVarChar, 30).Value = Fax
        ' VB's = treats Nothing and "" as equal, so either value sends an empty forename here. Add
        ' sends a single space in the same case.
        If Forename = Nothing Then
            lSqlCommand.Parameters.Add("@Forename", SqlDbType.NVarChar, 25).Value = ""
        Else
            lSqlCommand.Parameters.Add("@Forename", SqlDbType.NVarChar, 25).Value = Forename
        End If
        lSqlCommand.Parameters.Add("@Gender", SqlDbType.NChar, 1).Value = Gender
        lSqlCommand.Parameters.Add("@Suffix", SqlDbType.NVarChar, 20).Value = Suffix
        lSqlCommand.Parameters.Add("@HomePhone", SqlDbType.NVarChar, 30).Value = HomePhone
        lSqlCommand.Parameters.Add("@Middlename", SqlDbType.NVarChar, 25).Value = MiddleName
        lSqlCommand.Parameters.Add("@Mobile", SqlDbType.NVarChar, 30).Value = Mobile
        lSqlCommand.Parameters.Add("@Postcode", SqlDbType.NVarChar, 8).Value = Postcode
        lSqlCommand.Parameters.Add("@Surname", SqlDbType.NVarChar, 25).Value = Surname
        lSqlCommand.Parameters.Add("@WorkExtensionNumber", SqlDbType.NVarChar, 10).Value = WorkExtensionNumber
        lSqlCommand.Parameters.Add("@WorkPhone", SqlDbType.NVarChar, 30).Value = WorkPhone

        ' The Char fields go as NChar(1), so the space that GetDetails uses as a default is stored
        ' as a space, not as NULL.
        lSqlCommand.Parameters.Add("@PreferredContactMethod", SqlDbType.NChar, 1).Value = PreferredContactMethod
        lSqlCommand.Parameters.Add("@PreferredContactTime", SqlDbType.NVarChar, 25).Value = PreferredContactTime
        lSqlCommand.Parameters.Add("@Title", SqlDbType.NVarChar, 10).Value = Title
        lSqlCommand.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = Notes
        lSqlCommand.Parameters.Add("@Dept", SqlDbType.NVarChar, 50).Value = Dept
        lSqlCommand.Parameters.Add("@ID", SqlDbType.NVarChar, 10).Value = ID
        lSqlCommand.Parameters.Add("@TypeOfPerson", SqlDbType.NVarChar, 10).Value = TypeOfPerson
        lSqlCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserId
        lSqlCommand.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = Status
        lSqlCommand.Parameters.Add("@JobTitle", SqlDbType.NVarChar, 50).Value = JobTitle
        lSqlCommand.Parameters.Add("@ID2", SqlDbType.NVarChar, 20).Value = ID2
        lSqlCommand.Parameters.Add("@SubType", SqlDbType.NVarChar, 25).Value = SubType
        lSqlCommand.Parameters.Add("@NINumber", SqlDbType.NChar, 9).Value = NINumber
        lSqlCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = BranchID
        ' PaymentTerms, the Bit fields and BranchID are value types, so they are always sent as
        ' values. 0 or False is never turned into NULL.
        lSqlCommand.Parameters.Add("@PaymentTerms", SqlDbType.Int).Value = PaymentTerms
        lSqlCommand.Parameters.Add("@SalesPerson", SqlDbType.NVarChar, 10).Value = SalesPerson
        lSqlCommand.Parameters.Add("@ISOCountryCode", SqlDbType.NChar, 3).Value = ISOCountryCode
        lSqlCommand.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = ISOCurrencyCode
        lSqlCommand.Parameters.Add("@ISOLanguageCode", SqlDbType.NChar, 3).Value = ISOLanguageCode
        lSqlCommand.Parameters.Add("@TemplateType", SqlDbType.NChar, 1).Value = TemplateType
        lSqlCommand.Parameters.Add("@MultipleJobsPerInvoice", SqlDbType.Bit).Value = MultipleJobsPerInvoice
        lSqlCommand.Parameters.Add("@PaymentTermsRecurrenceInfo", SqlDbType.NVarChar, 2048).Value = PaymentTermsRecurrenceInfo
        ' Built by hand so that precision and scale can be set. A value such as 12.5 is sent as
        ' decimal(4,2).
        Dim lHolidayEntitlementParameter As New SqlParameter
        lHolidayEntitlementParameter.ParameterName = "@HolidayEntitlement"
        lHolidayEntitlementParameter.DbType = DbType.Decimal
        lHolidayEntitlementParameter.Value = HolidayEntitlement
        lHolidayEntitlementParameter.Precision = 4
        lHolidayEntitlementParameter.Scale = 2
        lSqlCommand.Parameters.Add(lHolidayEntitlementParameter)
        lSqlCommand.Parameters.Add("@MaritalStatus", SqlDbType.NChar, 1).Value = MaritalStatus
        ' DateStarted and DateFinished follow the DateofBirth rule, but they are sent with their
        ' time of day.
        If DateStarted.Date = Nothing Then
            lSqlCommand.Parameters.Add("@DateStarted", SqlDbType.DateTime).Value = DBNull.Value
        Else
            lSqlCommand.Parameters.Add("@DateStarted", SqlDbType.DateTime).Value = DateStarted
        End If
        If DateFinished.Date = Nothing Then
            lSqlCommand.Parameters.Add("@DateFinished", SqlDbType.DateTime).Value = DBNull.Value
        Else
            lSqlCommand.Parameters.Add("@DateFinished", SqlDbType.DateTime).Value = DateFinished
        End If
        ' Because of VB string comparison, both Nothing and "" become DBNull for Department and
        ' LineManager. An empty string is never stored for them.
        If Department = Nothing Then
            lSqlCommand.Parameters.Add("@Department", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            lSqlCommand.Parameters.Add("@Department", SqlDbType.NVarChar, 50).Value = Department
        End If
        If LineManager = Nothing Then
            lSqlCommand.Parameters.Add("@LineManager", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            lSqlCommand.Parameters.Add("@LineManager", SqlDbType.NVarChar, 10).Value = LineManager
        End If
        ' A missing password is replaced with a new one (NewPassword). The generated value is kept
        ' in Password so the caller can read it after the save.
        If Password = Nothing Then
            Password = NewPassword()
        End If
        lSqlCommand.Parameters.Add("@Password", SqlDbType.NVarChar, 50).Value = Password
        lSqlCommand.Parameters.Add("@RegistrationNumber", SqlDbType.NVarChar, 50).Value = RegistrationNumber
        lSqlCommand.Parameters.Add("@Apprentice", SqlDbType.Bit).Value = Apprentice
        lSqlCommand.Parameters.Add("@AllowProductRequests", SqlDbType.Bit).Value = AllowProductRequests
        lSqlCommand.Parameters.Add("@EthnicOrigin", SqlDbType.NVarChar, 10).Value = EthnicOrigin
        lSqlCommand.Parameters.Add("@CriminalConviction", SqlDbType.Bit).Value = CriminalConviction
        lSqlCommand.Parameters.Add("@CriminalConvictionDetails", SqlDbType.NVarChar, 2048).Value = CriminalConvictionDetails
        lSqlCommand.Parameters.Add("@ReasonForLeaving", SqlDbType.NVarChar, 100).Value = ReasonForLeaving
        lSqlCommand.Parameters.Add("@ReEmploy", SqlDbType.Bit).Value = ReEmploy
        lSqlCommand.Parameters.Add("@Nationality", SqlDbType.NVarChar, 10).Value = Nationality
        ' The command text is set only after all the parameters, so the procedure's parameter
        ' names must match every name added above.
        lSqlCommand.CommandText = "uspUpdateThirdParty"
        lSqlCommand.CommandType = CommandType.StoredProcedure
        Try
            lConnection.Open()
            ' ExecuteNonQuery returns the number of rows affected, or -1 when the procedure turns
            ' row counts off, and either value below 1 shows the message.
            Dim lResult As Integer = lSqlCommand.ExecuteNonQuery()
            If lResult < 1 Then
                ' Showing the message does not throw, so the caller continues and the folder step
                ' below still runs.
                XtraMessageBox.Show("Routine:ThirdParty Record Not Updated - Response Code " & lResult.ToString)
            End If
        Catch ex As Exception
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lSqlCommand.Dispose()
            lSqlCommand = Nothing
        End Try
        'Check that document directory exists
        If TypeOfPerson <> "Applicant" Then
            ' Applicants are skipped here, though Add and GetDetails still create their folder.
            CreateDirectory(pInsightPathCurrent, pInsightStaffPathCurrent)
        End If
    End Sub
    ''' <summary>
    ''' A portal password for Add and Update: 16 upper-case hex characters (8 bytes) from a
    ''' cryptographic random source.
    ''' </summary>
    Private Shared Function NewPassword() As String
        ' An 8-byte buffer, since VB array bounds are inclusive: indexes 0 to 7.
        Dim lRandomBytes(7) As Byte
        Using lRandom As System.Security.Cryptography.RandomNumberGenerator = System.Security.Cryptography.RandomNumberGenerator.Create()
            lRandom.GetBytes(lRandomBytes)
        End Using
        ' BitConverter writes two hex digits per byte joined by dashes, 23 characters for 8 bytes.
        ' Removing the 7 dashes leaves 16.
        Return BitConverter.ToString(lRandomBytes).Replace("-", "")
    End Function
    ''' <summary>
    ''' Inserts this record as a new person. ID is replaced first with a value from GetNewId, and
    ''' that ID stays in the structure even if the insert then fails.
    ''' </summary>
    Public Sub Add(pUserId As String, pInsightPathCurrent As String, pInsightStaffPathCurrent As String)
        ' GetNewId sends Surname and AddressLine1, so those two fields should be set before Add is
        ' called.
        ID = GetNewId()
        Dim lConnection As New SqlConnection(InsightSettings.gConn)
        Dim lSqlCommand As SqlCommand = lConnection.CreateCommand
        If DateofBirth.Date = Nothing Then
            lSqlCommand.Parameters.Add("@DateOfBirth", SqlDbType.DateTime).Value = DBNull.Value
        Else
            lSqlCommand.Parameters.Add("@DateOfBirth", SqlDbType.DateTime).Value = DateofBirth.Date
        End If
        lSqlCommand.Parameters.Add("@AddressLine1", SqlDbType.NVarChar, 30).Value = AddressLine1
        lSqlCommand.Parameters.Add("@AddressLine2", SqlDbType.NVarChar, 30).Value = AddressLine2
        lSqlCommand.Parameters.Add("@AddressLine3", SqlDbType.NVarChar, 30).Value = AddressLine3
        lSqlCommand.Parameters.Add("@AddressLine4", SqlDbType.NVarChar, 30).Value = AddressLine4
        lSqlCommand.Parameters.Add("@AddressLine5", SqlDbType.NVarChar, 30).Value = AddressLine5
        lSqlCommand.Parameters.Add("@EmailAddress", SqlDbType.NVarChar, 250).Value = EmailAddress
        lSqlCommand.Parameters.Add("@Fax", SqlDbType.NVarChar, 30).Value = Fax
        ' A missing forename is sent as a single space here, but as an empty string in Update.
        If Forename = Nothing Then
            lSqlCommand.Parameters.Add("@Forename", SqlDbType.NVarChar, 25).Value = " "
        Else
            lSqlCommand.Parameters.Add("@Forename", SqlDbType.NVarChar, 25).Value = Forename
        End If
        lSqlCommand.Parameters.Add("@Gender", SqlDbType.NChar, 1).Value = Gender
        lSqlCommand.Parameters.Add("@Suffix", SqlDbType.NVarChar, 20).Value = Suffix
        lSqlCommand.Parameters.Add("@HomePhone", SqlDbType.NVarChar, 30).Value = HomePhone
        lSqlCommand.Parameters.Add("@Middlename", SqlDbType.NVarChar, 25).Value = MiddleName
        lSqlCommand.Parameters.Add("@Mobile", SqlDbType.NVarChar, 30).Value = Mobile
        lSqlCommand.Parameters.Add("@Postcode", SqlDbType.NVarChar, 8).Value = Postcode
        lSqlCommand.Parameters.Add("@Surname", SqlDbType.NVarChar, 25).Value = Surname
        lSqlCommand.Parameters.Add("@WorkExtensionNumber", SqlDbType.NVarChar, 10).Value = WorkExtensionNumber
        lSqlCommand.Parameters.Add("@WorkPhone", SqlDbType.NVarChar, 30).Value = WorkPhone
        lSqlCommand.Parameters.Add("@PreferredContactMethod", SqlDbType.NChar, 1).Value = PreferredContactMethod
        lSqlCommand.Parameters.Add("@PreferredContactTime", SqlDbType.NVarChar, 25).Value = PreferredContactTime
        lSqlCommand.Parameters.Add("@Title", SqlDbType.NVarChar, 10).Value = Title
        lSqlCommand.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = Notes
        lSqlCommand.Parameters.Add("@Dept", SqlDbType.NVarChar, 50).Value = Dept
        lSqlCommand.Parameters.Add("@ID", SqlDbType.NVarChar, 10).Value = ID
        lSqlCommand.Parameters.Add("@TypeOfPerson", SqlDbType.NVarChar, 10).Value = TypeOfPerson
        lSqlCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserId
        lSqlCommand.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = Status
        lSqlCommand.Parameters.Add("@JobTitle", SqlDbType.NVarChar, 50).Value = JobTitle
        lSqlCommand.Parameters.Add("@ID2", SqlDbType.NVarChar, 20).Value = ID2
        lSqlCommand.Parameters.Add("@SubType", SqlDbType.NVarChar, 25).Value = SubType
        lSqlCommand.Parameters.Add("@NINumber", SqlDbType.NChar, 9).Value = NINumber
        lSqlCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = BranchID
        lSqlCommand.Parameters.Add("@PaymentTerms", SqlDbType.Int).Value = PaymentTerms
        lSqlCommand.Parameters.Add("@SalesPerson", SqlDbType.NVarChar, 10).Value = SalesPerson
        lSqlCommand.Parameters.Add("@ISOCountryCode", SqlDbType.NChar, 3).Value = ISOCountryCode
        lSqlCommand.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = ISOCurrencyCode
        lSqlCommand.Parameters.Add("@ISOLanguageCode", SqlDbType.NChar, 3).Value = ISOLanguageCode
        lSqlCommand.Parameters.Add("@MultipleJobsPerInvoice", SqlDbType.Bit).Value = MultipleJobsPerInvoice
        lSqlCommand.Parameters.Add("@TemplateType", SqlDbType.NChar, 1).Value = TemplateType
        lSqlCommand.Parameters.Add("@PaymentTermsRecurrenceInfo", SqlDbType.NVarChar, 2048).Value = PaymentTermsRecurrenceInfo
        Dim lHolidayEntitlementParameter As New SqlParameter
        lHolidayEntitlementParameter.ParameterName = "@HolidayEntitlement"
        lHolidayEntitlementParameter.DbType = DbType.Decimal
        lHolidayEntitlementParameter.Value = HolidayEntitlement
        lHolidayEntitlementParameter.Precision = 4
        lHolidayEntitlementParameter.Scale = 2
        lSqlCommand.Parameters.Add(lHolidayEntitlementParameter)

        lSqlCommand.Parameters.Add("@MaritalStatus", SqlDbType.NChar, 1).Value = MaritalStatus
        If DateStarted.Date = Nothing Then
            lSqlCommand.Parameters.Add("@DateStarted", SqlDbType.DateTime).Value = DBNull.Value
        Else
            lSqlCommand.Parameters.Add("@DateStarted", SqlDbType.DateTime).Value = DateStarted
        End If
        If DateFinished.Date = Nothing Then
            lSqlCommand.Parameters.Add("@DateFinished", SqlDbType.DateTime).Value = DBNull.Value
        Else
            lSqlCommand.Parameters.Add("@DateFinished", SqlDbType.DateTime).Value = DateFinished
        End If
        If Department = Nothing Then
            lSqlCommand.Parameters.Add("@Department", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            lSqlCommand.Parameters.Add("@Department", SqlDbType.NVarChar, 50).Value = Department
        End If
        If LineManager = Nothing Then
            lSqlCommand.Parameters.Add("@LineManager", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            lSqlCommand.Parameters.Add("@LineManager", SqlDbType.NVarChar, 10).Value = LineManager
        End If
        ' Same rule as in Update: an empty password is replaced by a generated one, and the caller
        ' can read it from Password after the call.
        If Password = Nothing Then
            Password = NewPassword()
        End If
        lSqlCommand.Parameters.Add("@Password", SqlDbType.NVarChar, 50).Value = Password
        lSqlCommand.Parameters.Add("@RegistrationNumber", SqlDbType.NVarChar, 50).Value = RegistrationNumber
        lSqlCommand.Parameters.Add("@Apprentice", SqlDbType.Bit).Value = Apprentice
        lSqlCommand.Parameters.Add("@AllowProductRequests", SqlDbType.Bit).Value = AllowProductRequests
        lSqlCommand.Parameters.Add("@EthnicOrigin", SqlDbType.NVarChar, 10).Value = EthnicOrigin
        lSqlCommand.Parameters.Add("@CriminalConviction", SqlDbType.Bit).Value = CriminalConviction
        lSqlCommand.Parameters.Add("@CriminalConvictionDetails", SqlDbType.NVarChar, 2048).Value = CriminalConvictionDetails
        lSqlCommand.Parameters.Add("@ReasonForLeaving", SqlDbType.NVarChar, 100).Value = ReasonForLeaving
        lSqlCommand.Parameters.Add("@ReEmploy", SqlDbType.Bit).Value = ReEmploy
        lSqlCommand.Parameters.Add("@Nationality", SqlDbType.NVarChar, 10).Value = Nationality
        ' This uses the same parameter set as Update, sent to the insert procedure.
        lSqlCommand.CommandText = "uspInsertThirdParty"
        lSqlCommand.CommandType = CommandType.StoredProcedure
        Try
            lConnection.Open()
            Dim lResult As Integer = lSqlCommand.ExecuteNonQuery()
            ' A result below 1 shows a message and does not throw, so the folder is still created
            ' for the new ID.
            If lResult < 1 Then
                MsgBox("Record Not Updated - Response Code " & lResult.ToString)
            End If
        Catch ex As Exception
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lSqlCommand.Dispose()
            lSqlCommand = Nothing
        End Try
        'Check that document directory exists
        CreateDirectory(pInsightPathCurrent, pInsightStaffPathCurrent)
    End Sub
    ''' <summary>
    ''' Deletes the row for ID. It returns True when at least one row was affected and False when
    ''' none were. It also returns False after showing the linked-records message, because the Catch
    ''' path does not set a return value and a Boolean function then returns False.
    ''' </summary>
    Public Function Delete(PUserID As String) As Boolean
        Dim lConnection As New SqlConnection(InsightSettings.gConn)
        Dim lSqlCommand As SqlCommand = lConnection.CreateCommand
        lSqlCommand.Parameters.Add("@ID", SqlDbType.NVarChar, 10).Value = ID
        lSqlCommand.CommandText = "uspDeleteThirdParty"
        lSqlCommand.CommandType = CommandType.StoredProcedure
        Try
            lConnection.Open()
            Dim lResult As Integer = lSqlCommand.ExecuteNonQuery()
            ' A result of -1 from a procedure that turns row counts off is also reported as False.
            If lResult < 1 Then
                Return False
            Else
                Return True
            End If
        Catch ex As SqlException
            ' This relies on the English wording of the SQL Server reference-constraint error. Any
            ' other SqlException, or the same error in another language, is thrown to the
            ' caller.
            If ex.Message.Contains("The DELETE statement conflicted with the REFERENCE constraint ") Then
                ' "constraint " is 11 characters, so adding 12 also skips the opening quote that
                ' SQL Server puts before the constraint name.
                Dim lStartPos As Integer = ex.Message.IndexOf("constraint ") + 12
                ' The end position is the period after the closing quote, and one character less
                ' drops that quote. For example, a quoted name of four letters gives lLength 4.
                Dim lLength As Integer = ex.Message.IndexOf(". The conflict occurred in") - 1 - lStartPos
                ' A missing "constraint " would give -1 + 12 = 11. Only a real match gives more
                ' than 11, and only then is the name cut out.
                If lStartPos > 11 Then
                    XtraMessageBox.Show("Unable to delete as there are other linked records to this " & Me.TypeOfPerson & Environment.NewLine &
                "Linked Ref: " & ex.Message.Substring(lStartPos, lLength),
                 "Unable To Delete", MessageBoxButtons.OK, MessageBoxIcon.Information)

                Else
                    ' The fallback message, without a constraint name.
                    XtraMessageBox.Show("Unable to delete as there are other linked records to this " & Me.TypeOfPerson,
                 "Unable To Delete", MessageBoxButtons.OK, MessageBoxIcon.Information)

                End If
            Else
                ' Any other SqlException goes back to the caller unchanged.
                Throw
            End If
        Catch ex As Exception
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lSqlCommand.Dispose()
            lSqlCommand = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Asks the database to copy this record under a new ID with the given TypeOfPerson, and
    ''' returns the new ID. This instance keeps its own ID and fields.
    ''' </summary>
    Public Function CopyAs(pNewTypeOfPerson As String, PUserID As String) As String
        Dim lNewThirdPartyID As String
        ' The new ID is taken before the copy, from this record's Surname and AddressLine1.
        lNewThirdPartyID = GetNewId()
        Dim lConnection As New SqlConnection(InsightSettings.gConn)
        Dim lSqlCommand As SqlCommand = lConnection.CreateCommand
        lSqlCommand.Parameters.Add("@OriginalThirdPartyID", SqlDbType.NVarChar, 10).Value = ID
        lSqlCommand.Parameters.Add("@NewThirdPartyID", SqlDbType.NVarChar, 10).Value = lNewThirdPartyID
        lSqlCommand.Parameters.Add("@NewTypeOfPerson", SqlDbType.NVarChar, 10).Value = pNewTypeOfPerson
        lSqlCommand.CommandText = "uspCopyThirdPartyAs"
        lSqlCommand.CommandType = CommandType.StoredProcedure
        Try
            lConnection.Open()
            ' The affected-row count is ignored; only an exception signals failure.
            lSqlCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lSqlCommand.Dispose()
            lSqlCommand = Nothing
        End Try
        ' Returned even if the copy procedure changed no rows.
        Return lNewThirdPartyID
    End Function
    ''' <summary>
    ''' Asks the database for a new person ID based on Surname and AddressLine1. It returns "" only
    ''' if the call fails before the assignment, and in that case the exception is rethrown anyway.
    ''' </summary>
    Public Function GetNewId() As String
        GetNewId = ""
        Dim lConnection As New SqlConnection(InsightSettings.gConn)
        Dim lSqlCommand As SqlCommand = lConnection.CreateCommand
        ' The identifiers are the only inputs. How they shape the new ID is left to the database
        ' routine.
        lSqlCommand.Parameters.Add("@Surname", SqlDbType.NVarChar, 25).Value = Surname
        lSqlCommand.Parameters.Add("@AddressLine1", SqlDbType.NVarChar, 25).Value = AddressLine1
        ' The ID comes back through a ReturnValue-direction parameter, not through a result set or
        ' an output parameter.
        Dim lNewIdParam As SqlParameter = lSqlCommand.Parameters.Add("@NewID", SqlDbType.VarChar, 10)
        lNewIdParam.Direction = ParameterDirection.ReturnValue

        lSqlCommand.CommandText = "dbo.GetNewPersonID"
        lSqlCommand.CommandType = CommandType.StoredProcedure

        Try
            lConnection.Open()
            lSqlCommand.ExecuteNonQuery()
            ' The returned value is read only after ExecuteNonQuery has finished.
            GetNewId = CStr(lNewIdParam.Value)
        Catch ex As Exception
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lSqlCommand.Dispose()
            lSqlCommand = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds a note to the stored record for ID through the procedure. The Notes field of this
    ''' structure is not updated, so it is current only after a reload.
    ''' </summary>
    Public Sub AppendThirdPartyNotes(pNewNote As String)
        Dim lConnection As New SqlConnection(InsightSettings.gConn)
        Dim lSqlCommand As SqlCommand = lConnection.CreateCommand
        lSqlCommand.Parameters.Add("@ID", SqlDbType.NVarChar, 10).Value = ID
        ' The note parameter is typed for 255 characters, while the Notes field is sent with a
        ' length of 2048 in Add and Update.
        lSqlCommand.Parameters.Add("@NewNote", SqlDbType.NVarChar, 255).Value = pNewNote
        lSqlCommand.CommandText = "uspAppendThirdPartyNotes"
        lSqlCommand.CommandType = CommandType.StoredProcedure
        Try
            lConnection.Open()
            lSqlCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lSqlCommand.Dispose()
            lSqlCommand = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Forename and Surname joined by one space. Either part may be missing: forename F and surname
    ''' S give "F S", surname alone gives "S", and neither gives "".
    ''' </summary>
    Public Function Name() As String
        Name = ""
        If Not String.IsNullOrEmpty(Forename) Then
            Name = Forename
        End If
        If Not String.IsNullOrEmpty(Surname) Then
            ' The space is added only if a forename is already present, so the result has no
            ' leading space.
            If Not Name = "" Then
                Name = Name + " "
            End If
            Name = Name + Surname
        End If
    End Function
    ''' <summary>
    ''' Title, Forename and Surname in that order, one space between the parts that are present.
    ''' Title T and surname S with no forename give "T S".
    ''' </summary>
    Public Function FormalName() As String
        FormalName = ""
        If Not String.IsNullOrEmpty(Title) Then
            FormalName = FormalName + Title
        End If
        If Not String.IsNullOrEmpty(Forename) Then
            If Not FormalName = "" Then
                FormalName = FormalName + " "
            End If
            FormalName = FormalName + Forename
        End If
        If Not String.IsNullOrEmpty(Surname) Then
            If Not FormalName = "" Then
                FormalName = FormalName + " "
            End If
            FormalName = FormalName + Surname
        End If
    End Function
    ''' <summary>
    ''' Surname first, then ", " and Forename, then a space and Title. Surname S, forename F and
    ''' title T give "S, F T", and forename with title only give "F T".
    ''' </summary>
    Public Function LegalName() As String
        LegalName = ""
        If Not String.IsNullOrEmpty(Surname) Then
            LegalName = LegalName + Surname
        End If
        If Not String.IsNullOrEmpty(Forename) Then
            If Not LegalName = "" Then
                LegalName = LegalName + ", "
            End If
            LegalName = LegalName + Forename
        End If
        If Not String.IsNullOrEmpty(Title) Then
            If Not LegalName = "" Then
                LegalName = LegalName + " "
            End If
            LegalName = LegalName + Title
        End If
    End Function
    ''' <summary>
    ''' One line of text with the address parts joined by ", ". Null and empty lines are skipped, so
    ''' lines A, (empty), C with postcode P give "A, C, P".
    ''' </summary>
    Public Function AddressCSV() As String
        AddressCSV = ""
        If Not String.IsNullOrEmpty(AddressLine1) Then
            ' Each address line is trimmed, but a line of only spaces still counts as present: it
            ' trims to "" and still adds a separator. The postcode is not trimmed.
            AddressCSV = AddressCSV + AddressLine1.Trim
        End If
        If Not String.IsNullOrEmpty(AddressLine2) Then
            AddressCSV = AddressCSV + If(AddressCSV = "", "", ", ") + AddressLine2.Trim
        End If
        If Not String.IsNullOrEmpty(AddressLine3) Then
            AddressCSV = AddressCSV + If(AddressCSV = "", "", ", ") + AddressLine3.Trim
        End If
        If Not String.IsNullOrEmpty(AddressLine4) Then
            AddressCSV = AddressCSV + If(AddressCSV = "", "", ", ") + AddressLine4.Trim
        End If
        If Not String.IsNullOrEmpty(AddressLine5) Then
            AddressCSV = AddressCSV + If(AddressCSV = "", "", ", ") + AddressLine5.Trim
        End If
        If Not String.IsNullOrEmpty(Postcode) Then
            AddressCSV = AddressCSV + If(AddressCSV = "", "", ", ") + Postcode
        End If

    End Function
    Public Function AddressLines() As String
        AddressLines = ""
        ' AddressLine1 is added without a check. If it is empty the result stays "", and the next
        ' part present starts the text without a leading line break.
        AddressLines = AddressLines + AddressLine1
        If Not String.IsNullOrEmpty(AddressLine2) Then
            AddressLines = AddressLines + If(AddressLines = "", "", Environment.NewLine) + AddressLine2
        End If
        If Not String.IsNullOrEmpty(AddressLine3) Then
            AddressLines = AddressLines + If(AddressLines = "", "", Environment.NewLine) + AddressLine3
        End If
        If Not String.IsNullOrEmpty(AddressLine4) Then
            AddressLines = AddressLines + If(AddressLines = "", "", Environment.NewLine) + AddressLine4
        End If
        If Not String.IsNullOrEmpty(AddressLine5) Then
            AddressLines = AddressLines + If(AddressLines = "", "", Environment.NewLine) + AddressLine5
        End If
        If Not String.IsNullOrEmpty(Postcode) Then
            AddressLines = AddressLines + If(AddressLines = "", "", Environment.NewLine) + Postcode
        End If
    End Function
    ''' <summary>
    ''' Has the database reset the portal password for ID and TypeOfPerson, and stores the new value
    ''' in Password. Unlike most methods here, it reports errors through the shared handler and
    ''' returns False instead of throwing.
    ''' </summary>
    Public Function ResetPassword() As Boolean
        Dim lConnection As New SqlClient.SqlConnection(InsightSettings.gConn)
        Dim lSqlCommand As SqlCommand = lConnection.CreateCommand
        lSqlCommand.Parameters.Add("@ID", SqlDbType.NVarChar, 10).Value = ID
        lSqlCommand.Parameters.Add("@TypeOfPerson", SqlDbType.NVarChar, 10).Value = TypeOfPerson
        ' ReturnCode and EmailAddress are declared as outputs so the procedure signature matches.
        ' Only @Password is read back.
        lSqlCommand.Parameters.Add("@ReturnCode", SqlDbType.Int).Direction = ParameterDirection.Output
        lSqlCommand.Parameters.Add("@Password", SqlDbType.NVarChar, 50).Direction = ParameterDirection.Output
        lSqlCommand.Parameters.Add("@EmailAddress", SqlDbType.NVarChar, 255).Direction = ParameterDirection.Output
        lSqlCommand.CommandText = "uspResetPortalUserPassword"
        lSqlCommand.CommandType = CommandType.StoredProcedure
        Try
            lConnection.Open()
            lSqlCommand.ExecuteNonQuery()
            ' If the procedure leaves @Password null, CStr throws, and the Catch below turns that
            ' into a False result.
            Password = CStr(lSqlCommand.Parameters("@Password").Value)

            Return True
        Catch ex As Exception
            ' Passes the exception, the current user and the application and mail settings to the
            ' shared handler, then lets the method return False.
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", InsightSettings.gDebug, True, InsightSettings.gUser.ID,
                       InsightSettings.gAppName, InsightSettings.gAppVersionMajor & "." & InsightSettings.gAppVersionMinor,
                       InsightSettings.gCompanyName, Nothing, InsightSettings.gSMTPServer, InsightSettings.gSMTPServerPort, InsightSettings.gSMTPServerUseSSL, InsightSettings.gEmailUserName, InsightSettings.gEmailPassword)
            Return False
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lSqlCommand.Dispose()
            lSqlCommand = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Deactivates the employee's device and returns its GUID as a string. It returns "" on any
    ''' error, and also when the procedure gives no device, because DBNull turns into an empty
    ''' string through ToString.
    ''' </summary>
    Public Function DeactivateDevice(pUserID As String) As String
        Dim lDeviceID As String = ""
        Dim lProcResonse As Integer
        Dim lConnection As New SqlClient.SqlConnection(InsightSettings.gConn)
        Dim lSqlCommand As SqlCommand = lConnection.CreateCommand
        lSqlCommand.Parameters.Add("@EmployeeID", SqlDbType.NVarChar, 10).Value = ID
        lSqlCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        lSqlCommand.Parameters.Add("@ReturnCode", SqlDbType.Int).Direction = ParameterDirection.Output
        lSqlCommand.Parameters.Add("@DeviceID", SqlDbType.UniqueIdentifier).Direction = ParameterDirection.Output
        lSqlCommand.CommandText = "uspDeactivateDevice"
        lSqlCommand.CommandType = CommandType.StoredProcedure
        Try
            lConnection.Open()
            lSqlCommand.ExecuteNonQuery()
            ' The return code is read into a local variable but does not affect the result.
            lProcResonse = CInt(lSqlCommand.Parameters("@ReturnCode").Value)
            ' The uniqueidentifier output is returned in the standard GUID string form.
            lDeviceID = lSqlCommand.Parameters("@DeviceID").Value.ToString

        Catch ex As Exception
            ' Errors go to the shared handler, as in ResetPassword, and the method returns ""
            ' instead of throwing.
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", InsightSettings.gDebug, True, InsightSettings.gUser.ID,
                       InsightSettings.gAppName, InsightSettings.gAppVersionMajor & "." & InsightSettings.gAppVersionMinor,
                       InsightSettings.gCompanyName, Nothing, InsightSettings.gSMTPServer, InsightSettings.gSMTPServerPort, InsightSettings.gSMTPServerUseSSL, InsightSettings.gEmailUserName, InsightSettings.gEmailPassword)
            Return ""
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lSqlCommand.Dispose()
            lSqlCommand = Nothing
        End Try
        Return lDeviceID
    End Function
    ''' <summary>
    ''' Builds a short description of the employee's registered device from column 1, the GUID, and
    ''' column 2, the activation time. It returns "" when there is no row.
    ''' </summary>
    Public Function GetDeviceInfo() As String
        Dim lDeviceInfo As String = ""
        Dim lConnection As New SqlConnection(InsightSettings.gConn)
        Dim lSqlCommand As SqlCommand = lConnection.CreateCommand
        lSqlCommand.CommandText = "uspGetEmployeeDevice"
        lSqlCommand.CommandType = CommandType.StoredProcedure
        lSqlCommand.Parameters.Add("@EmployeeID", SqlDbType.NVarChar, 10).Value = ID
        Try
            lConnection.Open()
            Dim myReader As SqlDataReader = lSqlCommand.ExecuteReader()
            While myReader.Read()
                ' This assignment starts the text over, so if several rows come back the last row
                ' with a GUID wins. Column 0 is not used.
                If Not myReader.IsDBNull(1) Then lDeviceInfo = "ID: " & myReader.GetGuid(1).ToString
                ' The activation time is formatted as day-month-two-digit year and 24-hour time.
                ' If the GUID is null, the text starts with " activated on" alone.
                If Not myReader.IsDBNull(2) Then lDeviceInfo = lDeviceInfo & " activated on " & myReader.GetDateTime(2).ToString("dd-MM-yy HH:mm")
                'one record only
            End While
            myReader.Close()
        Catch ex As Exception
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lSqlCommand.Dispose()
            lSqlCommand = Nothing
        End Try
        ' Returned after the reader and connection are closed. Errors are rethrown rather than
        ' turned into "".
        Return lDeviceInfo
    End Function
End Structure
