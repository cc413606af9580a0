''' <summary>
''' Holds a person record that can be loaded by ID or ID2 through the uspGetExistingPeople stored
''' procedure and then formatted for display. GetDetails chooses one key, copies each non-null
''' column of the returned rows into the auto-implemented properties, and reports whether any row
''' came back. The name and address functions only read those properties and never touch the
''' database. Contact rows built by BasicOrgDetails.GetDetails fill only some properties, so the
''' formatting functions see the rest as Nothing on such objects.
''' </summary>
Public Class BasicPersonDetails
    Public Property Entity As String
    Public Property ID As String
    Public Property ID2 As String
    Public Property Surname As String

    Public Property MIddleName As String
    Public Property Forename As String
    Public Property Title As String
    Public Property Gender As Char
    Public Property Suffix As String
    ''' <summary>
    ''' Date is a value type, so when no birth date is loaded this holds Date.MinValue rather than
    ''' Nothing.
    ''' </summary>
    Public Property DateOfBirth As Date
    Public Property AddressLine1 As String
    Public Property AddressLine2 As String
    Public Property AddressLine3 As String
    Public Property AddressLine4 As String
    Public Property AddressLine5 As String
    Public Property Postcode As String
    Public Property HomePhone As String
    Public Property WorkPhone As String
    Public Property Mobile As String
    Public Property Fax As String


    Public Property EmailAddress As String

    Public Property ISOCurrencyCode As String

    Public Property ISOLanguageCode As String

    Public Property TemplateType As Char
    Public Property Status As String

    ''' <summary>
    ''' Returns True when the procedure returned at least one row, and False when no key was set or
    ''' nothing matched; database errors are rethrown to the caller.
    ''' </summary>
    Public Function GetDetails() As Boolean
        'Does an insight person exist?
        'We will get all details were we have the ID or the ID2

        'This is not foolproof yet - if we use a Patient ID (most likely with the UI)
        'this will bring back a patient - but their payer details will not be here.

        Dim fOK As Boolean = False

        ' With VB string equality, Nothing and an empty string both count as unset, so the query
        ' is skipped only when both keys are empty.
        If Me.ID = Nothing And Me.ID2 = Nothing Then
            Return fOK
        End If

        Dim conn As New SqlClient.SqlConnection(InsightSettings.gConn)
        Dim comm As SqlClient.SqlCommand = conn.CreateCommand
        ' ID2 takes priority: when it has any non-blank text, it is the only key sent and ID goes
        ' as NULL; otherwise ID is sent and ID2 goes as NULL.
        If String.IsNullOrWhiteSpace(Me.ID2) Then
            comm.Parameters.Add("@ID", SqlDbType.NVarChar, 10).Value = Me.ID
            comm.Parameters.Add("@ID2", SqlDbType.NVarChar, 20).Value = DBNull.Value
        Else
            comm.Parameters.Add("@ID", SqlDbType.NVarChar, 10).Value = DBNull.Value
            comm.Parameters.Add("@ID2", SqlDbType.NVarChar, 20).Value = Me.ID2
        End If
        ' The name and type filters are always sent as NULL and Status always as "All"; only the
        ' key varies between calls.
        comm.Parameters.Add("@Surname", SqlDbType.NVarChar, 25).Value = DBNull.Value
        comm.Parameters.Add("@Forename", SqlDbType.NVarChar, 25).Value = DBNull.Value
        comm.Parameters.Add("@TypeOfPerson", SqlDbType.NVarChar, 10).Value = DBNull.Value
        comm.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = "All"

        comm.CommandType = CommandType.StoredProcedure
        comm.CommandText = "uspGetExistingPeople"

        Try
            conn.Open()
            ' Now we just wish to add in the values
            Dim read As SqlClient.SqlDataReader
            read = comm.ExecuteReader()

            ' fOK turns True on the first row; every row overwrites the properties for its
            ' non-null columns, so with several matches the last row's values win and nulls keep
            ' earlier values.
            Do While read.Read
                fOK = True
                If Not read.IsDBNull(0) Then Entity = read.GetString(0)
                ' A lookup by ID2 fills in ID from column 1, while ID2 itself is never updated.
                If Not read.IsDBNull(1) Then Me.ID = read.GetString(1)
                ' Here title comes before forename and surname (columns 2, 3 and 4), unlike the
                ' contact rows read in BasicOrgDetails.GetDetails.
                If Not read.IsDBNull(2) Then Me.Title = read.GetString(2)
                If Not read.IsDBNull(3) Then Me.Forename = read.GetString(3)
                If Not read.IsDBNull(4) Then Me.Surname = read.GetString(4)
                If Not read.IsDBNull(5) Then Me.Suffix = read.GetString(5)
                If Not read.IsDBNull(6) Then Me.DateOfBirth = read.GetDateTime(6)
                If Not read.IsDBNull(7) Then Me.AddressLine1 = read.GetString(7)
                If Not read.IsDBNull(8) Then Me.AddressLine2 = read.GetString(8)
                If Not read.IsDBNull(9) Then Me.AddressLine3 = read.GetString(9)
                If Not read.IsDBNull(10) Then Me.AddressLine4 = read.GetString(10)
                If Not read.IsDBNull(11) Then Me.AddressLine5 = read.GetString(11)
                If Not read.IsDBNull(12) Then Me.Postcode = read.GetString(12)
                If Not read.IsDBNull(13) Then Me.HomePhone = read.GetString(13)
                If Not read.IsDBNull(14) Then Me.WorkPhone = read.GetString(14)
                If Not read.IsDBNull(15) Then Me.Mobile = read.GetString(15)
                If Not read.IsDBNull(16) Then Me.MIddleName = read.GetString(16)
                If Not read.IsDBNull(17) Then Me.EmailAddress = read.GetString(17)
                If Not read.IsDBNull(18) Then Me.Fax = read.GetString(18)

                If Not read.IsDBNull(19) Then Me.ISOCurrencyCode = read.GetString(19)
                If Not read.IsDBNull(20) Then Me.ISOLanguageCode = read.GetString(20)
                If Not read.IsDBNull(21) Then Me.TemplateType = CChar(read.GetString(21))


            Loop

            read.NextResult()

            ' Well and truly finished with you now...
            read.Close()
            read = Nothing


        Catch ex As Exception
            Throw
        Finally
            conn.Close()
            conn.Dispose()
            conn = Nothing
            comm.Dispose()
            comm = Nothing
        End Try


        Return fOK
    End Function

    ''' <summary>
    ''' Joins forename and surname with a space, leaving out either one when it is empty; Forename
    ''' "Ann" with no surname gives "Ann".
    ''' </summary>
    Public Function Name() As String
        Dim fOutput As String = ""

        If Not String.IsNullOrEmpty(Me.Forename) Then fOutput = Me.Forename
        If Not String.IsNullOrEmpty(Me.Surname) Then
            If Not fOutput = "" Then fOutput &= " "
            fOutput &= Me.Surname
        End If

        Return fOutput

    End Function

    ''' <summary>
    ''' Gives title, forename and surname in that order with single spaces; Title "Dr", no forename
    ''' and Surname "Lee" give "Dr Lee".
    ''' </summary>
    Public Function FormalName() As String
        Dim fOutput As String = ""

        If Not String.IsNullOrEmpty(Me.Title) Then fOutput &= Me.Title
        If Not String.IsNullOrEmpty(Me.Forename) Then
            If Not fOutput = "" Then fOutput &= " "
            fOutput &= Me.Forename
        End If
        If Not String.IsNullOrEmpty(Me.Surname) Then
            If Not fOutput = "" Then fOutput &= " "
            fOutput &= Me.Surname
        End If

        Return fOutput
    End Function


    ''' <summary>
    ''' Puts the surname first, then a comma before the forename and a space before the title;
    ''' Surname "Lee", Forename "Ann" and Title "Dr" give "Lee, Ann Dr", and without a forename the
    ''' result is "Lee Dr".
    ''' </summary>
    Public Function LegalName() As String
        Dim fOutput As String = ""

        If Not String.IsNullOrEmpty(Me.Surname) Then fOutput &= Me.Surname
        If Not String.IsNullOrEmpty(Me.Forename) Then
            If Not fOutput = "" Then fOutput &= ", "
            fOutput &= Me.Forename
        End If
        If Not String.IsNullOrEmpty(Me.Title) Then
            If Not fOutput = "" Then fOutput &= " "
            fOutput &= Me.Title
        End If

        Return fOutput
    End Function

    ''' <summary>
    ''' Works like the organisation's AddressCSV: address lines are trimmed and comma-joined, empty
    ''' or Nothing lines are skipped, and the postcode is appended untrimmed.
    ''' </summary>
    Public Function AddressCSV() As String
        Dim mReturn As String = ""

        If AddressLine1 <> Nothing Then mReturn &= AddressLine1.Trim
        If AddressLine2 <> Nothing Then mReturn &= If(mReturn = "", "", ", ") & AddressLine2.Trim
        If AddressLine3 <> Nothing Then mReturn &= If(mReturn = "", "", ", ") & AddressLine3.Trim
        If AddressLine4 <> Nothing Then mReturn &= If(mReturn = "", "", ", ") & AddressLine4.Trim
        If AddressLine5 <> Nothing Then mReturn &= If(mReturn = "", "", ", ") & AddressLine5.Trim
        If Postcode <> Nothing Then mReturn &= If(mReturn = "", "", ", ") & Postcode

        Return mReturn

    End Function
    ''' <summary>
    ''' Builds a newline-separated address block in the same way as the organisation's AddressLines,
    ''' with no trimming and no empty lines.
    ''' </summary>
    Public Function AddressLines() As String
        Dim mReturn As String = ""
        mReturn &= AddressLine1

        If Not String.IsNullOrEmpty(AddressLine2) Then
            mReturn &= If(mReturn = "", "", Environment.NewLine) & AddressLine2
        End If
        If Not String.IsNullOrEmpty(AddressLine3) Then
            mReturn &= If(mReturn = "", "", Environment.NewLine) & AddressLine3
        End If
        If Not String.IsNullOrEmpty(AddressLine4) Then
            mReturn &= If(mReturn = "", "", Environment.NewLine) & AddressLine4
        End If
        If Not String.IsNullOrEmpty(AddressLine5) Then
            mReturn &= If(mReturn = "", "", Environment.NewLine) & AddressLine5
        End If
        ' _Postcode is the hidden field behind the auto-implemented Postcode property, so this
        ' tests the same value that is appended on the next line.
        If Not String.IsNullOrEmpty(Me._Postcode) Then
            mReturn &= If(mReturn = "", "", Environment.NewLine) & Postcode
        End If

        Return mReturn

    End Function

End Class
