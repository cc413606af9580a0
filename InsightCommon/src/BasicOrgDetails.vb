''' <summary>
''' Holds an organisation record and loads it from the database by ID. GetDetails runs the
''' uspGetOrgDetails stored procedure and copies each non-null column of the first result set into
''' the private fields. When asked, it also builds ContactDetails from a second result set of
''' people. Fields that come back null keep whatever value they held before, so preset values
''' survive unless data replaces them. AddressCSV and AddressLines only read the loaded address
''' fields and format them for one-line or multi-line display. ID must be set before GetDetails, as
''' it is the only key sent.
''' </summary>
Public Class BasicOrgDetails
    Dim mEntity As String
    Dim mID As String
    Dim mName As String
    Dim mAddressLine1 As String
    Dim mAddressLine2 As String
    Dim mAddressLine3 As String
    Dim mAddressLine4 As String
    Dim mAddressLine5 As String
    Dim mPostcode As String
    Dim mPhone As String
    Dim mFax As String
    Dim mSource As String
    Dim mVATRegistered As Boolean
    Dim mVATNumber As String
    Dim mISOCurrencyCode As String
    Dim mISOLanguageCode As String
    Dim mOurAccountNo As String
    ''' <summary>
    ''' Single character filled by GetDetails from the first character of result column 16; until
    ''' then it holds Chr(0), the Char default.
    ''' </summary>
    Dim mTemplateType As Char
    Dim mPaymentTerms As Integer
    Dim mPaymentTermsRecurrenceInfo As String
    Dim mStatus As String
    Dim mEmailAddress As String
    Dim mDiscountGroup As String
    Dim mUserField1 As String
    Dim mUserField2 As String
    Dim mUserField3 As String
    Dim mUserField4 As String
    Dim mUserField5 As String
    Dim mTelOptIn As Boolean
    Dim mSMSOptIn As Boolean
    Dim mEmailOptIn As Boolean
    Dim mAlternativeRef As String
    ''' <summary>
    ''' Stays Nothing until it is assigned or until GetDetails runs with pReturnContactDetails True,
    ''' which replaces it with a fresh list; a call with False leaves the old list in place.
    ''' </summary>
    Dim mContactDetails As List(Of BasicPersonDetails)


    Public Property Entity() As String
        Get
            Return mEntity
        End Get
        Set(ByVal value As String)
            mEntity = value
        End Set
    End Property
    Public Property ID() As String
        Get
            Return mID
        End Get
        Set(ByVal value As String)
            mID = value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return mName
        End Get
        Set(ByVal value As String)
            mName = value
        End Set
    End Property
    Public Property AddressLine1() As String
        Get
            Return mAddressLine1
        End Get
        Set(ByVal value As String)
            mAddressLine1 = value
        End Set
    End Property
    Public Property AddressLine2() As String
        Get
            Return mAddressLine2
        End Get
        Set(ByVal value As String)
            mAddressLine2 = value
        End Set
    End Property
    Public Property AddressLine3() As String
        Get
            Return mAddressLine3
        End Get
        Set(ByVal value As String)
            mAddressLine3 = value
        End Set
    End Property
    Public Property AddressLine4() As String
        Get
            Return mAddressLine4
        End Get
        Set(ByVal value As String)
            mAddressLine4 = value
        End Set
    End Property
    Public Property AddressLine5() As String
        Get
            Return mAddressLine5
        End Get
        Set(ByVal value As String)
            mAddressLine5 = value
        End Set
    End Property
    Public Property Postcode() As String
        Get
            Return mPostcode
        End Get
        Set(ByVal value As String)
            mPostcode = value
        End Set
    End Property
    Public Property Phone() As String
        Get
            Return mPhone
        End Get
        Set(ByVal value As String)
            mPhone = value
        End Set
    End Property
    Public Property Fax() As String
        Get
            Return mFax
        End Get
        Set(ByVal value As String)
            mFax = value
        End Set
    End Property
    Public Property Source() As String
        Get
            Return mSource
        End Get
        Set(ByVal value As String)
            mSource = value
        End Set
    End Property
    Public Property VATRegistered() As Boolean
        Get
            Return mVATRegistered
        End Get
        Set(ByVal value As Boolean)
            mVATRegistered = value
        End Set
    End Property
    Public Property VATNumber() As String
        Get
            Return mVATNumber
        End Get
        Set(ByVal value As String)
            mVATNumber = value
        End Set
    End Property
    Public Property ISOCurrencyCode() As String
        Get
            Return mISOCurrencyCode
        End Get
        Set(ByVal value As String)
            mISOCurrencyCode = value
        End Set
    End Property
    Public Property ISOLanguageCode() As String
        Get
            Return mISOLanguageCode
        End Get
        Set(ByVal value As String)
            mISOLanguageCode = value
        End Set
    End Property
    Public Property OurAccountNo() As String
        Get
            Return mOurAccountNo
        End Get
        Set(ByVal value As String)
            mOurAccountNo = value
        End Set
    End Property
    Public Property TemplateType() As Char
        Get
            Return mTemplateType
        End Get
        Set(ByVal value As Char)
            mTemplateType = value
        End Set
    End Property
    Public Property PaymentTerms() As Integer
        Get
            Return mPaymentTerms
        End Get
        Set(ByVal value As Integer)
            mPaymentTerms = value
        End Set
    End Property
    Public Property PaymentTermsRecurrenceInfo() As String
        Get
            Return mPaymentTermsRecurrenceInfo
        End Get
        Set(ByVal value As String)
            mPaymentTermsRecurrenceInfo = value
        End Set
    End Property
    Public Property Status() As String
        Get
            Return mStatus
        End Get
        Set(ByVal value As String)
            mStatus = value
        End Set
    End Property
    ''' <summary>
    ''' Hands out the list itself, not a copy, so items a caller adds or removes change this
    ''' object's contacts directly.
    ''' </summary>
    Public Property ContactDetails() As List(Of BasicPersonDetails)
        Get
            Return mContactDetails
        End Get
        Set(value As List(Of BasicPersonDetails))
            mContactDetails = value
        End Set
    End Property

    Public Property EmailAddress() As String
        Get
            Return mEmailAddress
        End Get
        Set(value As String)
            mEmailAddress = value
        End Set
    End Property
    Public Property DiscountGroup() As String
        Get
            Return mDiscountGroup
        End Get
        Set(value As String)
            mDiscountGroup = value
        End Set
    End Property
    Public Property UserField1() As String
        Get
            Return mUserField1
        End Get
        Set(value As String)
            mUserField1 = value
        End Set
    End Property
    Public Property UserField2() As String
        Get
            Return mUserField2
        End Get
        Set(value As String)
            mUserField2 = value
        End Set
    End Property
    Public Property UserField3() As String
        Get
            Return mUserField3
        End Get
        Set(value As String)
            mUserField3 = value
        End Set
    End Property
    Public Property UserField4() As String
        Get
            Return mUserField4
        End Get
        Set(value As String)
            mUserField4 = value
        End Set
    End Property
    Public Property UserField5() As String
        Get
            Return mUserField5
        End Get
        Set(value As String)
            mUserField5 = value
        End Set
    End Property
    Public Property TelOptIn() As Boolean
        Get
            Return mTelOptIn
        End Get
        Set(value As Boolean)
            mTelOptIn = value
        End Set
    End Property
    Public Property SMSOptIn() As Boolean
        Get
            Return mSMSOptIn
        End Get
        Set(value As Boolean)
            mSMSOptIn = value
        End Set
    End Property
    Public Property EmailOptIn() As Boolean
        Get
            Return mEmailOptIn
        End Get
        Set(value As Boolean)
            mEmailOptIn = value
        End Set
    End Property

    Public Property AlternativeRef() As String
        Get
            Return mAlternativeRef
        End Get
        Set(ByVal value As String)
            mAlternativeRef = value
        End Set
    End Property


    ''' <summary>
    ''' Fills this object from uspGetOrgDetails using the current ID, optionally loading contacts as
    ''' well; the connection and command are released in Finally on every path, and any database
    ''' error is rethrown to the caller.
    ''' </summary>
    Public Sub GetDetails(ByVal pInsightPath As String, ByVal pReturnContactDetails As Boolean)

        ' VB string equality treats Nothing and an empty string as equal, so an empty ID also
        ' returns at once, with no query run and no field changed.
        If Me.ID = Nothing Then Exit Sub

        Dim conn As New SqlClient.SqlConnection(InsightSettings.gConn)
        Dim comm As SqlClient.SqlCommand = conn.CreateCommand

        ' Only the ID and the contact flag are passed in; every other field is filled from what
        ' the procedure returns.
        comm.Parameters.Add("@ID", SqlDbType.NVarChar, 10).Value = Me.mID
        ' The same flag later decides whether the reader moves on to a second result set of
        ' contacts.
        comm.Parameters.Add("@ReturnContactDetails", SqlDbType.Bit).Value = pReturnContactDetails

        comm.CommandText = "uspGetOrgDetails"
        comm.CommandType = CommandType.StoredProcedure

        Try
            conn.Open()
            ' Now we just wish to add in the values
            Dim read As SqlClient.SqlDataReader
            ' Columns are read by position, so the procedure's column order must match the indexes
            ' used below; a column whose type differs from what the Get method expects throws.
            read = comm.ExecuteReader()

            ' Every row overwrites the fields for which it has non-null values, so if the
            ' procedure returns several rows the last row's values win column by column; no row at
            ' all leaves every field as it was.
            Do While read.Read
                ' Each IsDBNull test skips null columns, leaving the field's earlier value, or
                ' Nothing for a String that was never set, rather than an empty string.
                If Not read.IsDBNull(0) Then Me.mEntity = read.GetString(0)
                If Not read.IsDBNull(1) Then Me.mID = read.GetString(1)
                If Not read.IsDBNull(2) Then Me.mName = read.GetString(2)
                If Not read.IsDBNull(3) Then Me.mAddressLine1 = read.GetString(3)
                If Not read.IsDBNull(4) Then Me.mAddressLine2 = read.GetString(4)
                If Not read.IsDBNull(5) Then Me.mAddressLine3 = read.GetString(5)
                If Not read.IsDBNull(6) Then Me.mAddressLine4 = read.GetString(6)
                If Not read.IsDBNull(7) Then Me.mAddressLine5 = read.GetString(7)
                If Not read.IsDBNull(8) Then Me.mPostcode = read.GetString(8)

                ' Phone Number
                If Not read.IsDBNull(9) Then Me.mPhone = read.GetString(9)

                ' Source
                If Not read.IsDBNull(10) Then Me.mSource = read.GetString(10)


                ' VAT Registered
                If Not read.IsDBNull(11) Then Me.mVATRegistered = read.GetBoolean(11)

                ' VAT Registered Number
                If Not read.IsDBNull(12) Then Me.mVATNumber = read.GetString(12)

                ' Currency ID
                If Not read.IsDBNull(13) Then Me.mISOCurrencyCode = read.GetString(13)

                ' Language ID
                If Not read.IsDBNull(14) Then Me.mISOLanguageCode = read.GetString(14)

                ' Our Account No.
                If Not read.IsDBNull(15) Then Me.mOurAccountNo = read.GetString(15)

                ' Template Type
                If Not read.IsDBNull(16) Then Me.mTemplateType = CChar(read.GetString(16))


                ' Payment Terms
                If Not read.IsDBNull(17) Then Me.mPaymentTerms = read.GetInt32(17)

                If Not read.IsDBNull(18) Then Me.mPaymentTermsRecurrenceInfo = read.GetString(18)

                If Not read.IsDBNull(19) Then Me.mStatus = read.GetString(19)

                If Not read.IsDBNull(20) Then Me.mEmailAddress = read.GetString(20)

                If Not read.IsDBNull(21) Then Me.mDiscountGroup = read.GetString(21)

                ' Columns 22 to 27 are read only when the result set has more than 22 columns, so
                ' a narrower result leaves the user fields and AlternativeRef untouched; once the
                ' test passes, all six indexes up to 27 are read, so such a result needs at least
                ' 28 columns.
                If read.FieldCount > 22 Then
                    'User Fields
                    If Not read.IsDBNull(22) Then Me.mUserField1 = read.GetString(22)
                    If Not read.IsDBNull(23) Then Me.mUserField2 = read.GetString(23)
                    If Not read.IsDBNull(24) Then Me.mUserField3 = read.GetString(24)
                    If Not read.IsDBNull(25) Then Me.mUserField4 = read.GetString(25)
                    If Not read.IsDBNull(26) Then Me.mUserField5 = read.GetString(26)

                    If Not read.IsDBNull(27) Then Me.mAlternativeRef = read.GetString(27)
                End If
            Loop

            ' The contact pass runs only after the whole first result set has been read, because a
            ' data reader moves forward only and cannot return to earlier rows.
            If pReturnContactDetails = True Then
                ' A new list is made before reading, so contacts from an earlier call are
                ' discarded rather than appended to, and an empty second set still yields an empty
                ' list, not Nothing.
                Me.ContactDetails = New List(Of BasicPersonDetails)

                ' We want to do the next stored procedure.
                read.NextResult()

                ' Now we want to do the loop
                Do While read.Read
                    ' One BasicPersonDetails is created per row; only identity, name and contact
                    ' columns are mapped, so address, status and currency properties of each
                    ' contact stay unset.
                    Dim fp As New BasicPersonDetails
                    If Not read.IsDBNull(0) Then fp.Entity = read.GetString(0)
                    If Not read.IsDBNull(1) Then fp.ID = read.GetString(1)


                    ' In this result set surname comes before forename (columns 2 and 3), column 4
                    ' is skipped, and title follows at 5; this order differs from the one read by
                    ' BasicPersonDetails.GetDetails.
                    If Not read.IsDBNull(2) Then fp.Surname = read.GetString(2)
                    If Not read.IsDBNull(3) Then fp.Forename = read.GetString(3)
                    If Not read.IsDBNull(5) Then fp.Title = read.GetString(5)
                    If Not read.IsDBNull(6) Then fp.Suffix = read.GetString(6)
                    If Not read.IsDBNull(7) Then fp.WorkPhone = read.GetString(7)
                    If Not read.IsDBNull(8) Then fp.Fax = read.GetString(8)
                    If Not read.IsDBNull(9) Then fp.EmailAddress = read.GetString(9)


                    Me.ContactDetails.Add(fp)
                Loop
            End If

            ' Well and truly finished with you now...
            read.Close()
            read = Nothing


        Catch ex As Exception
            ' Throw without an argument rethrows the same exception with its original stack trace,
            ' and Finally still runs before the error reaches the caller.
            Throw
        Finally
            ' Runs on success and on failure alike, so the connection and command are released
            ' even when opening, executing or reading throws.
            conn.Close()
            conn.Dispose()
            conn = Nothing
            comm.Dispose()
            comm = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Joins the non-empty address lines and the postcode into one comma-separated line, trimming
    ''' each address line but not the postcode. For example, AddressLine1 " 1 High St ",
    ''' AddressLine2 Nothing, AddressLine3 "Leeds" and Postcode "LS1 1AA" give "1 High St, Leeds,
    ''' LS1 1AA".
    ''' </summary>
    Public Function AddressCSV() As String
        Dim mReturn As String = ""

        ' The <> Nothing test is a VB string comparison, so both Nothing and an empty string count
        ' as absent and are skipped.
        If AddressLine1 <> Nothing Then mReturn &= mAddressLine1.Trim
        ' The separator is added only once mReturn has text, so no leading comma appears when
        ' earlier lines are missing.
        If AddressLine2 <> Nothing Then mReturn &= If(mReturn = "", "", ", ") & mAddressLine2.Trim
        If AddressLine3 <> Nothing Then mReturn &= If(mReturn = "", "", ", ") & mAddressLine3.Trim
        If AddressLine4 <> Nothing Then mReturn &= If(mReturn = "", "", ", ") & mAddressLine4.Trim
        If AddressLine5 <> Nothing Then mReturn &= If(mReturn = "", "", ", ") & mAddressLine5.Trim

        If Postcode <> Nothing Then mReturn &= If(mReturn = "", "", ", ") & mPostcode

        Return mReturn

    End Function
    ''' <summary>
    ''' Builds a multi-line block with Environment.NewLine between the non-empty address lines and
    ''' the postcode, without trimming. For example, AddressLine1 Nothing, AddressLine2 "Flat 2" and
    ''' Postcode "LS1 1AA" give "Flat 2" and "LS1 1AA" on two lines.
    ''' </summary>
    Public Function AddressLines() As String
        Dim mReturn As String = ""
        mReturn &= mAddressLine1

        If Not String.IsNullOrEmpty(mAddressLine2) Then
            mReturn &= If(mReturn = "", "", Environment.NewLine) & mAddressLine2
        End If
        If Not String.IsNullOrEmpty(mAddressLine3) Then
            mReturn &= If(mReturn = "", "", Environment.NewLine) & mAddressLine3
        End If
        If Not String.IsNullOrEmpty(mAddressLine4) Then
            mReturn &= If(mReturn = "", "", Environment.NewLine) & mAddressLine4
        End If
        If Not String.IsNullOrEmpty(mAddressLine5) Then
            mReturn &= If(mReturn = "", "", Environment.NewLine) & mAddressLine5
        End If
        If Not String.IsNullOrEmpty(mPostcode) Then
            mReturn &= If(mReturn = "", "", Environment.NewLine) & mPostcode
        End If

        Return mReturn

    End Function
End Class
