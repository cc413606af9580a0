' Holds one organisation record in memory and moves it to and from SQL Server through stored
' procedures: Read fills the fields from uspRetrieveOrg, Add and Update send them to uspInsertOrg
' and uspUpdateOrg, and Delete calls uspDeleteOrg. Every database method opens its own connection
' from the shared gConn string and closes and disposes it in a Finally block. After a successful
' write pass, each contact ID in ContactIDs is linked through AddOrgContact, and the shared
' gOrganisations list is brought in line with a BasicOrgDetails copy of the record. On delete, the
' matching entries are removed from that list instead. Read, Add and Update also make sure a
' per-organisation folder exists and store its path in Dir, and two helpers format the address for
' display.
Option Explicit On
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors

Public Class Org

    ''' <summary>
    ''' Backing field for EntityDesc; nothing else in this class reads or writes it, and Initialise
    ''' leaves it as it is.
    ''' </summary>
    Private cEntityDesc As String

    Private cID As String
    Private cEntity As String
    Private cName As String
    Private cAddressLine1 As String
    Private cAddressLine2 As String
    Private cAddressLine3 As String
    Private cAddressLine4 As String
    Private cAddressLine5 As String
    Private cPostcode As String
    Private cPhone As String
    Private cFax As String
    Private cHomePage As String
    Private cVATNo As String
    Private cNotes As String
    Private cStatus As String
    Private cSector As String
    Private cSubSector As String
    Private cSource As String
    Private cAlternativeRef As String
    Private cOurAccountNo As String
    Private cBillingContactID As String
    Private cPaymentTerms As Integer
    Private cSalesPerson As String
    Private cVATRegistered As Boolean
    Private cISOCountryCode As String
    Private cISOCurrencyCode As String
    Private cISOLanguageCode As String
    Private cMultipleJobsPerInvoice As Boolean
    Private cTemplateType As Char
    Private cPaymentTermsRecurrenceInfo As String
    Private cEmailAddress As String
    Private cGroupCode As String
    Private cDiscountGroup As Char

    Private cUserfield1 As String
    Private cUserfield2 As String
    Private cUserfield3 As String
    Private cUserfield4 As String
    Private cUserfield5 As String

    ''' <summary>
    ''' The three opt-in flags reach the database only when True; Add and Update send False as a
    ''' database null.
    ''' </summary>
    Private cTelOptIn As Boolean
    Private cSMSOptIn As Boolean
    Private cEmailOptIn As Boolean

    ''' <summary>
    ''' Contact IDs from the second result set of uspRetrieveOrg; Add and Update pass each one to
    ''' AddOrgContact after the main write, and a Nothing list skips that step.
    ''' </summary>
    Private cContactIDs As List(Of String)

    ''' <summary>
    ''' Integers read from the third result set of uspRetrieveOrg; none of the write methods in this
    ''' class send them.
    ''' </summary>
    Private cClientSectionIDs As List(Of Integer)

    ''' <summary>
    ''' Full path of the organisation folder, set by CheckAndCreateFolder once the folder exists or
    ''' directly through the Dir property.
    ''' </summary>
    Private cDir As String

    Public Overridable Property Entity As String
        Get
            Entity = cEntity
        End Get
        Set(value As String)
            cEntity = value
        End Set
    End Property

    Public Overridable Property EntityDesc As String
        Get
            EntityDesc = cEntityDesc
        End Get
        Set(value As String)
            cEntityDesc = value
        End Set
    End Property

    ''' <summary>
    ''' Key for every per-record procedure here; it must be set before Read, Update, Delete or
    ''' AppendOrgNotes are called.
    ''' </summary>
    Public Property ID As String
        Get
            ID = cID
        End Get
        Set(ByVal Value As String)
            cID = Value
        End Set
    End Property

    Public Property Name As String
        Get
            Name = cName
        End Get
        Set(ByVal Value As String)
            cName = Value
        End Set
    End Property

    Public Property AddressLine1 As String
        Get
            AddressLine1 = cAddressLine1
        End Get
        Set(ByVal Value As String)
            cAddressLine1 = Value
        End Set
    End Property

    Public Property AddressLine2 As String
        Get
            AddressLine2 = cAddressLine2
        End Get
        Set(ByVal Value As String)
            cAddressLine2 = Value
        End Set
    End Property

    Public Property AddressLine3 As String
        Get
            AddressLine3 = cAddressLine3
        End Get
        Set(ByVal Value As String)
            cAddressLine3 = Value
        End Set
    End Property

    Public Property AddressLine4 As String
        Get
            AddressLine4 = cAddressLine4
        End Get
        Set(ByVal Value As String)
            cAddressLine4 = Value
        End Set
    End Property
    Public Property AddressLine5 As String
        Get
            AddressLine5 = cAddressLine5
        End Get
        Set(ByVal Value As String)
            cAddressLine5 = Value
        End Set
    End Property

    Public Property Postcode As String
        Get
            Postcode = cPostcode
        End Get
        Set(ByVal Value As String)
            cPostcode = Value
        End Set
    End Property

    Public Property Phone As String
        Get
            Phone = cPhone
        End Get
        Set(ByVal Value As String)
            cPhone = Value
        End Set
    End Property

    Public Property Fax As String
        Get
            Fax = cFax
        End Get
        Set(ByVal Value As String)
            cFax = Value
        End Set
    End Property

    Public Property HomePage As String
        Get
            HomePage = cHomePage
        End Get
        Set(ByVal Value As String)
            cHomePage = Value
        End Set
    End Property

    Public Property VATNo As String
        Get
            VATNo = cVATNo
        End Get
        Set(ByVal Value As String)
            cVATNo = Value
        End Set
    End Property

    Public Property Notes As String
        Get
            Notes = cNotes
        End Get
        Set(ByVal Value As String)
            cNotes = Value
        End Set
    End Property
    Public Property Status As String
        Get
            Status = cStatus
        End Get
        Set(ByVal Value As String)
            cStatus = Value
        End Set

    End Property

    Public Property Sector As String
        Get
            Sector = cSector
        End Get
        Set(ByVal Value As String)
            cSector = Value
        End Set
    End Property

    Public Property SubSector As String
        Get
            SubSector = cSubSector
        End Get
        Set(ByVal Value As String)
            cSubSector = Value
        End Set
    End Property

    Public Property Source As String
        Get
            Source = cSource
        End Get
        Set(ByVal Value As String)
            cSource = Value
        End Set
    End Property

    Public Property AlternativeRef As String
        Get
            AlternativeRef = cAlternativeRef
        End Get
        Set(ByVal Value As String)
            cAlternativeRef = Value
        End Set
    End Property

    Public Property OurAccountNo As String
        Get
            OurAccountNo = cOurAccountNo
        End Get
        Set(ByVal Value As String)
            cOurAccountNo = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the stored list itself rather than a copy, so IDs a caller adds to it are the ones
    ''' Add and Update later link.
    ''' </summary>
    Public Property ContactIDs As List(Of String)
        Get
            ContactIDs = cContactIDs
        End Get
        Set(ByVal Value As List(Of String))
            cContactIDs = Value
        End Set
    End Property
    ''' <summary>
    ''' Replaced with a new list on every Read.
    ''' </summary>
    Public Property ClientSectionIDs As List(Of Integer)
        Get
            ClientSectionIDs = cClientSectionIDs
        End Get
        Set(ByVal Value As List(Of Integer))
            cClientSectionIDs = Value
        End Set
    End Property

    ''' <summary>
    ''' Filled by CheckAndCreateFolder and cleared by Initialise.
    ''' </summary>
    Public Property Dir As String
        Get
            Dir = cDir
        End Get
        Set(ByVal Value As String)
            cDir = Value
        End Set
    End Property

    Public Property BillingContactID As String
        Get
            BillingContactID = cBillingContactID
        End Get
        Set(ByVal Value As String)
            cBillingContactID = Value
        End Set
    End Property

    Public Property PaymentTerms As Integer
        Get
            PaymentTerms = cPaymentTerms
        End Get
        Set(ByVal Value As Integer)
            cPaymentTerms = Value
        End Set
    End Property

    Public Property SalesPerson As String
        Get
            SalesPerson = cSalesPerson
        End Get
        Set(ByVal Value As String)
            cSalesPerson = Value
        End Set
    End Property

    Public Property VATRegistered As Boolean
        Get
            VATRegistered = cVATRegistered
        End Get
        Set(ByVal Value As Boolean)
            cVATRegistered = Value
        End Set
    End Property

    Public Property ISOCountryCode As String
        Get
            ISOCountryCode = cISOCountryCode
        End Get
        Set(ByVal Value As String)
            cISOCountryCode = Value
        End Set
    End Property

    Public Property ISOCurrencyCode As String
        Get
            ISOCurrencyCode = cISOCurrencyCode
        End Get
        Set(ByVal Value As String)
            cISOCurrencyCode = Value
        End Set
    End Property

    Public Property ISOLanguageCode As String
        Get
            ISOLanguageCode = cISOLanguageCode
        End Get
        Set(ByVal Value As String)
            cISOLanguageCode = Value
        End Set
    End Property

    Public Property MultipleJobsPerInvoice As Boolean
        Get
            MultipleJobsPerInvoice = cMultipleJobsPerInvoice
        End Get
        Set(ByVal Value As Boolean)
            cMultipleJobsPerInvoice = Value
        End Set
    End Property

    Public Property TemplateType As Char
        Get
            TemplateType = cTemplateType
        End Get
        Set(ByVal Value As Char)
            cTemplateType = Value
        End Set
    End Property

    ''' <summary>
    ''' Sent as up to 2048 characters; Nothing or an empty string goes to the database as null.
    ''' </summary>
    Public Property PaymentTermsRecurrenceInfo As String
        Get
            Return cPaymentTermsRecurrenceInfo
        End Get
        Set(value As String)
            cPaymentTermsRecurrenceInfo = value
        End Set
    End Property

    Public Property EmailAddress As String
        Get
            Return cEmailAddress
        End Get
        Set(value As String)
            cEmailAddress = value
        End Set
    End Property
    Public Property GroupCode As String
        Get
            Return cGroupCode
        End Get
        Set(value As String)
            cGroupCode = value
        End Set
    End Property

    Public Property DiscountGroup As Char
        Get
            Return cDiscountGroup
        End Get
        Set(value As Char)
            cDiscountGroup = value
        End Set
    End Property

    Public Property UserField1 As String
        Get
            Return cUserfield1
        End Get
        Set(value As String)
            cUserfield1 = value
        End Set
    End Property

    Public Property UserField2 As String
        Get
            Return cUserfield2
        End Get
        Set(value As String)
            cUserfield2 = value
        End Set
    End Property


    Public Property UserField3 As String
        Get
            Return cUserfield3
        End Get
        Set(value As String)
            cUserfield3 = value
        End Set
    End Property

    Public Property UserField4 As String
        Get
            Return cUserfield4
        End Get
        Set(value As String)
            cUserfield4 = value
        End Set
    End Property

    Public Property UserField5 As String
        Get
            Return cUserfield5
        End Get
        Set(value As String)
            cUserfield5 = value
        End Set
    End Property


    Public Property TelOptIn As Boolean
        Get
            Return cTelOptIn
        End Get
        Set(value As Boolean)
            cTelOptIn = value
        End Set
    End Property
    Public Property SMSOptIn As Boolean
        Get
            Return cSMSOptIn
        End Get
        Set(value As Boolean)
            cSMSOptIn = value
        End Set
    End Property
    Public Property EmailOptIn As Boolean
        Get
            Return cEmailOptIn
        End Get
        Set(value As Boolean)
            cEmailOptIn = value
        End Set
    End Property

    ''' <summary>
    ''' Resets the record before loading: strings and lists become Nothing, numbers 0, flags False
    ''' and characters the null character. Entity and EntityDesc are not touched, so the record
    ''' keeps its type across a reload. Read calls this only after the query has already captured
    ''' the ID, so the key still reaches the database.
    ''' </summary>
    Public Sub Initialise()
        cID = Nothing
        cName = Nothing
        cAddressLine1 = Nothing
        cAddressLine2 = Nothing
        cAddressLine3 = Nothing
        cAddressLine4 = Nothing
        cAddressLine5 = Nothing
        cPostcode = Nothing
        cPhone = Nothing
        cFax = Nothing
        cHomePage = Nothing
        cEmailAddress = Nothing
        cVATNo = Nothing
        cNotes = Nothing
        cStatus = Nothing
        cSector = Nothing
        cSubSector = Nothing
        cSource = Nothing
        cAlternativeRef = Nothing
        cOurAccountNo = Nothing
        cDir = Nothing
        cBillingContactID = Nothing
        cPaymentTerms = Nothing
        cSalesPerson = Nothing
        cVATRegistered = Nothing
        cISOCountryCode = Nothing
        cISOCurrencyCode = Nothing
        cISOLanguageCode = Nothing
        cMultipleJobsPerInvoice = Nothing
        cTemplateType = Nothing
        cPaymentTermsRecurrenceInfo = Nothing
        cGroupCode = Nothing
        cDiscountGroup = Nothing
        cUserfield1 = Nothing
        cUserfield2 = Nothing
        cUserfield3 = Nothing
        cUserfield4 = Nothing
        cUserfield5 = Nothing
        cTelOptIn = Nothing
        cSMSOptIn = Nothing
        cEmailOptIn = Nothing
        cContactIDs = Nothing
        cClientSectionIDs = Nothing

    End Sub

    ''' <summary>
    ''' Loads the record named by the current ID. uspRetrieveOrg is read as three result sets in
    ''' this order: organisation rows, then rows whose column 1 holds a contact ID, then rows whose
    ''' column 0 holds a client section number. A pParentID of 0 is sent as a database null.
    ''' CheckAndCreateFolder then runs for pInsightPathCurrent, using the Entity and ID just loaded.
    ''' </summary>
    Public Sub Read(ByVal pInsightPathCurrent As String, ByVal pParentID As Integer)
        ' Each database method builds its own connection from the shared gConn string and releases
        ' it in its Finally block.
        Dim lConn As New SqlConnection(gConn)
        Dim lCommand As SqlCommand = lConn.CreateCommand

        ' The ID value is captured into the parameter here, before Initialise below clears cID.
        lCommand.Parameters.Add("@ID", SqlDbType.NVarChar, 10).Value = cID
        If pParentID = 0 Then
            lCommand.Parameters.Add("@ParentID", SqlDbType.Int).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@ParentID", SqlDbType.Int).Value = pParentID
        End If
        lCommand.CommandText = "uspRetrieveOrg"
        lCommand.CommandType = CommandType.StoredProcedure

        Try
            lConn.Open()

            Dim lReader As SqlDataReader = lCommand.ExecuteReader
            ' Clearing after the query runs means columns that come back null leave their fields
            ' empty instead of keeping values from an earlier record; if no row comes back at all,
            ' ID is left as Nothing too.
            Me.Initialise()

            ' Each non-null column overwrites its field, so if several rows came back the last one
            ' wins. Columns 18 and 19 are not read.
            Do While lReader.Read
                If Not (lReader.IsDBNull(0)) Then cID = lReader.GetString(0)
                If Not (lReader.IsDBNull(1)) Then cEntity = lReader.GetString(1)
                If Not (lReader.IsDBNull(2)) Then cName = lReader.GetString(2)
                If Not (lReader.IsDBNull(3)) Then cAddressLine1 = lReader.GetString(3)
                If Not (lReader.IsDBNull(4)) Then cAddressLine2 = lReader.GetString(4)
                If Not (lReader.IsDBNull(5)) Then cAddressLine3 = lReader.GetString(5)
                If Not (lReader.IsDBNull(6)) Then cAddressLine4 = lReader.GetString(6)
                If Not (lReader.IsDBNull(7)) Then cAddressLine5 = lReader.GetString(7)
                If Not (lReader.IsDBNull(8)) Then cPostcode = lReader.GetString(8)
                If Not (lReader.IsDBNull(9)) Then cPhone = lReader.GetString(9)
                If Not (lReader.IsDBNull(10)) Then cFax = lReader.GetString(10)
                If Not (lReader.IsDBNull(11)) Then cHomePage = lReader.GetString(11)
                If Not (lReader.IsDBNull(12)) Then cVATRegistered = lReader.GetBoolean(12)
                If Not (lReader.IsDBNull(13)) Then cVATNo = lReader.GetString(13)
                If Not (lReader.IsDBNull(14)) Then cNotes = lReader.GetString(14)
                If Not (lReader.IsDBNull(15)) Then cStatus = lReader.GetString(15)
                If Not (lReader.IsDBNull(16)) Then cSector = lReader.GetString(16)
                If Not (lReader.IsDBNull(17)) Then cSubSector = lReader.GetString(17)
                ' Unlike the other columns, a null source becomes an empty string rather than
                ' staying Nothing, and Add and Update then send that empty string as it is.
                If Not (lReader.IsDBNull(20)) Then
                    cSource = lReader.GetString(20)
                Else
                    cSource = ""
                End If
                If Not (lReader.IsDBNull(21)) Then cAlternativeRef = lReader.GetString(21)
                If Not (lReader.IsDBNull(22)) Then cOurAccountNo = lReader.GetString(22)
                If Not (lReader.IsDBNull(23)) Then cBillingContactID = lReader.GetString(23)
                If Not (lReader.IsDBNull(24)) Then cPaymentTerms = lReader.GetInt32(24)
                If Not (lReader.IsDBNull(25)) Then cSalesPerson = lReader.GetString(25)
                If Not (lReader.IsDBNull(26)) Then cISOCountryCode = lReader.GetString(26)
                If Not (lReader.IsDBNull(27)) Then cISOCurrencyCode = lReader.GetString(27)
                If Not (lReader.IsDBNull(28)) Then cISOLanguageCode = lReader.GetString(28)
                If Not (lReader.IsDBNull(29)) Then cMultipleJobsPerInvoice = lReader.GetBoolean(29)
                ' CChar keeps only the first character of the returned string; for example "AB"
                ' would give "A".
                If Not (lReader.IsDBNull(30)) Then cTemplateType = CChar(lReader.GetString(30))
                If Not (lReader.IsDBNull(31)) Then cPaymentTermsRecurrenceInfo = lReader.GetString(31)
                If Not (lReader.IsDBNull(32)) Then cEmailAddress = lReader.GetString(32)
                If Not (lReader.IsDBNull(33)) Then cGroupCode = lReader.GetString(33)
                If Not (lReader.IsDBNull(34)) Then cDiscountGroup = CChar(lReader.GetString(34))
                If Not (lReader.IsDBNull(35)) Then cUserfield1 = lReader.GetString(35)
                If Not (lReader.IsDBNull(36)) Then cUserfield2 = lReader.GetString(36)
                If Not (lReader.IsDBNull(37)) Then cUserfield3 = lReader.GetString(37)
                If Not (lReader.IsDBNull(38)) Then cUserfield4 = lReader.GetString(38)
                If Not (lReader.IsDBNull(39)) Then cUserfield5 = lReader.GetString(39)

                ' The opt-in columns at indexes 40 to 42 are read only when the result has more
                ' than 40 columns, so a 40-column result still loads and leaves the three flags
                ' False.
                If lReader.FieldCount > 40 Then
                    If Not (lReader.IsDBNull(40)) Then cTelOptIn = lReader.GetBoolean(40)
                    If Not (lReader.IsDBNull(41)) Then cSMSOptIn = lReader.GetBoolean(41)
                    If Not (lReader.IsDBNull(42)) Then cEmailOptIn = lReader.GetBoolean(42)

                End If

            Loop

            ' Moves on to the second result set, which holds the contact links.
            lReader.NextResult()

            ' A new list is built on every call, so a reload never adds to IDs from an earlier
            ' read; rows with a null column 1 are skipped.
            Dim pContactIDs As New List(Of String)
            Do While lReader.Read
                If Not (lReader.IsDBNull(1)) Then
                    pContactIDs.Add(lReader.GetString(1))
                End If
            Loop
            ' Replaces the list reference, so a list a caller took earlier from ContactIDs is no
            ' longer the one this record uses.
            cContactIDs = pContactIDs

            lReader.NextResult()

            ' Same pattern for the third result set, reading column 0 as an Int32 and skipping
            ' nulls.
            Dim pClientSectionIDs As New List(Of Integer)
            Do While lReader.Read
                If Not (lReader.IsDBNull(0)) Then
                    pClientSectionIDs.Add(lReader.GetInt32(0))
                End If
            Loop
            cClientSectionIDs = pClientSectionIDs

            lReader.Close()

            ' Runs only after all three result sets were read without error; failures inside it
            ' are swallowed by CheckAndCreateFolder itself.
            CheckAndCreateFolder(pInsightPathCurrent)
        Catch ex As Exception
            ' Rethrows the original exception unchanged; the Finally block still closes and
            ' disposes the connection and command.
            Throw
        Finally
            ' Runs whether the load succeeded or failed, so the connection is always released
            ' before the method returns or throws.
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCommand.Dispose()
            lCommand = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Writes the in-memory record back through uspUpdateOrg. The folder is checked first, so Dir
    ''' reflects pInsightPath even if the database write then fails. After the write, every ID in
    ''' ContactIDs goes to AddOrgContact, and the matching gOrganisations entry, if one exists, is
    ''' replaced with a fresh BasicOrgDetails copy.
    ''' </summary>
    Public Sub Update(ByVal pUserID As String, ByVal pInsightPath As String)
        Dim lResponseCode As Integer

        ' Done before the command is built; any failure inside it is swallowed and does not stop
        ' the update.
        CheckAndCreateFolder(pInsightPath)

        Dim lConn As New SqlConnection(gConn)
        Dim lCommand As SqlCommand = lConn.CreateCommand

        ' The plain text fields are passed as they stand, without the DBNull substitution used for
        ' the optional fields further down; the declared sizes set the longest value the procedure
        ' receives.
        lCommand.Parameters.Add("@ID", SqlDbType.NVarChar, 10).Value = cID
        lCommand.Parameters.Add("@Name", SqlDbType.NVarChar, 100).Value = cName
        lCommand.Parameters.Add("@AddressLine1", SqlDbType.NVarChar, 30).Value = cAddressLine1
        lCommand.Parameters.Add("@AddressLine2", SqlDbType.NVarChar, 30).Value = cAddressLine2
        lCommand.Parameters.Add("@AddressLine3", SqlDbType.NVarChar, 30).Value = cAddressLine3
        lCommand.Parameters.Add("@AddressLine4", SqlDbType.NVarChar, 30).Value = cAddressLine4
        lCommand.Parameters.Add("@AddressLine5", SqlDbType.NVarChar, 30).Value = cAddressLine5
        lCommand.Parameters.Add("@Postcode", SqlDbType.NVarChar, 8).Value = cPostcode
        lCommand.Parameters.Add("@Phone", SqlDbType.NVarChar, 40).Value = cPhone
        lCommand.Parameters.Add("@Fax", SqlDbType.NVarChar, 40).Value = cFax
        lCommand.Parameters.Add("@Homepage", SqlDbType.NVarChar, 255).Value = cHomePage

        ' Sent directly as a Bit, so False is written as 0 here, unlike the opt-in flags further
        ' down.
        lCommand.Parameters.Add("@VATRegistered", SqlDbType.Bit).Value = cVATRegistered

        lCommand.Parameters.Add("@VATNo", SqlDbType.NVarChar, 15).Value = cVATNo
        lCommand.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = cStatus
        lCommand.Parameters.Add("@Sector", SqlDbType.NVarChar, 50).Value = cSector
        lCommand.Parameters.Add("@SubSector", SqlDbType.NVarChar, 50).Value = cSubSector
        lCommand.Parameters.Add("@Source", SqlDbType.NVarChar, 20).Value = cSource

        lCommand.Parameters.Add("@AlternativeRef", SqlDbType.NVarChar, 25).Value = cAlternativeRef
        lCommand.Parameters.Add("@OurAccountNo", SqlDbType.NVarChar, 25).Value = cOurAccountNo
        ' In VB a string compared with = Nothing is true for both Nothing and "", so an empty
        ' billing contact is also sent as a database null; the same test guards each optional text
        ' field below.
        If (cBillingContactID = Nothing) Then
            lCommand.Parameters.Add("@BillingContactID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@BillingContactID", SqlDbType.NVarChar, 10).Value = cBillingContactID
        End If

        lCommand.Parameters.Add("@PaymentTerms", SqlDbType.Int).Value = cPaymentTerms

        If (cSalesPerson = Nothing) Then
            lCommand.Parameters.Add("@SalesPerson", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@SalesPerson", SqlDbType.NVarChar, 10).Value = cSalesPerson
        End If
        ' The three ISO codes are declared as NChar(3) and are sent as null when Nothing or empty.
        If (cISOCountryCode = Nothing) Then
            lCommand.Parameters.Add("@ISOCountryCode", SqlDbType.NChar, 3).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@ISOCountryCode", SqlDbType.NChar, 3).Value = cISOCountryCode
        End If
        If (cISOCurrencyCode = Nothing) Then
            lCommand.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = cISOCurrencyCode
        End If
        If (cISOLanguageCode = Nothing) Then
            lCommand.Parameters.Add("@ISOLanguageCode", SqlDbType.NChar, 3).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@ISOLanguageCode", SqlDbType.NChar, 3).Value = cISOLanguageCode
        End If
        lCommand.Parameters.Add("@MultipleJobsPerInvoice", SqlDbType.Bit).Value = cMultipleJobsPerInvoice
        ' Sent even when it still holds the null character left by Initialise.
        lCommand.Parameters.Add("@TemplateType", SqlDbType.NChar, 1).Value = cTemplateType

        If (cPaymentTermsRecurrenceInfo = Nothing) Then
            lCommand.Parameters.Add("@PaymentTermsRecurrenceInfo", SqlDbType.NVarChar, 2048).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@PaymentTermsRecurrenceInfo", SqlDbType.NVarChar, 2048).Value = cPaymentTermsRecurrenceInfo
        End If
        If (cEmailAddress = Nothing) Then
            lCommand.Parameters.Add("@EmailAddress", SqlDbType.NVarChar, 100).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@EmailAddress", SqlDbType.NVarChar, 100).Value = cEmailAddress
        End If
        If (cGroupCode = Nothing) Then
            lCommand.Parameters.Add("@GroupCode", SqlDbType.NVarChar, 20).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@GroupCode", SqlDbType.NVarChar, 20).Value = cGroupCode
        End If
        ' For a Char, Nothing is the null character, so only a discount group that was never set
        ' or was cleared goes out as null.
        If (cDiscountGroup = Nothing) Then
            lCommand.Parameters.Add("@DiscountGroup", SqlDbType.Char, 1).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@DiscountGroup", SqlDbType.Char, 1).Value = cDiscountGroup
        End If

        If (cUserfield1 = Nothing) Then
            lCommand.Parameters.Add("@UserField1", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@UserField1", SqlDbType.NVarChar, 50).Value = cUserfield1
        End If

        If (cUserfield2 = Nothing) Then
            lCommand.Parameters.Add("@UserField2", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@UserField2", SqlDbType.NVarChar, 50).Value = cUserfield2
        End If

        If (cUserfield3 = Nothing) Then
            lCommand.Parameters.Add("@UserField3", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@UserField3", SqlDbType.NVarChar, 50).Value = cUserfield3
        End If

        If (cUserfield4 = Nothing) Then
            lCommand.Parameters.Add("@UserField4", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@UserField4", SqlDbType.NVarChar, 50).Value = cUserfield4
        End If

        If (cUserfield5 = Nothing) Then
            lCommand.Parameters.Add("@UserField5", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@UserField5", SqlDbType.NVarChar, 50).Value = cUserfield5
        End If

        ' False is sent as a database null and only True as a bit value, so this method never
        ' writes an explicit False for the flag; the SMS and email flags below follow the same
        ' rule.
        If cTelOptIn = False Then
            lCommand.Parameters.Add("@TelOptIn", SqlDbType.Bit).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@TelOptIn", SqlDbType.Bit).Value = cTelOptIn
        End If

        If cSMSOptIn = False Then
            lCommand.Parameters.Add("@SMSOptIn", SqlDbType.Bit).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@SMSOptIn", SqlDbType.Bit).Value = cSMSOptIn
        End If

        If cEmailOptIn = False Then
            lCommand.Parameters.Add("@EmailOptIn", SqlDbType.Bit).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@EmailOptIn", SqlDbType.Bit).Value = cEmailOptIn
        End If



        lCommand.CommandText = "uspUpdateOrg"
        lCommand.CommandType = CommandType.StoredProcedure

        Try
            lConn.Open()
            ' ExecuteNonQuery returns the row count the procedure reports, and -1 when the
            ' procedure turns row counting off, so any value below 1 shows the message.
            lResponseCode = lCommand.ExecuteNonQuery

            ' The message only informs the user; the method carries on to link contacts and
            ' refresh the cached list.
            If lResponseCode < 1 Then
                ' record not updated...?
                XtraMessageBox.Show("Routine: Update Organisation - Record Not Updated - Response Code " & CStr(lResponseCode))
            End If

        Catch ex As Exception
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCommand.Dispose()
            lCommand = Nothing
        End Try

        ' Each contact link is a separate call with its own connection, made after the main
        ' connection is closed; a failure partway leaves the earlier links in place and passes the
        ' exception to the caller.
        If Not (cContactIDs Is Nothing) Then
            For Each lContactId In cContactIDs
                Call AddOrgContact(cID, lContactId)
            Next
        End If

        ' update BasicOrgDetails
        Dim lIndex As Integer = -1
        ' Looks up the cached entry by ID; -1 means it is not in the list, and then the list is
        ' left as it is rather than extended.
        lIndex = gOrganisations.FindIndex(Function(o) o.ID = cID)
        If Not lIndex = -1 Then
            ' A new object replaces the old entry, so code still holding the old entry keeps
            ' seeing the old values.
            Dim lBasicOrg As New BasicOrgDetails
            lBasicOrg.Entity = cEntity
            lBasicOrg.ID = Me.ID
            lBasicOrg.Name = Me.Name
            lBasicOrg.AlternativeRef = Me.AlternativeRef
            lBasicOrg.AddressLine1 = Me.AddressLine1
            lBasicOrg.AddressLine2 = Me.AddressLine2
            lBasicOrg.AddressLine3 = Me.AddressLine3
            lBasicOrg.AddressLine4 = Me.AddressLine4
            lBasicOrg.AddressLine5 = Me.AddressLine5
            lBasicOrg.Postcode = Me.Postcode
            lBasicOrg.Phone = Me.Phone
            lBasicOrg.Fax = Me.Fax
            lBasicOrg.Source = Me.Source
            lBasicOrg.VATRegistered = Me.VATRegistered
            lBasicOrg.VATNumber = Me.VATNo
            lBasicOrg.ISOCurrencyCode = Me.ISOCurrencyCode
            lBasicOrg.ISOLanguageCode = Me.ISOLanguageCode
            lBasicOrg.OurAccountNo = Me.OurAccountNo
            lBasicOrg.TemplateType = Me.TemplateType
            lBasicOrg.PaymentTerms = Me.PaymentTerms
            lBasicOrg.PaymentTermsRecurrenceInfo = Me.PaymentTermsRecurrenceInfo
            lBasicOrg.Status = Me.Status
            lBasicOrg.EmailAddress = Me.EmailAddress
            ' CStr gives a one-character string, which holds the null character when no discount
            ' group was set.
            lBasicOrg.DiscountGroup = CStr(Me.DiscountGroup)
            lBasicOrg.UserField1 = Me.UserField1
            lBasicOrg.UserField2 = Me.UserField2
            lBasicOrg.UserField3 = Me.UserField3
            lBasicOrg.UserField4 = Me.UserField4
            lBasicOrg.UserField5 = Me.UserField5
            lBasicOrg.TelOptIn = Me.TelOptIn
            lBasicOrg.SMSOptIn = Me.SMSOptIn
            lBasicOrg.EmailOptIn = Me.EmailOptIn
            ' Replacing by index keeps the entry at its existing position in the list.
            gOrganisations.Item(lIndex) = lBasicOrg
        End If
    End Sub

    ''' <summary>
    ''' Inserts the record as a new organisation. A new ID is fetched first, and the folder is
    ''' created after that because the folder name includes the ID. After uspInsertOrg, the contacts
    ''' in ContactIDs are linked and a BasicOrgDetails copy is appended to gOrganisations.
    ''' </summary>
    Public Sub Add(ByVal PUserID As String, ByVal pInsightPath As String)

        Dim lRecordsAffected As Integer

        ' Overwrites any ID the caller set; GetNewOrgId sends the current Name, so Name should be
        ' filled in before Add is called.
        cID = GetNewOrgId()

        CheckAndCreateFolder(pInsightPath)

        Dim lConn As New SqlConnection(gConn)
        Dim lCommand As SqlCommand = lConn.CreateCommand

        lCommand.Parameters.Add("@ID", SqlDbType.NVarChar, 10).Value = cID
        ' The organisation type comes from Entity, which a derived class may override.
        lCommand.Parameters.Add("@TypeOfOrganisation", SqlDbType.NVarChar, 10).Value = Me.Entity

        lCommand.Parameters.Add("@Name", SqlDbType.NVarChar, 1000).Value = cName
        lCommand.Parameters.Add("@AddressLine1", SqlDbType.NVarChar, 30).Value = cAddressLine1
        lCommand.Parameters.Add("@AddressLine2", SqlDbType.NVarChar, 30).Value = cAddressLine2
        lCommand.Parameters.Add("@AddressLine3", SqlDbType.NVarChar, 30).Value = cAddressLine3
        lCommand.Parameters.Add("@AddressLine4", SqlDbType.NVarChar, 30).Value = cAddressLine4
        lCommand.Parameters.Add("@AddressLine5", SqlDbType.NVarChar, 30).Value = cAddressLine5
        lCommand.Parameters.Add("@Postcode", SqlDbType.NVarChar, 8).Value = cPostcode
        lCommand.Parameters.Add("@Phone", SqlDbType.NVarChar, 40).Value = cPhone
        lCommand.Parameters.Add("@Fax", SqlDbType.NVarChar, 40).Value = cFax
        lCommand.Parameters.Add("@Homepage", SqlDbType.NVarChar, 255).Value = cHomePage

        lCommand.Parameters.Add("@VATRegistered", SqlDbType.Bit).Value = cVATRegistered

        lCommand.Parameters.Add("@VATNo", SqlDbType.NVarChar, 15).Value = cVATNo
        ' Notes are sent here as up to 2048 characters.
        lCommand.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = cNotes
        lCommand.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = cStatus
        lCommand.Parameters.Add("@Sector", SqlDbType.NVarChar, 50).Value = cSector
        lCommand.Parameters.Add("@SubSector", SqlDbType.NVarChar, 50).Value = cSubSector
        lCommand.Parameters.Add("@Source", SqlDbType.NVarChar, 20).Value = cSource
        lCommand.Parameters.Add("@AlternativeRef", SqlDbType.NVarChar, 25).Value = cAlternativeRef
        lCommand.Parameters.Add("@OurAccountNo", SqlDbType.NVarChar, 25).Value = cOurAccountNo

        If (cBillingContactID = Nothing) Then
            lCommand.Parameters.Add("@BillingContactID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@BillingContactID", SqlDbType.NVarChar, 10).Value = cBillingContactID
        End If

        lCommand.Parameters.Add("@PaymentTerms", SqlDbType.Int).Value = cPaymentTerms

        If (cSalesPerson = Nothing) Then
            lCommand.Parameters.Add("@SalesPerson", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@SalesPerson", SqlDbType.NVarChar, 10).Value = cSalesPerson
        End If

        If (cISOCountryCode = Nothing) Then
            lCommand.Parameters.Add("@ISOCountryCode", SqlDbType.NChar, 3).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@ISOCountryCode", SqlDbType.NChar, 3).Value = cISOCountryCode
        End If

        If (cISOCurrencyCode = Nothing) Then
            lCommand.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = cISOCurrencyCode
        End If

        If (cISOLanguageCode = Nothing) Then
            lCommand.Parameters.Add("@ISOLanguageCode", SqlDbType.NChar, 3).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@ISOLanguageCode", SqlDbType.NChar, 3).Value = cISOLanguageCode
        End If

        lCommand.Parameters.Add("@MultipleJobsPerInvoice", SqlDbType.Bit).Value = cMultipleJobsPerInvoice
        lCommand.Parameters.Add("@TemplateType", SqlDbType.NChar, 1).Value = cTemplateType

        If (cPaymentTermsRecurrenceInfo = Nothing) Then
            lCommand.Parameters.Add("@PaymentTermsRecurrenceInfo", SqlDbType.NVarChar, 2048).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@PaymentTermsRecurrenceInfo", SqlDbType.NVarChar, 2048).Value = cPaymentTermsRecurrenceInfo
        End If

        ' Reads through the EmailAddress property rather than the field, but both give the same
        ' value.
        If (EmailAddress = Nothing) Then
            lCommand.Parameters.Add("@EmailAddress", SqlDbType.NVarChar, 100).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@EmailAddress", SqlDbType.NVarChar, 100).Value = EmailAddress
        End If

        If (cGroupCode = Nothing) Then
            lCommand.Parameters.Add("@GroupCode", SqlDbType.NVarChar, 20).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@GroupCode", SqlDbType.NVarChar, 20).Value = cGroupCode
        End If

        If (cDiscountGroup = Nothing) Then
            lCommand.Parameters.Add("@DiscountGroup", SqlDbType.Char, 1).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@DiscountGroup", SqlDbType.Char, 1).Value = cDiscountGroup
        End If

        ' The test uses the field while the value comes from the UserField1 property, and both
        ' read the same backing field; the other user fields below follow the same pattern.
        If (cUserfield1 = Nothing) Then
            lCommand.Parameters.Add("@UserField1", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@UserField1", SqlDbType.NVarChar, 50).Value = UserField1
        End If

        If (cUserfield2 = Nothing) Then
            lCommand.Parameters.Add("@UserField2", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@UserField2", SqlDbType.NVarChar, 50).Value = UserField2
        End If

        If (cUserfield3 = Nothing) Then
            lCommand.Parameters.Add("@UserField3", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@UserField3", SqlDbType.NVarChar, 50).Value = UserField3
        End If

        If (cUserfield4 = Nothing) Then
            lCommand.Parameters.Add("@UserField4", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@UserField4", SqlDbType.NVarChar, 50).Value = UserField4
        End If

        If (cUserfield5 = Nothing) Then
            lCommand.Parameters.Add("@UserField5", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@UserField5", SqlDbType.NVarChar, 50).Value = UserField5
        End If

        ' As in Update, False is sent as a database null and only True as a bit.
        If cTelOptIn = False Then
            lCommand.Parameters.Add("@TelOptIn", SqlDbType.Bit).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@TelOptIn", SqlDbType.Bit).Value = cTelOptIn
        End If

        If cSMSOptIn = False Then
            lCommand.Parameters.Add("@SMSOptIn", SqlDbType.Bit).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@SMSOptIn", SqlDbType.Bit).Value = cSMSOptIn
        End If

        If cEmailOptIn = False Then
            lCommand.Parameters.Add("@EmailOptIn", SqlDbType.Bit).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@EmailOptIn", SqlDbType.Bit).Value = cEmailOptIn
        End If

        lCommand.CommandText = "uspInsertOrg"
        lCommand.CommandType = CommandType.StoredProcedure

        Try
            lConn.Open()
            lRecordsAffected = lCommand.ExecuteNonQuery

            ' As in Update, a count below 1 only shows a message; the contact links and the append
            ' to gOrganisations below still run.
            If lRecordsAffected < 1 Then
                ' record not updated...?
                MsgBox("Record Not Added - Response Code " & CStr(lRecordsAffected))
            End If

        Catch ex As Exception
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCommand.Dispose()
            lCommand = Nothing
        End Try

        ' update any org contacts for the new org
        If Not (cContactIDs Is Nothing) Then
            For Each lContactId In cContactIDs
                ' Uses the newly generated cID, so each link points at the record just inserted.
                Call AddOrgContact(cID, lContactId)
            Next
        End If

        ' Add BasicOrgDetails
        Dim lBasicOrg As New BasicOrgDetails
        lBasicOrg.Entity = cEntity
        lBasicOrg.ID = Me.ID
        lBasicOrg.Name = Me.Name
        lBasicOrg.AlternativeRef = Me.AlternativeRef
        lBasicOrg.AddressLine1 = Me.AddressLine1
        lBasicOrg.AddressLine2 = Me.AddressLine2
        lBasicOrg.AddressLine3 = Me.AddressLine3
        lBasicOrg.AddressLine4 = Me.AddressLine4
        lBasicOrg.AddressLine5 = Me.AddressLine5
        lBasicOrg.Postcode = Me.Postcode
        lBasicOrg.Phone = Me.Phone
        lBasicOrg.Fax = Me.Fax
        lBasicOrg.Source = Me.Source
        lBasicOrg.VATRegistered = Me.VATRegistered
        lBasicOrg.VATNumber = Me.VATNo
        lBasicOrg.ISOCurrencyCode = Me.ISOCurrencyCode
        lBasicOrg.ISOLanguageCode = Me.ISOLanguageCode
        lBasicOrg.OurAccountNo = Me.OurAccountNo
        lBasicOrg.TemplateType = Me.TemplateType
        lBasicOrg.PaymentTerms = Me.PaymentTerms
        lBasicOrg.PaymentTermsRecurrenceInfo = Me.PaymentTermsRecurrenceInfo
        lBasicOrg.Status = Me.Status
        lBasicOrg.EmailAddress = Me.EmailAddress
        lBasicOrg.DiscountGroup = CStr(Me.DiscountGroup)
        lBasicOrg.UserField1 = Me.UserField1
        lBasicOrg.UserField2 = Me.UserField2
        lBasicOrg.UserField3 = Me.UserField3
        lBasicOrg.UserField4 = Me.UserField4
        lBasicOrg.UserField5 = Me.UserField5
        lBasicOrg.TelOptIn = Me.TelOptIn
        lBasicOrg.SMSOptIn = Me.SMSOptIn
        lBasicOrg.EmailOptIn = Me.EmailOptIn
        ' Appended without checking whether an entry with the same ID is already in the list.
        gOrganisations.Add(lBasicOrg)

    End Sub

    ''' <summary>
    ''' Deletes the record by ID through uspDeleteOrg and returns the row count from
    ''' ExecuteNonQuery. Entries with this ID are removed from gOrganisations only when the call
    ''' finishes without a SqlException. A foreign-key conflict is explained to the user; any
    ''' SqlException leaves the return value at 0, and other exceptions are rethrown.
    ''' </summary>
    Public Function Delete(ByVal PUserID As String) As Integer
        Dim lRecordAffected As Integer
        Dim lMessage As String
        Dim lStart As Integer
        Dim lLength As Integer

        Dim lConn As New SqlConnection(gConn)
        Dim lCommand As SqlCommand = lConn.CreateCommand
        lCommand.Parameters.Add("@ID", SqlDbType.NVarChar, 10).Value = cID
        lCommand.CommandText = "uspDeleteOrg"
        lCommand.CommandType = CommandType.StoredProcedure

        Try
            lConn.Open()
            lRecordAffected = lCommand.ExecuteNonQuery

            ' Even when the count is below 1, the matching entries are still removed from
            ' gOrganisations after the message.
            If lRecordAffected < 1 Then
                ' record not updated...?
                MsgBox("Record Not Deleted - Response Code " & CStr(lRecordAffected))
            End If

            ' remove the org from gOrganisations
            gOrganisations.RemoveAll(Function(o) o.ID = cID)

        Catch ex As SqlException
            lMessage = ex.Message
            ' Only this foreign-key message gets a dialog; any other SqlException is caught with
            ' no message, and the function returns 0.
            If lMessage.Contains("The DELETE statement conflicted with the REFERENCE constraint ") Then
                ' find position of "constraint "
                lStart = lMessage.IndexOf("constraint ") + 12
                ' lStart skips the 11 characters of "constraint " plus one more, the opening
                ' quote, and lLength stops one character before ". The conflict occurred in",
                ' which drops the closing quote. For example, if "constraint " sits at index 60
                ' and is followed by "FK_Jobs_Org" in quotes, lStart is 72, the conflict text
                ' starts at 84 and lLength is 84 - 1 - 72 = 11, giving FK_Jobs_Org.
                lLength = lMessage.IndexOf(". The conflict occurred in") - 1 - lStart
                ' IndexOf returns -1 when "constraint " is absent, which makes lStart 11, so only
                ' a value above 11 means a name was found that can be cut out.
                If lStart > 11 Then
                    XtraMessageBox.Show("Unable to delete as there are other linked records to this " & Entity &
                                        System.Environment.NewLine &
                                         "Linked Ref: " & lMessage.Substring(lStart, lLength), "Unable To Delete",
                                         System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)
                Else
                    ' Shown when the constraint name cannot be located, so Substring is never
                    ' called with a bad start.
                    XtraMessageBox.Show("Unable to delete as there are other linked records to this " & Entity,
                                        "Unable To Delete",
                                         System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Information)

                End If
            End If
        Catch ex As Exception
            ' record not updated...?
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCommand.Dispose()
            lCommand = Nothing
        End Try

        Return lRecordAffected

    End Function

    ''' <summary>
    ''' Links one contact to one organisation through uspInsertOrgContact on its own connection; any
    ''' database error goes to the caller unchanged. Add and Update call it once for each entry in
    ''' ContactIDs.
    ''' </summary>
    Public Sub AddOrgContact(ByVal pOrgId As String, ByVal pContactID As String)

        Dim lConn As New SqlConnection(gConn)
        Dim lCommand As SqlCommand = lConn.CreateCommand

        lCommand.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = pOrgId
        lCommand.Parameters.Add("@ContactID", SqlDbType.NVarChar, 10).Value = pContactID

        lCommand.CommandText = "uspInsertOrgContact"
        lCommand.CommandType = CommandType.StoredProcedure

        Try
            lConn.Open()

            ' Perform the create process.
            lCommand.ExecuteNonQuery()

        Catch ex As Exception
            ' record not updated?
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCommand.Dispose()
            lCommand = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Removes one organisation–contact link through uspDeleteOrgContact; it does not change the
    ''' ContactIDs list in memory.
    ''' </summary>
    Public Sub DeleteOrgContact(ByVal pOrgId As String, ByVal pContactID As String)

        Dim lConn As New SqlConnection(gConn)
        Dim lCommand As SqlCommand = lConn.CreateCommand
        lCommand.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = pOrgId
        lCommand.Parameters.Add("@ContactID", SqlDbType.NVarChar, 10).Value = pContactID
        lCommand.CommandText = "uspDeleteOrgContact"
        lCommand.CommandType = CommandType.StoredProcedure

        Try
            lConn.Open()

            ' Perform the delete process.
            lCommand.ExecuteNonQuery()

        Catch ex As Exception
            ' record not updated?
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCommand.Dispose()
            lCommand = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Asks the database for the next organisation key, sending the current Name. The key comes
    ''' back as the procedure's return value and is read from the parameter after ExecuteNonQuery;
    ''' any error is rethrown to Add.
    ''' </summary>
    Private Function GetNewOrgId() As String
        Dim lNewId As String = ""

        Dim lConn As New SqlConnection(gConn)
        Dim lCommand As SqlCommand = lConn.CreateCommand
        lCommand.Parameters.Add("@Name", SqlDbType.NVarChar, 50).Value = Name
        Dim lParam As SqlParameter = lCommand.Parameters.Add("@NewID", SqlDbType.VarChar, 10)
        ' With ReturnValue direction, the value comes from the procedure's RETURN statement rather
        ' than from an output parameter.
        lParam.Direction = ParameterDirection.ReturnValue
        lCommand.CommandText = "dbo.GetNewOrgID"
        lCommand.CommandType = CommandType.StoredProcedure
        Try
            lConn.Open()

            lCommand.ExecuteNonQuery()

            ' CType converts the returned object to the string Add then stores in cID.
            lNewId = CType(lParam.Value, String)

        Catch ex As Exception
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCommand.Dispose()
            lCommand = Nothing
        End Try
        Return lNewId
    End Function

    ''' <summary>
    ''' Builds root\Entity ID, creates the folder when it is missing and stores its full path in
    ''' Dir. For example, root "C:\Insight", Entity "Client" and ID "C0001" give "C:\Insight\Client
    ''' C0001". A null or empty root returns at once, and any error, including an ID of Nothing, is
    ''' swallowed; in both cases Dir keeps its previous value.
    ''' </summary>
    Public Sub CheckAndCreateFolder(ByVal pInsightPath As String)

        Try
            If String.IsNullOrEmpty(pInsightPath) Then Exit Sub

            Dim lDirPath As String
            ' The Entity and ID used here must already be set, which is why Add calls this only
            ' after GetNewOrgId.
            lDirPath = pInsightPath & "\" & Entity & " " & ID.ToString
            Dim lDir As New System.IO.DirectoryInfo(lDirPath)
            If lDir.Exists = False Then lDir.Create()
            ' Set only after the folder exists or has just been created, so a failed create leaves
            ' Dir unchanged.
            cDir = lDir.FullName

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Sends one note of up to 255 characters to uspAppendOrgNotes for the current ID; the Notes
    ''' field in memory is not changed, so another Read is needed to see the result.
    ''' </summary>
    Public Sub AppendOrgNotes(ByVal pNewNote As String)

        Dim lConn As New SqlConnection(gConn)
        Dim lCommand As SqlCommand = lConn.CreateCommand

        lCommand.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = Me.ID
        lCommand.Parameters.Add("@NewNote", SqlDbType.NVarChar, 255).Value = pNewNote

        lCommand.CommandText = "uspAppendOrgNotes"
        lCommand.CommandType = CommandType.StoredProcedure

        Try
            lConn.Open()

            ' Perform the process.
            lCommand.ExecuteNonQuery()

        Catch ex As Exception
            ' record not updated?
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCommand.Dispose()
            lCommand = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Joins the non-empty address lines and the postcode with ", ". The &lt;&gt; Nothing test
    ''' treats both Nothing and "" as missing, and address lines are trimmed. For example, " 1 High
    ''' St ", Nothing, "Town", Nothing, Nothing and "AB1 2CD" give "1 High St, Town, AB1 2CD".
    ''' </summary>
    Public Function AddressCSV() As String
        Dim lAddress As String = ""

        If Me.AddressLine1 <> Nothing Then
            lAddress = lAddress & Me.cAddressLine1.Trim
        End If

        If Me.AddressLine2 <> Nothing Then
            ' The separator is added only once the result already holds text, so a missing first
            ' line leaves no leading comma.
            lAddress = lAddress & If(lAddress = "", "", ", ") & Me.cAddressLine2.Trim
        End If

        If Me.AddressLine3 <> Nothing Then
            lAddress = lAddress & If(lAddress = "", "", ", ") & Me.cAddressLine3.Trim
        End If

        If Me.AddressLine4 <> Nothing Then
            lAddress = lAddress & If(lAddress = "", "", ", ") & Me.cAddressLine4.Trim
        End If

        If Me.AddressLine5 <> Nothing Then
            lAddress = lAddress & If(lAddress = "", "", ", ") & Me.cAddressLine5.Trim
        End If

        ' The postcode is appended as stored, without trimming.
        If Me.Postcode <> Nothing Then
            lAddress = lAddress & If(lAddress = "", "", ", ") & Me.cPostcode
        End If

        Return lAddress
    End Function

    ''' <summary>
    ''' Uses the same fields as AddressCSV but joins them with line breaks and trims nothing. For
    ''' example, Nothing, "Unit 4", "Town" and postcode "AB1 2CD" give "Unit 4", "Town" and "AB1
    ''' 2CD" on three lines.
    ''' </summary>
    Public Function AddressLines() As String
        Dim lAddress As String = ""

        ' Appended without a test; concatenating Nothing adds nothing, so an empty first line
        ' leaves the result empty and the next present line starts without a leading break.
        lAddress = lAddress & Me.cAddressLine1
        If Not String.IsNullOrEmpty(Me.cAddressLine2) Then
            lAddress = lAddress & If(lAddress = "", "", System.Environment.NewLine) & Me.cAddressLine2
        End If
        If Not String.IsNullOrEmpty(Me.cAddressLine3) Then
            lAddress = lAddress & If(lAddress = "", "", System.Environment.NewLine) & Me.cAddressLine3
        End If

        If Not String.IsNullOrEmpty(Me.cAddressLine4) Then
            lAddress = lAddress & If(lAddress = "", "", System.Environment.NewLine) & Me.cAddressLine4
        End If

        If Not String.IsNullOrEmpty(Me.cAddressLine5) Then
            lAddress = lAddress & If(lAddress = "", "", System.Environment.NewLine) & Me.cAddressLine5
        End If

        If Not String.IsNullOrEmpty(Me.cPostcode) Then
            lAddress = lAddress & If(lAddress = "", "", System.Environment.NewLine) & Me.cPostcode
        End If

        Return lAddress
    End Function

End Class
