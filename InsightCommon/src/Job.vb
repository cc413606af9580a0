Imports System.Data.SqlClient
Imports System.IO
Imports SOLMELIN
''' <summary>
''' A job record held in memory and saved through stored procedures. Each method that touches the
''' database opens its own connection from gConn.
''' </summary>
Public Class Job
    ''' <summary>
    ''' The job number that every database method sends as the key. Add overwrites it with the next
    ''' number from GetNextNumber, and resets it to 0 when the insert fails. Read, Delete, Update,
    ''' TryLock and the single-purpose update methods all use whatever value is here, so it must be
    ''' set before any of them is called.
    ''' </summary>
    Private _ID As Integer
    Public Property Id() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property

    ''' <summary>
    ''' Sent as a plain integer by Add and Update, so 0 is stored as 0 rather than NULL. When Read
    ''' meets a NULL branch it falls back to gDefaultBranchID.
    ''' </summary>
    Private _BranchID As Integer
    Public Property BranchID() As Integer
        Get
            Return _BranchID
        End Get
        Set(ByVal value As Integer)
            _BranchID = value
        End Set
    End Property

    ''' <summary>
    ''' Read by the save and log code as "V" sale, "Q" quotation, "X" contract and "B" booking. Any
    ''' other value is treated as a plain job.
    ''' </summary>
    Private _TypeOfJob As Char

    ''' <summary>
    ''' Add uses this value to pick the history narrative and entry type, and CreateJobFolder uses
    ''' it to choose between a Quotation and a Job folder. Read sets it from column 0 before reading
    ''' sections, because ReadJobSections and the section add, update and delete calls are all
    ''' passed this type.
    ''' </summary>
    Public Property TypeOfJob() As Char
        Get
            Return _TypeOfJob
        End Get
        Set(ByVal value As Char)
            _TypeOfJob = value
        End Set
    End Property
    ''' <summary>
    ''' Saved as NVarChar 1024 and appended to every history narrative. For example, a sale with ID
    ''' 42 and Ref "A1" is logged by Add as "Sale Added ID-42 Ref-A1". When Ref is Nothing, the
    ''' narrative simply ends after "Ref-".
    ''' </summary>
    Private _Ref As String
    Public Property Ref() As String
        Get
            Return _Ref
        End Get
        Set(ByVal value As String)
            _Ref = value
        End Set
    End Property

    Private _OrgID As String
    Public Property OrgId() As String
        Get
            Return _OrgID
        End Get
        Set(value As String)
            _OrgID = value
        End Set
    End Property

    ''' <summary>
    ''' There is no public property for this field. Read fills it, and Add and Update send it.
    ''' </summary>
    Private _ClientPersonID As String

    Private _ContactID As String
    Public Property ContactId() As String
        Get
            Return _ContactID
        End Get
        Set(value As String)
            _ContactID = value
        End Set
    End Property

    ''' <summary>
    ''' Only Read fills this field. Neither Add nor Update sends a DateAdded parameter, so setting
    ''' the property has no effect on the stored row.
    ''' </summary>
    Private _DateAdded As Date

    Public Property DateAdded() As Date
        Get
            Return _DateAdded
        End Get
        Set(value As Date)
            _DateAdded = value
        End Set
    End Property

    ''' <summary>
    ''' An unset date (Nothing, which is Date.MinValue) is saved as NULL. This holds for every Date
    ''' field in the class.
    ''' </summary>
    Private _DateReceived As Date

    Public Property DateReceived() As Date

        Get
            Return _DateReceived
        End Get
        Set(value As Date)
            _DateReceived = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same NULL rule as DateReceived: Add and Update first add the parameter as NULL
    ''' and overwrite it only when a date has been set.
    ''' </summary>
    Private _DateCompleted As Date

    Public Property DateCompleted() As Date

        Get
            Return _DateCompleted
        End Get
        Set(value As Date)
            _DateCompleted = value
        End Set
    End Property


    ''' <summary>
    ''' Add sets this through CreateJobFolder before the parameters are built, so the folder it has
    ''' just made is the path that gets stored. Update sends it as it stands. Delete passes it to
    ''' DeleteJobFolder, and Read may replace the stored value with a freshly built path.
    ''' </summary>
    Private _JobDir As String
    Public Property JobDir() As String

        Get
            Return _JobDir
        End Get
        Set(value As String)
            _JobDir = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as NVarChar 2048 by both Add and Update. Read sets it only when column 10 is not
    ''' NULL.
    ''' </summary>
    Private _Notes As String
    Public Property Notes() As String
        Get
            Return _Notes
        End Get
        Set(value As String)
            _Notes = value
        End Set
    End Property

    ''' <summary>
    ''' A one-character code sent as NChar 1. Unlike the fields that are set only when their column
    ''' is not NULL, Read resets this one to Nothing (Chr 0) when its column is NULL.
    ''' </summary>
    Private _UnitBilling As Char
    Public Property UnitBilling() As Char
        Get
            Return _UnitBilling
        End Get
        Set(value As Char)
            _UnitBilling = value
        End Set
    End Property

    ''' <summary>
    ''' Sent as NChar 1 by Add and Update. Read clears it to Nothing when column 17 is NULL.
    ''' </summary>
    Private _PaymentStatus As Char
    Public Property PaymentStatus() As Char
        Get
            Return _PaymentStatus
        End Get
        Set(value As Char)
            _PaymentStatus = value
        End Set
    End Property

    Private _OrgJobRef As String
    Public Property OrgJobRef() As String
        Get
            Return _OrgJobRef
        End Get
        Set(value As String)
            _OrgJobRef = value
        End Set
    End Property
    ''' <summary>
    ''' Sent as NVarChar 20. Read turns a NULL column into "", not Nothing.
    ''' </summary>
    Private _Source As String
    Public Property Source() As String
        Get
            Return _Source
        End Get
        Set(value As String)
            _Source = value
        End Set
    End Property
    ''' <summary>
    ''' Always sent as an integer, so an unset value is stored as 0 rather than NULL. Read maps a
    ''' NULL column back to 0.
    ''' </summary>
    Private _NumberOfLanguages As Integer
    Public Property NumberOfLanguages() As Integer
        Get
            Return _NumberOfLanguages
        End Get
        Set(value As Integer)
            _NumberOfLanguages = value
        End Set
    End Property
    ''' <summary>
    ''' Handled the same way as NumberOfLanguages: it is always sent, and a NULL column reads back
    ''' as 0.
    ''' </summary>
    Private _WordCount As Integer
    Public Property WordCount As Integer
        Get
            Return _WordCount
        End Get
        Set(value As Integer)
            _WordCount = value
        End Set
    End Property
    ''' <summary>
    ''' An unset deadline is stored as NULL. Add and Update add the parameter as NULL and then
    ''' overwrite it by looking it up with IndexOf.
    ''' </summary>
    Private _Deadline As Date
    Public Property Deadline() As Date
        Get
            Return _Deadline
        End Get
        Set(value As Date)
            _Deadline = value
        End Set
    End Property
    ''' <summary>
    ''' Stored as NVarChar 100. Read turns NULL into "".
    ''' </summary>
    Private _SubjectMatter As String
    Public Property SubjectMatter() As String
        Get
            Return _SubjectMatter
        End Get
        Set(value As String)
            _SubjectMatter = value
        End Set
    End Property
    Private _TypeOfDocument As String
    Public Property TypeOfDocument() As String
        Get
            Return _TypeOfDocument
        End Get
        Set(value As String)
            _TypeOfDocument = value
        End Set
    End Property

    ''' <summary>
    ''' Sent as NVarChar 15. Read turns a NULL column into "" rather than Nothing.
    ''' </summary>
    Private _VATNumber As String
    Public Property VatNumber() As String
        Get
            Return _VATNumber
        End Get
        Set(value As String)
            _VATNumber = value
        End Set
    End Property

    ''' <summary>
    ''' Sent as a Decimal with no precision or scale set on the parameter, and never as NULL, so an
    ''' unset rate is stored as 0. Read sets it to Nothing, which is 0D, when the column is NULL.
    ''' </summary>
    Private _VATRate As Decimal
    Public Property VATRate() As Decimal
        Get
            Return _VATRate
        End Get
        Set(value As Decimal)
            _VATRate = value
        End Set
    End Property

    ''' <summary>
    ''' Saved as "Y" when True and "N" when False. Read returns True only for "Y", and False for
    ''' NULL or for any other character.
    ''' </summary>
    Private _NonVat As Boolean
    Public Property NonVat() As Boolean
        Get
            Return _NonVat
        End Get
        Set(value As Boolean)
            _NonVat = value
        End Set
    End Property

    ''' <summary>
    ''' Follows the same Y/N round trip as NonVat, using column 29 on Read.
    ''' </summary>
    Private _ECSupply As Boolean
    Public Property EcSupply() As Boolean
        Get
            Return _ECSupply
        End Get
        Set(value As Boolean)
            _ECSupply = value
        End Set
    End Property
    ''' <summary>
    ''' Sent as NVarChar 50. Read clears it to Nothing when the column is NULL.
    ''' </summary>
    Private _SaleType As String
    Public Property SaleType() As String
        Get
            Return _SaleType
        End Get
        Set(value As String)
            _SaleType = value
        End Set
    End Property

    ''' <summary>
    ''' Sent as NChar 1. Read maps NULL to a space, so after a Read this field is never Chr 0.
    ''' </summary>
    Private _AdjustmentType As Char
    Public Property AdjustmentType() As Char
        Get
            Return _AdjustmentType
        End Get
        Set(value As Char)
            _AdjustmentType = value
        End Set
    End Property
    ''' <summary>
    ''' Sent as NVarChar 50. Read clears it to Nothing when the column is NULL.
    ''' </summary>
    Private _Department As String
    Public Property Department() As String
        Get
            Return _Department
        End Get
        Set(value As String)
            _Department = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing means no sections were loaded, and Add and Update then leave sections alone.
    ''' </summary>
    Private _JobSections As List(Of JobSection)
    ''' <summary>
    ''' Add and Update rebuild this list after saving: sections they delete are dropped, and the
    ''' rest are replaced by the objects the section helpers return.
    ''' </summary>
    Public Property JobSections As List(Of JobSection)
        Get
            Return _JobSections
        End Get
        Set(value As List(Of JobSection))
            _JobSections = value
        End Set
    End Property

    ''' <summary>
    ''' Created up front because Add, Update and Read use its members without a null check.
    ''' </summary>
    Private _InvoiceDetails As New Invoice
    ''' <summary>
    ''' The setter accepts any Invoice. Add, Update, Read and UpdateInvoiceFileName all dereference
    ''' this object straight away, so assigning Nothing here makes their first use of it fail.
    ''' </summary>
    Public Property InvoiceDetails As Invoice
        Get
            Return _InvoiceDetails
        End Get
        Set(value As Invoice)
            _InvoiceDetails = value
        End Set
    End Property

    ''' <summary>
    ''' A single character sent as NChar 1. Read clears it to Nothing when column 34 is NULL.
    ''' </summary>
    Private _Flag As Char
    Public Property Flag() As Char
        Get
            Return _Flag
        End Get
        Set(value As Char)
            _Flag = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing or "" is stored as NULL, and Read turns a NULL column back into Nothing.
    ''' </summary>
    Private _JobOwner As String
    Public Property JobOwner() As String
        Get
            Return _JobOwner
        End Get
        Set(value As String)
            _JobOwner = value
        End Set
    End Property
    ''' <summary>
    ''' 0 means no linked job.
    ''' </summary>
    Private _LinkedJobID As Integer
    Public Property LinkedJobID() As Integer
        Get
            Return _LinkedJobID
        End Get
        Set(value As Integer)
            _LinkedJobID = value
        End Set
    End Property


    ''' <summary>
    ''' Always sent as an integer, so 0 is stored as 0. Read sets it to Nothing, which is 0, when
    ''' the column is NULL.
    ''' </summary>
    Private _PaymentTerms As Integer
    Public Property PaymentTerms() As Integer
        Get
            Return _PaymentTerms
        End Get
        Set(value As Integer)
            _PaymentTerms = value
        End Set
    End Property

    ''' <summary>
    ''' Add and Update delete every file row for this job and then write this list back on the same
    ''' transaction, so the list must hold the complete set of files, not just the changes. Read
    ''' fills it through ReadJobFiles.
    ''' </summary>
    Private _FilesIn As List(Of JobFiles)
    Public Property FilesIn As List(Of JobFiles)
        Get
            Return _FilesIn
        End Get
        Set(value As List(Of JobFiles))
            _FilesIn = value
        End Set
    End Property

    ''' <summary>
    ''' Sent as a three-character code. Add uses NChar 3 and Update uses NVarChar 3. Read falls back
    ''' to gDefault_ISOCurrencyCode when the column is NULL. It is also passed to the section and
    ''' payment helpers.
    ''' </summary>
    Private _ISOCurrencyCode As String
    Public Property ISOCurrencyCode() As String
        Get
            Return _ISOCurrencyCode
        End Get
        Set(value As String)
            _ISOCurrencyCode = value
        End Set
    End Property

    ''' <summary>
    ''' Handled the same way as ISOCurrencyCode, including the fallback to gDefault_ISOCurrencyCode
    ''' on a NULL column.
    ''' </summary>
    Private _BaseISOCurrencyCode As String
    Public Property BaseISOCurrencyCode() As String
        Get
            Return _BaseISOCurrencyCode
        End Get
        Set(value As String)
            _BaseISOCurrencyCode = value
        End Set
    End Property

    ''' <summary>
    ''' Read sets this to the reading user, TryLock sets it from the database, and UnLock clears it.
    ''' </summary>
    Private _LockUser As String
    ''' <summary>
    ''' Reflects only the last value set on this object. Read records the reader here even though it
    ''' takes no database lock, so after a Read this does not show who holds the lock in the
    ''' database.
    ''' </summary>
    Public Property LockUser() As String
        Get
            Return _LockUser
        End Get
        Set(value As String)
            _LockUser = value
        End Set
    End Property

    ''' <summary>
    ''' Nothing or "" is stored as NULL. Read resets it to Nothing when column 14 is NULL.
    ''' </summary>
    Private _StaffID As String
    Public Property StaffID As String
        Get
            Return _StaffID

        End Get
        Set(value As String)
            _StaffID = value
        End Set

    End Property

    ''' <summary>
    ''' Written by Add and Update, and separately by UpdateBillingDates. An unset date goes out as
    ''' NULL, and Read sets this field only when column 12 is not NULL.
    ''' </summary>
    Private _LastBillingDate As Date
    Public Property LastBillingDate As Date
        Get
            Return _LastBillingDate
        End Get
        Set(value As Date)
            _LastBillingDate = value
        End Set
    End Property
    ''' <summary>
    ''' Written by Add, Update and UpdateBillingDates. UpdateLinkedJobsNextBillingDate also sends
    ''' this value, keyed on this job's ID.
    ''' </summary>
    Private _NextBillingDate As Date
    Public Property NextBillingDate As Date
        Get
            Return _NextBillingDate
        End Get
        Set(value As Date)
            _NextBillingDate = value
        End Set
    End Property
    ''' <summary>
    ''' Written by Add, Update and UpdateInspectionDates. Read takes it from column 55 only when
    ''' that column is not NULL.
    ''' </summary>
    Private _LastInspectionDate As Date
    Public Property LastInspectionDate As Date
        Get
            Return _LastInspectionDate
        End Get
        Set(value As Date)
            _LastInspectionDate = value
        End Set
    End Property
    ''' <summary>
    ''' Handled the same way as LastInspectionDate, using column 56 on Read.
    ''' </summary>
    Private _NextInspectionDate As Date
    Public Property NextInspectionDate As Date
        Get
            Return _NextInspectionDate
        End Get
        Set(value As Date)
            _NextInspectionDate = value
        End Set
    End Property

    ''' <summary>
    ''' Only Update saves payments, replacing this list with what UpdateJobPayments returns. Add
    ''' does not write payments, and Read fills the list through ReadJobPayments.
    ''' </summary>
    Private _JobPayments As List(Of JobPayment)

    Public Property JobPayments As List(Of JobPayment)
        Get
            Return _JobPayments
        End Get
        Set(value As List(Of JobPayment))
            _JobPayments = value
        End Set
    End Property

    ''' <summary>
    ''' Only Read fills the deletion fields; Delete sends only DeletedReason.
    ''' </summary>
    Private _Deleted As Boolean
    ''' <summary>
    ''' Read calls GetBoolean on column 41, so that column must come back as a bit. A NULL column
    ''' gives Nothing, which is False.
    ''' </summary>
    Public Property Deleted() As Boolean
        Get
            Return _Deleted
        End Get
        Set(value As Boolean)
            _Deleted = value
        End Set
    End Property

    Private _DeletedUser As String
    Public Property DeletedUser() As String
        Get
            Return _DeletedUser
        End Get
        Set(value As String)
            _DeletedUser = value
        End Set
    End Property

    ''' <summary>
    ''' Read clears this to Nothing (Date.MinValue) when column 44 is NULL.
    ''' </summary>
    Private _DeletedTime As Date
    Public Property DeletedTime() As Date
        Get
            Return _DeletedTime
        End Get
        Set(value As Date)
            _DeletedTime = value
        End Set
    End Property

    Private _DeletedReason As String
    Public Property DeletedReason() As String
        Get
            Return _DeletedReason
        End Get
        Set(value As String)
            _DeletedReason = value
        End Set
    End Property

    ''' <summary>
    ''' Add and Update store 0 as NULL, and Read maps NULL back to 0. Add and Update also pass it to
    ''' AddJobSection for each new section.
    ''' </summary>
    Private _ClientSectionID As Integer
    Public Property ClientSectionID() As Integer
        Get
            Return _ClientSectionID
        End Get
        Set(value As Integer)
            _ClientSectionID = value
        End Set
    End Property

    ''' <summary>
    ''' JobRef1 to JobRef6 are each sent as NVarChar 100 and read back from columns 46 to 51. Each
    ''' one is set only when its column is not NULL.
    ''' </summary>
    Private _JobRef1 As String
    Public Property JobRef1() As String
        Get
            Return _JobRef1
        End Get
        Set(value As String)
            _JobRef1 = value
        End Set
    End Property
    Private _JobRef2 As String
    Public Property JobRef2() As String
        Get
            Return _JobRef2
        End Get
        Set(value As String)
            _JobRef2 = value
        End Set
    End Property
    Private _JobRef3 As String
    Public Property JobRef3() As String
        Get
            Return _JobRef3
        End Get
        Set(value As String)
            _JobRef3 = value
        End Set
    End Property
    Private _JobRef4 As String
    Public Property JobRef4() As String
        Get
            Return _JobRef4
        End Get
        Set(value As String)
            _JobRef4 = value
        End Set
    End Property
    Private _JobRef5 As String
    Public Property JobRef5() As String
        Get
            Return _JobRef5
        End Get
        Set(value As String)
            _JobRef5 = value
        End Set
    End Property
    Private _JobRef6 As String
    Public Property JobRef6() As String
        Get
            Return _JobRef6
        End Get
        Set(value As String)
            _JobRef6 = value
        End Set
    End Property

    ''' <summary>
    ''' Sent as a plain integer with no NULL mapping, so 0 is stored as 0, unlike LinkedJobID and
    ''' ClientSectionID.
    ''' </summary>
    Private _PropertyID As Integer
    Public Property PropertyID() As Integer
        Get
            Return _PropertyID
        End Get
        Set(value As Integer)
            _PropertyID = value
        End Set
    End Property

    ''' <summary>
    ''' Only Read sets this, from the second result of uspReadJob.
    ''' </summary>
    Private _PrePaymentAccuralExists As Boolean
    Public Property PrePaymentAccuralExists() As Boolean
        Get
            Return _PrePaymentAccuralExists
        End Get
        Set(value As Boolean)
            _PrePaymentAccuralExists = value
        End Set
    End Property

    ''' <summary>
    ''' Sent as NVarChar 10. Add replaces an empty value with "Active". Read sets it only when
    ''' column 53 is not NULL.
    ''' </summary>
    Private _Status As String
    Public Property Status() As String
        Get
            Return _Status
        End Get
        Set(value As String)
            _Status = value
        End Set
    End Property

    ''' <summary>
    ''' Always sent as an integer, so an unset value is stored as 0. Read takes it from column 54
    ''' when that column is not NULL.
    ''' </summary>
    Private _QuotationValidDays As Integer
    Public Property QuotationValidDays() As Integer
        Get
            Return _QuotationValidDays
        End Get
        Set(value As Integer)
            _QuotationValidDays = value
        End Set
    End Property

    ''' <summary>
    ''' Inserts a new job and returns its ID. It draws the number and makes the folder first, builds
    ''' every parameter, and then opens one connection and one transaction. On that transaction it
    ''' inserts the header, replaces the job files, saves the sections and writes history, and it
    ''' commits only when every step succeeds. Any failure rolls back, sets Id to 0 and rethrows.
    ''' pFormMode controls ConfirmedEntry, and pUserID is recorded on the header and on new
    ''' sections.
    ''' </summary>
    Public Function Add(pUserID As String, pInsightPath As String, pFormMode As String, pEnableMeasurements As Boolean) As Integer

        ' The connection is created here but opened only inside the Try. All parameters are
        ' therefore built before any database work starts.
        Dim wConn As New System.Data.SqlClient.SqlConnection(gConn)
        ' This starts as Nothing so that the Catch and Finally can tell whether BeginTransaction
        ' was ever reached before calling Rollback or Dispose.
        Dim wTrans As SqlTransaction = Nothing
        Dim wCommand As SqlCommand = wConn.CreateCommand
        wCommand.CommandText = "uspInsertJobHeader"


        ' The ID is drawn first because the job folder name is built from it. If the insert fails,
        ' _ID is put back to 0 below. The folder made here is created outside the transaction, so
        ' the rollback does not remove it.
        _ID = GetNextNumber(MyEnums.Parm_LastJobNumber)
        ' With no install path, no folder is made and JobDir keeps whatever the caller set, which
        ' is then stored as it stands.
        If Not String.IsNullOrEmpty(pInsightPath) Then
            ' Every branch passes _TypeOfJob unchanged. CreateJobFolder itself chooses "Quotation"
            ' for "Q" and "Job" for every other type.
            Select Case _TypeOfJob
                Case "Q"
                    CreateJobFolder(pUserID, pInsightPath, _TypeOfJob)
                Case "X"
                    CreateJobFolder(pUserID, pInsightPath, _TypeOfJob)
                Case Else
                    CreateJobFolder(pUserID, pInsightPath, _TypeOfJob)
            End Select

        End If

        ' The command type is set after CreateJobFolder runs, but before ExecuteNonQuery, which is
        ' all that matters.
        wCommand.CommandType = CommandType.StoredProcedure
        'Set parameters.
        wCommand.Parameters.Add("@ID", SqlDbType.Int).Value = _ID

        ' The branch is sent as it stands. Add applies no default such as the gDefaultBranchID
        ' fallback that Read uses.
        wCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = _BranchID
        wCommand.Parameters.Add("@Ref", SqlDbType.NVarChar, 1024).Value = _Ref

        ' A Char assigned to an NChar 1 parameter. An unset Char is Chr 0, which would be stored
        ' as that character rather than as NULL.
        wCommand.Parameters.Add("@TypeOfJob", SqlDbType.NChar, 1).Value = _TypeOfJob
        wCommand.Parameters.Add("@JobDir", SqlDbType.NVarChar, 2048).Value = _JobDir
        ' The user ID is limited to 10 characters, the same length as the other user and ID
        ' parameters.
        wCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        wCommand.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = _Notes
        wCommand.Parameters.Add("@UnitBilling", SqlDbType.NChar, 1).Value = _UnitBilling
        wCommand.Parameters.Add("@PaymentStatus", SqlDbType.NChar, 1).Value = _PaymentStatus
        ' The property name OrgJobRef maps to the procedure's @ClientJobRef parameter. Read takes
        ' it back from column 18.
        wCommand.Parameters.Add("@ClientJobRef", SqlDbType.NVarChar, 80).Value = _OrgJobRef
        ' VB string comparison with = treats Nothing and "" as equal, so an unset ID and an empty
        ' ID are both sent as NULL.
        If _OrgID = Nothing Then
            wCommand.Parameters.Add("@ClientID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@ClientID", SqlDbType.NVarChar, 10).Value = _OrgID
        End If
        If _ClientPersonID = Nothing Then
            wCommand.Parameters.Add("@ClientPersonID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@ClientPersonID", SqlDbType.NVarChar, 10).Value = _ClientPersonID
        End If
        If _ContactID = Nothing Then
            wCommand.Parameters.Add("@ContactID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@ContactID", SqlDbType.NVarChar, 10).Value = _ContactID
        End If
        ' A Date left at Nothing is Date.MinValue, which is below the range of SQL DateTime, so
        ' each unset date is sent as NULL. The parameter is added as NULL first and overwritten
        ' only when a date is set.
        wCommand.Parameters.Add("@DateReceived", SqlDbType.DateTime).Value = DBNull.Value
        ' Both dates are added as NULL here. The If blocks below then find each one with IndexOf
        ' and replace the value only when the field is not Date.MinValue.
        wCommand.Parameters.Add("@DateCompleted", SqlDbType.DateTime).Value = DBNull.Value
        If _DateReceived <> Nothing Then
            wCommand.Parameters(wCommand.Parameters.IndexOf("@DateReceived")).Value = _DateReceived
        End If
        If _DateCompleted <> Nothing Then
            wCommand.Parameters(wCommand.Parameters.IndexOf("@DateCompleted")).Value = _DateCompleted
        End If
        'the _InvoiceNumber Property is normally populated after invoicing has been done.

        wCommand.Parameters.Add("@InvoiceNumber", SqlDbType.Int).Value = _InvoiceDetails.Number
        ' Source, language count and word count are sent without any NULL mapping. An unset count
        ' is stored as 0, and Read maps a NULL count back to 0.
        wCommand.Parameters.Add("@Source", SqlDbType.NVarChar, 20).Value = _Source
        wCommand.Parameters.Add("@NumberOfLanguages", SqlDbType.Int).Value = _NumberOfLanguages
        wCommand.Parameters.Add("@WordCount", SqlDbType.Int).Value = _WordCount
        ' The same placeholder-then-overwrite pattern as the other dates. For example, a deadline
        ' left at Nothing is sent as NULL, while any real date replaces the NULL.
        wCommand.Parameters.Add("@Deadline", SqlDbType.DateTime).Value = DBNull.Value
        If _Deadline <> Nothing Then
            wCommand.Parameters(wCommand.Parameters.IndexOf("@Deadline")).Value = _Deadline
        End If

        wCommand.Parameters.Add("@SubjectMatter", SqlDbType.NVarChar, 100).Value = _SubjectMatter
        wCommand.Parameters.Add("@TypeOfDocument", SqlDbType.NVarChar, 100).Value = _TypeOfDocument
        wCommand.Parameters.Add("@VATNumber", SqlDbType.NVarChar, 15).Value = _VATNumber
        ' The decimal is sent without explicit precision or scale, so the provider infers them
        ' from the value.
        wCommand.Parameters.Add("@VATRate", SqlDbType.Decimal).Value = _VATRate
        ' Booleans are stored as "Y" or "N". Read turns only "Y" back into True.
        wCommand.Parameters.Add("@NonVAT", SqlDbType.NChar, 1).Value = If(_NonVat = True, "Y", "N")
        ' For example, ECSupply True is sent as "Y", and False is sent as "N".
        wCommand.Parameters.Add("@ECSupply", SqlDbType.NChar, 1).Value = If(_ECSupply = True, "Y", "N")
        ' SaleType Nothing is passed as the parameter value as it stands. Unlike the ID fields,
        ' there is no DBNull mapping here.
        wCommand.Parameters.Add("@SaleType", SqlDbType.NVarChar, 50).Value = _SaleType
        wCommand.Parameters.Add("@InvoiceDate", SqlDbType.DateTime).Value = DBNull.Value
        If _InvoiceDetails.Date <> Nothing Then
            wCommand.Parameters(wCommand.Parameters.IndexOf("@InvoiceDate")).Value = _InvoiceDetails.Date
        End If

        ' Jobs entered in "Batch" or "Import" mode are stored as unconfirmed ("N"). Every other
        ' mode, including Nothing, stores "Y".
        If pFormMode = "Batch" Or pFormMode = "Import" Then
            ' ConfirmedEntry is sent only by Add. Update has no such parameter, so a later Update
            ' does not change it.
            wCommand.Parameters.Add("@ConfirmedEntry", SqlDbType.NChar, 1).Value = "N"
        Else
            wCommand.Parameters.Add("@ConfirmedEntry", SqlDbType.NChar, 1).Value = "Y"
        End If
        ' AdjustmentType and Flag are Char values, and each is sent as an NChar 1.
        wCommand.Parameters.Add("@AdjustmentType", SqlDbType.NChar, 1).Value = _AdjustmentType
        wCommand.Parameters.Add("@Department", SqlDbType.NVarChar, 50).Value = _Department
        wCommand.Parameters.Add("@Flag", SqlDbType.NChar, 1).Value = _Flag
        If _JobOwner = Nothing Then
            wCommand.Parameters.Add("@JobOwner", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@JobOwner", SqlDbType.NVarChar, 10).Value = _JobOwner
        End If

        ' 0 means no linked job and is stored as NULL. Read maps NULL back to 0.
        If _LinkedJobID = 0 Then
            wCommand.Parameters.Add("@LinkedJobID", SqlDbType.Int).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@LinkedJobID", SqlDbType.Int).Value = _LinkedJobID
        End If
        ' PaymentTerms is sent as a plain integer, so 0 is stored as 0.
        wCommand.Parameters.Add("@PaymentTerms", SqlDbType.Int).Value = _PaymentTerms
        ' Add sends both currency codes as NChar 3, while Update sends them as NVarChar 3.
        wCommand.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = _ISOCurrencyCode
        wCommand.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = _BaseISOCurrencyCode

        If _StaffID = Nothing Then
            wCommand.Parameters.Add("@StaffID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@StaffID", SqlDbType.NVarChar, 10).Value = _StaffID
        End If

        ' The billing and inspection dates test = Nothing and add the parameter once in each
        ' branch. The effect is the same as the placeholder pattern used above: Date.MinValue goes
        ' out as NULL.
        If _LastBillingDate = Nothing Then
            wCommand.Parameters.Add("@LastBillingDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@LastBillingDate", SqlDbType.DateTime).Value = _LastBillingDate
        End If

        If _NextBillingDate = Nothing Then
            wCommand.Parameters.Add("@NextBillingDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@NextBillingDate", SqlDbType.DateTime).Value = _NextBillingDate
        End If

        If _LastInspectionDate = Nothing Then
            wCommand.Parameters.Add("@LastInspectionDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@LastInspectionDate", SqlDbType.DateTime).Value = _LastInspectionDate
        End If

        If _NextInspectionDate = Nothing Then
            wCommand.Parameters.Add("@NextInspectionDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@NextInspectionDate", SqlDbType.DateTime).Value = _NextInspectionDate
        End If

        ' The same rule as LinkedJobID applies: 0 is stored as NULL.
        If _ClientSectionID = 0 Then
            wCommand.Parameters.Add("@ClientSectionID", SqlDbType.Int).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@ClientSectionID", SqlDbType.Int).Value = _ClientSectionID
        End If

        ' JobRef1 to JobRef6 go out as NVarChar 100 each, with no empty-to-NULL mapping.
        wCommand.Parameters.Add("@JobRef1", SqlDbType.NVarChar, 100).Value = _JobRef1
        wCommand.Parameters.Add("@JobRef2", SqlDbType.NVarChar, 100).Value = _JobRef2
        wCommand.Parameters.Add("@JobRef3", SqlDbType.NVarChar, 100).Value = _JobRef3
        wCommand.Parameters.Add("@JobRef4", SqlDbType.NVarChar, 100).Value = _JobRef4
        wCommand.Parameters.Add("@JobRef5", SqlDbType.NVarChar, 100).Value = _JobRef5
        wCommand.Parameters.Add("@JobRef6", SqlDbType.NVarChar, 100).Value = _JobRef6
        ' PropertyID goes out as it stands, 0 included, with no NULL mapping.
        wCommand.Parameters.Add("@PropertyID", SqlDbType.Int).Value = _PropertyID

        ' The default is written back to the field so the object matches the stored row. Update
        ' has no such default and sends Status as it is.
        If String.IsNullOrEmpty(_Status) Then _Status = "Active"
        ' After the default above, Status is never empty here. For example, a new job with no
        ' status is stored as "Active", and the object is left holding "Active" too.
        wCommand.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = _Status
        ' Add sends no @InvoiceFileName. Only Update and UpdateInvoiceFileName write the invoice
        ' file name.
        wCommand.Parameters.Add("@QuotationValidDays", SqlDbType.Int).Value = _QuotationValidDays

        Try
            ' If Open fails, wTrans is still Nothing, so the Catch skips Rollback but still sets
            ' Id to 0. A folder made earlier by CreateJobFolder stays on disk.
            wConn.Open()

            ' Everything from here to the Commit shares this one transaction: the header, the job
            ' files and the sections.
            wTrans = wConn.BeginTransaction

            wCommand.Transaction = wTrans

            ' The command is bound to the transaction above. SqlClient requires this once a
            ' transaction is open on the connection.
            Dim wResponseCode As Integer = wCommand.ExecuteNonQuery()

            ' ExecuteNonQuery returns the rows affected, or -1 when the procedure runs with
            ' NOCOUNT on. Any value below 1 is treated as a failed insert and rolls everything
            ' back, so uspInsertJobHeader must report its row count.
            If wResponseCode < 1 Then
                ' This is thrown inside the Try, so it reaches the same Catch as a database error:
                ' the transaction is rolled back and Id is set back to 0.
                Throw New Exception("Record Not Added - Response Code " & wResponseCode.ToString)
            Else

                ''Job Data Entry Files Tab

                'Delete All Job Files
                DeleteJobFiles(wConn, wTrans, Id, 0)

                'Write All Job Files
                AddJobFiles(wConn, wTrans, "In", Id, 0, FilesIn, TypeOfJob)

                ' Sections with ID 0 are inserted. Sections flagged RecDeleted are deleted and
                ' left out of the rebuilt list. The rest are updated. The list is then replaced by
                ' the objects the add and update calls return, and all of these calls get the same
                ' connection and transaction as the header.
                If _JobSections IsNot Nothing Then
                    ' A new list is built because assigning to the For Each variable below does
                    ' not change the item held in _JobSections.
                    Dim wNewJobSectionsList = New List(Of JobSection)
                    For Each wJobSection In _JobSections
                        ' An ID of 0 marks a section that has never been saved. Such a section is
                        ' added even if it is flagged RecDeleted, because that flag is checked
                        ' only for sections that already have an ID.
                        If wJobSection.ID = 0 Then
                            ' The section that AddJobSection returns replaces the loop variable,
                            ' so the rebuilt list holds the saved object rather than the one that
                            ' was passed in.
                            wJobSection = AddJobSection(wConn, wTrans, _OrgID, _ClientPersonID, _ID, wJobSection,
                                                                   _TypeOfJob, _ISOCurrencyCode, _BaseISOCurrencyCode, _ClientSectionID, pUserID, pEnableMeasurements)
                            wNewJobSectionsList.Add(wJobSection)
                        Else
                            If wJobSection.RecDeleted Then
                                ' A deleted section is not added to the new list, so after a
                                ' successful Add it no longer appears in JobSections.
                                DeleteJobSection(wConn, wTrans, wJobSection, _TypeOfJob)
                            Else
                                wJobSection = UpdateJobSection(wConn, wTrans, _OrgID, _ClientPersonID, _ID, wJobSection, _TypeOfJob, _ISOCurrencyCode, _BaseISOCurrencyCode)
                                wNewJobSectionsList.Add(wJobSection)
                            End If
                        End If
                    Next
                    ' The list is swapped in before Commit. If the commit then fails, the object
                    ' keeps the rebuilt list even though the rows were rolled back.
                    _JobSections = wNewJobSectionsList
                End If

                ' The history record carries the client, third party, job and user. It is written
                ' through AddHistoryRecord with gConn and Nothing for the second and third
                ' arguments, and not through wConn and wTrans.
                Dim wHistoryEvent As New HistoryEvent With {
                    .OrgId = _OrgID,
                    .ThirdPartyID = _ClientPersonID,
                    .JobID = _ID,
                    .UserID = pUserID
                    }

                ' There is no "B" case here, so a booking is logged as "New Job Added" with entry
                ' type "J", while Delete logs it as "B".
                Select Case _TypeOfJob
                    ' For example, type "V" with ID 42 and Ref "A1" logs "Sale Added ID-42 Ref-A1"
                    ' with entry type "V".
                    Case "V"
                        wHistoryEvent.Narrative = "Sale Added ID-" & _ID.ToString & " Ref-" & _Ref
                        wHistoryEvent.TypeofEntry = "V"

                    Case "Q"
                        wHistoryEvent.Narrative = "New Quotation Added ID-" & _ID.ToString & " Ref-" & _Ref
                        wHistoryEvent.TypeofEntry = "Q"
                    Case "X"
                        wHistoryEvent.Narrative = "New Contract Added ID-" & _ID.ToString & " Ref-" & _Ref
                        wHistoryEvent.TypeofEntry = "X"
                    Case Else
                        wHistoryEvent.Narrative = "New Job Added ID-" & _ID.ToString & " Ref-" & _Ref
                        wHistoryEvent.TypeofEntry = "J"
                End Select
                ' This is written before Commit. An exception from the history call lands in the
                ' Catch below and rolls back the whole insert.
                wHistoryEvent.AddHistoryRecord(gConn, Nothing, Nothing, gUser.ID)
                'wHistoryEvent Destroyed
                wHistoryEvent = Nothing

                'Technically, If Sections FAILED. we should Delete the Header
                wTrans.Commit()
            End If
        Catch wEX As Exception
            ' _ID is reset so the object does not keep a number that has no saved row.
            If wTrans IsNot Nothing Then wTrans.Rollback()
            ' The catch resets only the ID. JobDir still holds the folder path that
            ' CreateJobFolder set, and Status keeps any "Active" default.
            _ID = 0
            ' A bare Throw keeps the original exception and its stack trace for the caller.
            Throw
        Finally
            ' Finally runs on both success and failure. It closes the connection and disposes the
            ' transaction and command, so no connection is left open either way.
            wConn.Close()
            wConn.Dispose()
            wConn = Nothing
            ' The transaction is disposed only if it was started, which matches the Nothing check
            ' in the Catch.
            If wTrans IsNot Nothing Then wTrans.Dispose()
            wTrans = Nothing
            wCommand.Dispose()
            wCommand = Nothing
        End Try
        ' This is reached only on success. Failures rethrow, so callers never get a 0 back from
        ' here.
        Return Id
    End Function

    ''' <summary>
    ''' Builds the folder path from the install path, client and ID. Only type "Q" gets a
    ''' "Quotation" folder; every other type gets a "Job" folder. Example: pInsightPath
    ''' "D:\Insight", OrgID "C001", ID 42 and type "X" give "D:\Insight\Client C001\Job 42". An
    ''' existing folder is reused, and JobDir is always set to its full path. An empty pInsightPath
    ''' returns without touching JobDir.
    ''' </summary>
    Public Sub CreateJobFolder(pUserid As String, pInsightPath As String, pType As String)
        ' Any error from DirectoryInfo, such as an invalid path or denied access, is rethrown to
        ' the caller. Add lets it stop the insert before the database is touched, while Read
        ' swallows it.
        Try
            If String.IsNullOrEmpty(pInsightPath) Then
                Exit Sub
            End If
            Dim wJobFolder As String
            ' Add and Read pass the Char type, which VB widens to a one-character string, so "Q"
            ' matches here.
            If pType = "Q" Then
                wJobFolder = pInsightPath & "\Client " & _OrgID & "\Quotation " & _ID.ToString
            Else
                wJobFolder = pInsightPath & "\Client " & _OrgID & "\Job " & _ID.ToString
            End If

            ' DirectoryInfo.Create also makes any missing parent folders. For example, a "Client
            ' C001" folder is created along with "Job 42" when it does not exist yet.
            Dim wDirInfo As New DirectoryInfo(wJobFolder)
            If Not (wDirInfo.Exists) Then
                wDirInfo.Create()
            End If
            ' FullName gives the absolute, normalised path. Add stores it as @JobDir and Read
            ' keeps it on the object.
            _JobDir = wDirInfo.FullName
        Catch wex As Exception
            Throw
        End Try
    End Sub
    ''' <summary>
    ''' DirectoryInfo.Delete without the recursive flag removes only an empty folder. A folder that
    ''' still holds files raises an IOException, which the inner Catch swallows, so job files are
    ''' never removed here. Nothing or an empty string exits before any file system call.
    ''' </summary>
    Private Sub DeleteJobFolder(pFolder As String)
        ' The outer and inner Try blocks only rethrow. The one real catch is the empty one around
        ' Delete below.
        Try
            ' In VB, a string compared with Nothing also matches "", so an empty JobDir exits here
            ' too.
            If pFolder = Nothing Then
                Exit Sub
            End If
            Try
                Dim wDirInfo As New DirectoryInfo(pFolder)
                ' A folder that does not exist is skipped without error, so calling this for a job
                ' that never had a folder is harmless.
                If wDirInfo.Exists Then
                    Try
                        wDirInfo.Delete()
                    Catch
                        'we will leave the folder & its content intact
                    End Try
                End If
            Catch wEx As Exception
                Throw
            End Try
        Catch wex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Deletes the job through uspDeleteJob and passes pRemoveFromDatabase through to it. Sections
    ''' are deleted first, on the same transaction, only when that flag is set. Returns 0 on
    ''' success; any failure rolls back and rethrows.
    ''' </summary>
    Public Function Delete(pUserID As String, DeleteFolder As Boolean, pBeingConvertedToJob As Boolean, pRemoveFromDatabase As Boolean) As Integer

        ' The outer Try only rethrows. Errors from Open or BeginTransaction surface from here
        ' without any rollback, because the inner Try has not started yet.
        Try
            ' Unlike Add, this method opens the connection and starts the transaction before the
            ' parameters are built.
            Dim wConn As New System.Data.SqlClient.SqlConnection(gConn)
            wConn.Open()
            Dim wTrans As SqlTransaction = wConn.BeginTransaction
            Dim wCommand As SqlCommand = wConn.CreateCommand
            wCommand.Transaction = wTrans

            wCommand.Parameters.Add("@ID", SqlDbType.Int).Value = _ID
            ' The bit is passed straight to uspDeleteJob. The same flag decides whether the
            ' sections are deleted first on this transaction.
            wCommand.Parameters.Add("@RemoveFromDatabase", SqlDbType.Bit).Value = pRemoveFromDatabase

            ' The user ID is sent to the procedure, while the history record below uses gUser.ID
            ' rather than pUserID.
            wCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
            If _DeletedReason = Nothing Then
                wCommand.Parameters.Add("@DeletedReason", SqlDbType.NVarChar, 255).Value = DBNull.Value
            Else
                wCommand.Parameters.Add("@DeletedReason", SqlDbType.NVarChar, 255).Value = _DeletedReason
            End If
            wCommand.CommandText = "uspDeleteJob"
            wCommand.CommandType = CommandType.StoredProcedure
            Try
                ' Sections are deleted only when the job is being removed from the database and a
                ' section list has been loaded. Without a Read beforehand, JobSections is Nothing
                ' and no sections are deleted here.
                If pRemoveFromDatabase = True And _JobSections IsNot Nothing Then
                    For Each wJobSection In _JobSections
                        ' Each section is deleted with the job type, on the same connection and
                        ' transaction, before the header procedure runs.
                        DeleteJobSection(wConn, wTrans, wJobSection, _TypeOfJob)
                    Next
                End If

                ' The row count is not checked here, unlike in Add. A delete that matches no row
                ' still goes on to commit and returns 0.
                wCommand.ExecuteNonQuery()
                ' The folder step runs before Commit and its errors are ignored, so the folder is
                ' already gone if the commit later fails. Only an empty folder is removed.
                If DeleteFolder Then
                    'Delete Physical Folder
                    Try
                        ' Both JobDir being Nothing and a folder that still holds files leave the
                        ' folder in place without an error.
                        DeleteJobFolder(_JobDir)
                    Catch
                    End Try
                End If

                ' When pBeingConvertedToJob is set, no deletion history is written.
                If pBeingConvertedToJob = False Then
                    'wHistoryEvent Instantiated
                    Dim wHistoryEvent = New HistoryEvent With {
                    .OrgId = _OrgID,
                    .JobID = _ID,
                    .UserID = gUser.ID
                    }

                    ' For example, type "B" with ID 7 and Ref "R" logs "Booking Deleted ID-7
                    ' Ref-R" with entry type "B".
                    Select Case _TypeOfJob
                        Case "V"
                            wHistoryEvent.Narrative = "Sale Deleted ID-" & _ID.ToString & " Ref-" & _Ref
                            wHistoryEvent.TypeofEntry = "V"
                        Case "Q"
                            wHistoryEvent.Narrative = "Quotation Deleted ID-" & _ID.ToString & " Ref-" & _Ref
                            wHistoryEvent.TypeofEntry = "Q"
                        Case "X"
                            wHistoryEvent.Narrative = "Contract Deleted ID-" & _ID.ToString & " Ref-" & _Ref
                            wHistoryEvent.TypeofEntry = "X"
                        Case "B"
                            wHistoryEvent.Narrative = "Booking Deleted ID-" & _ID.ToString & " Ref-" & _Ref
                            wHistoryEvent.TypeofEntry = "B"
                        Case Else
                            wHistoryEvent.Narrative = "Job Deleted ID-" & _ID.ToString & " Ref-" & _Ref
                            ' Unmatched types are logged with gDefaultJobType, not the fixed "J"
                            ' that Add uses.
                            wHistoryEvent.TypeofEntry = gDefaultJobType

                    End Select
                    wHistoryEvent.AddHistoryRecord(gConn, Nothing, Nothing, gUser.ID)

                    'wHistoryEvent Destroyed
                    wHistoryEvent = Nothing

                End If
                ' Commit runs after the history record has been written, so a history failure
                ' rolls back both the section and header deletes.
                wTrans.Commit()
            Catch ex As Exception
                ' wTrans is always set by this point, because BeginTransaction ran before this
                ' Try, so no Nothing check is needed here.
                wTrans.Rollback()
                Throw
            Finally
                wConn.Close()
                wConn.Dispose()
                wConn = Nothing
                wTrans.Dispose()
                wTrans = Nothing
                wCommand.Dispose()
                wCommand = Nothing
            End Try
        Catch wex As Exception
            Throw
        End Try
        'return 0- OK
        Return 0
    End Function

    ''' <summary>
    ''' Saves the loaded job back and returns the row count from uspUpdateJobHeader. The header
    ''' update, file replacement, payment update and optional section changes all run on one
    ''' transaction and commit together. Any failure rolls back and rethrows. Unlike Add, Update
    ''' sends InvoiceFileName, sends Status without a default, and sends neither InvoiceNumber nor
    ''' ConfirmedEntry.
    ''' </summary>
    Public Function Update(pUserID As String, pInsightPath As String, pUpdateJobSections As Boolean, pEnableMeasurements As Boolean) As Integer

        Dim wConn As New System.Data.SqlClient.SqlConnection(gConn)
        Dim wTrans As SqlTransaction = Nothing

        ' The parameters are built before the connection opens. CommandText, CommandType and
        ' Transaction are set later, inside the Try.
        Dim wCommand As SqlCommand = wConn.CreateCommand
        wCommand.Parameters.Add("@ID", SqlDbType.Int).Value = _ID
        wCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = _BranchID
        wCommand.Parameters.Add("@Ref", SqlDbType.NVarChar, 1024).Value = _Ref
        ' Changing TypeOfJob and then calling Update stores the new type. The folder is not
        ' renamed, because Update does not call CreateJobFolder.
        wCommand.Parameters.Add("@TypeOfJob", SqlDbType.NChar, 1).Value = _TypeOfJob
        ' JobDir is stored as it stands. Update does not create or move the folder.
        wCommand.Parameters.Add("@JobDir", SqlDbType.NVarChar, 2048).Value = _JobDir
        wCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        wCommand.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = _Notes
        wCommand.Parameters.Add("@UnitBilling", SqlDbType.NChar, 1).Value = _UnitBilling
        wCommand.Parameters.Add("@PaymentStatus", SqlDbType.NChar, 1).Value = _PaymentStatus
        wCommand.Parameters.Add("@ClientJobRef", SqlDbType.NVarChar, 80).Value = _OrgJobRef

        ' The same empty-to-NULL rule as in Add applies to the client, third party and contact
        ' IDs.
        If _OrgID = Nothing Then
            wCommand.Parameters.Add("@ClientID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@ClientID", SqlDbType.NVarChar, 10).Value = _OrgID
        End If
        If _ClientPersonID = Nothing Then
            wCommand.Parameters.Add("@ClientPersonID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@ClientPersonID", SqlDbType.NVarChar, 10).Value = _ClientPersonID
        End If
        If _ContactID = Nothing Then
            wCommand.Parameters.Add("@ContactID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@ContactID", SqlDbType.NVarChar, 10).Value = _ContactID
        End If
        ' The same NULL-placeholder pattern as in Add: unset dates stay NULL, and set dates
        ' replace the placeholder through IndexOf.
        wCommand.Parameters.Add("@DateReceived", SqlDbType.DateTime).Value = DBNull.Value
        wCommand.Parameters.Add("@DateCompleted", SqlDbType.DateTime).Value = DBNull.Value
        If _DateReceived <> Nothing Then
            wCommand.Parameters(wCommand.Parameters.IndexOf("@DateReceived")).Value = _DateReceived
        End If

        If _DateCompleted <> Nothing Then
            wCommand.Parameters(wCommand.Parameters.IndexOf("@DateCompleted")).Value = _DateCompleted
        End If
        wCommand.Parameters.Add("@Source", SqlDbType.NVarChar, 20).Value = _Source
        wCommand.Parameters.Add("@NumberOfLanguages", SqlDbType.Int).Value = _NumberOfLanguages
        wCommand.Parameters.Add("@WordCount", SqlDbType.Int).Value = _WordCount

        wCommand.Parameters.Add("@Deadline", SqlDbType.DateTime).Value = DBNull.Value
        If _Deadline <> Nothing Then
            wCommand.Parameters(wCommand.Parameters.IndexOf("@Deadline")).Value = _Deadline
        End If

        wCommand.Parameters.Add("@SubjectMatter", SqlDbType.NVarChar, 100).Value = _SubjectMatter
        wCommand.Parameters.Add("@TypeOfDocument", SqlDbType.NVarChar, 100).Value = _TypeOfDocument
        wCommand.Parameters.Add("@VATNumber", SqlDbType.NVarChar, 15).Value = _VATNumber
        ' The decimal is sent without set precision or scale, just as in Add.
        wCommand.Parameters.Add("@VATRate", SqlDbType.Decimal).Value = _VATRate
        wCommand.Parameters.Add("@NonVAT", SqlDbType.NChar, 1).Value = If(_NonVat = True, "Y", "N")
        wCommand.Parameters.Add("@ECSupply", SqlDbType.NChar, 1).Value = If(_ECSupply = True, "Y", "N")
        wCommand.Parameters.Add("@SaleType", SqlDbType.NVarChar, 50).Value = _SaleType
        ' The invoice date comes from InvoiceDetails. An unset date, Date.MinValue, stays NULL.
        wCommand.Parameters.Add("@InvoiceDate", SqlDbType.DateTime).Value = DBNull.Value
        If _InvoiceDetails.Date <> Nothing Then
            wCommand.Parameters(wCommand.Parameters.IndexOf("@InvoiceDate")).Value = _InvoiceDetails.Date
        End If
        wCommand.Parameters.Add("@AdjustmentType", SqlDbType.NChar, 1).Value = _AdjustmentType
        wCommand.Parameters.Add("@Department", SqlDbType.NVarChar, 50).Value = _Department
        wCommand.Parameters.Add("@Flag", SqlDbType.NChar, 1).Value = _Flag
        If _JobOwner = Nothing Then
            wCommand.Parameters.Add("@JobOwner", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@JobOwner", SqlDbType.NVarChar, 10).Value = _JobOwner
        End If
        ' A LinkedJobID of 0 is stored as NULL, so clearing the link on the object and then
        ' calling Update removes it in the database.
        If _LinkedJobID = 0 Then
            wCommand.Parameters.Add("@LinkedJobID", SqlDbType.Int).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@LinkedJobID", SqlDbType.Int).Value = _LinkedJobID
        End If
        wCommand.Parameters.Add("@PaymentTerms", SqlDbType.Int).Value = _PaymentTerms
        ' The currency codes are NVarChar 3 here but NChar 3 in Add. A longer code is sent as it
        ' stands and left to SqlClient and the database to handle.
        wCommand.Parameters.Add("@ISOCurrencyCode", SqlDbType.NVarChar, 3).Value = _ISOCurrencyCode
        wCommand.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NVarChar, 3).Value = _BaseISOCurrencyCode
        If _StaffID = Nothing Then
            wCommand.Parameters.Add("@StaffID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@StaffID", SqlDbType.NVarChar, 10).Value = _StaffID
        End If
        ' Billing and inspection dates are saved here as part of the full header.
        ' UpdateBillingDates and UpdateInspectionDates can save them on their own.
        If _LastBillingDate = Nothing Then
            wCommand.Parameters.Add("@LastBillingDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@LastBillingDate", SqlDbType.DateTime).Value = _LastBillingDate
        End If

        If _NextBillingDate = Nothing Then
            wCommand.Parameters.Add("@NextBillingDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@NextBillingDate", SqlDbType.DateTime).Value = _NextBillingDate
        End If

        If _LastInspectionDate = Nothing Then
            wCommand.Parameters.Add("@LastInspectionDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@LastInspectionDate", SqlDbType.DateTime).Value = _LastInspectionDate
        End If

        If _NextInspectionDate = Nothing Then
            wCommand.Parameters.Add("@NextInspectionDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@NextInspectionDate", SqlDbType.DateTime).Value = _NextInspectionDate
        End If
        ' An Integer compared with Nothing is compared with 0, so this is the same test as in Add.
        If _ClientSectionID = Nothing Then
            ' Zero is stored as NULL, matching the mapping in Add and the 0 fallback in Read.
            wCommand.Parameters.Add("@ClientSectionID", SqlDbType.Int).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@ClientSectionID", SqlDbType.Int).Value = _ClientSectionID
        End If

        wCommand.Parameters.Add("@JobRef1", SqlDbType.NVarChar, 100).Value = _JobRef1
        wCommand.Parameters.Add("@JobRef2", SqlDbType.NVarChar, 100).Value = _JobRef2
        wCommand.Parameters.Add("@JobRef3", SqlDbType.NVarChar, 100).Value = _JobRef3
        wCommand.Parameters.Add("@JobRef4", SqlDbType.NVarChar, 100).Value = _JobRef4
        wCommand.Parameters.Add("@JobRef5", SqlDbType.NVarChar, 100).Value = _JobRef5
        wCommand.Parameters.Add("@JobRef6", SqlDbType.NVarChar, 100).Value = _JobRef6
        wCommand.Parameters.Add("@PropertyID", SqlDbType.Int).Value = _PropertyID

        ' InvoiceFileName is sent as it stands, with Nothing passed through as the parameter
        ' value. UpdateInvoiceFileName, by contrast, maps Nothing or "" to DBNull.
        wCommand.Parameters.Add("@InvoiceFileName", SqlDbType.NVarChar, 250).Value = _InvoiceDetails.InvoiceFileName
        ' Status has no default here. A job whose Status is Nothing or "" is sent that way, unlike
        ' in Add, which stores "Active".
        wCommand.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = _Status

        wCommand.Parameters.Add("@QuotationValidDays", SqlDbType.Int).Value = _QuotationValidDays

        ' This holds the row count from the header update, which is the method's return value on
        ' success.
        Dim wRecsaffected As Integer
        Try


            ' Open and BeginTransaction are inside the Try. If either one fails, wTrans stays
            ' Nothing and the Catch skips the rollback.
            wConn.Open()
            wTrans = wConn.BeginTransaction

            wCommand.CommandText = "uspUpdateJobHeader"
            wCommand.CommandType = CommandType.StoredProcedure
            wCommand.Transaction = wTrans
            ' The count is not checked. When no header row matches, the files, payments and
            ' sections are still written and committed, and 0 is returned.
            wRecsaffected = wCommand.ExecuteNonQuery()

            ''Job Data Entry Files Tab

            'Delete All Job Files
            DeleteJobFiles(wConn, wTrans, Id, 0)

            'Write All Job Files
            AddJobFiles(wConn, wTrans, "In", Id, 0, FilesIn, TypeOfJob)

            ' This runs after the job files have been deleted and re-added in full on the same
            ' transaction, so a failure in any step undoes them all. The payment list is replaced
            ' by what UpdateJobPayments returns.
            _JobPayments = UpdateJobPayments(wConn, wTrans, _ID, _JobPayments, _ISOCurrencyCode, _BaseISOCurrencyCode)


            ' When this is False, sections are left untouched, including any flagged RecDeleted.
            If pUpdateJobSections Then
                ' A Nothing list leaves sections untouched even when pUpdateJobSections is True.
                If _JobSections IsNot Nothing Then
                    Dim wNewJobSectionsList = New List(Of JobSection)
                    For Each wJobSection In _JobSections
                        ' As in Add, ID 0 means a new section, so it is inserted even if it is
                        ' flagged RecDeleted.
                        If wJobSection.ID = 0 Then
                            wJobSection = AddJobSection(wConn, wTrans, _OrgID, _ClientPersonID, _ID, wJobSection,
                                                                       _TypeOfJob, _ISOCurrencyCode, _BaseISOCurrencyCode, _ClientSectionID, pUserID, pEnableMeasurements)
                            wNewJobSectionsList.Add(wJobSection)
                        Else
                            If wJobSection.RecDeleted Then
                                DeleteJobSection(wConn, wTrans, wJobSection, _TypeOfJob)
                            Else
                                ' Updated sections are passed the client, third party, job ID and
                                ' both currency codes, so changes to these on the header reach
                                ' each section too.
                                wJobSection = UpdateJobSection(wConn, wTrans, _OrgID, _ClientPersonID, _ID, wJobSection, _TypeOfJob, _ISOCurrencyCode, _BaseISOCurrencyCode)
                                wNewJobSectionsList.Add(wJobSection)
                            End If
                        End If
                    Next
                    ' The list is replaced before Commit, so if Commit fails the object already
                    ' shows the rebuilt sections.
                    _JobSections = wNewJobSectionsList
                End If
            End If

            ' The commit covers the header, file, payment and section changes together.
            wTrans.Commit()

        Catch ex As Exception
            ' Rollback runs only when a transaction was started. Otherwise the exception came from
            ' Open or BeginTransaction.
            If wTrans IsNot Nothing Then wTrans.Rollback()
            wRecsaffected = -1
            Throw
        Finally
            wConn.Close()
            wConn.Dispose()
            wConn = Nothing
            If wTrans IsNot Nothing Then wTrans.Dispose()
            wTrans = Nothing
            wCommand.Dispose()
            wCommand = Nothing
        End Try

        ' This is reached only after a successful commit, because every failure path rethrows.
        Return wRecsaffected
    End Function

    ''' <summary>
    ''' Runs on its own connection with no transaction and returns the rows affected. Unset dates
    ''' are sent as NULL.
    ''' </summary>
    Public Function UpdateBillingDates() As Integer
        ' Only the ID and the two billing dates are sent, so the rest of the header in the
        ' database is left as it is.
        Dim wConn As New System.Data.SqlClient.SqlConnection(gConn)
        Dim wCommand As SqlCommand = wConn.CreateCommand

        wCommand.Parameters.Add("@ID", SqlDbType.Int).Value = _ID

        ' For example, a LastBillingDate left at Nothing is sent as NULL, while any set date is
        ' sent as the date itself.
        If _LastBillingDate = Nothing Then
            wCommand.Parameters.Add("@LastBillingDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@LastBillingDate", SqlDbType.DateTime).Value = _LastBillingDate
        End If

        If _NextBillingDate = Nothing Then
            wCommand.Parameters.Add("@NextBillingDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@NextBillingDate", SqlDbType.DateTime).Value = _NextBillingDate
        End If

        Try
            wConn.Open()

            wCommand.CommandText = "uspUpdateJobBillingDates"
            wCommand.CommandType = CommandType.StoredProcedure

            ' The rows-affected count is returned from inside the Try. Finally still closes and
            ' disposes the connection and command before the value reaches the caller.
            Return wCommand.ExecuteNonQuery()

        Catch ex As Exception
            UpdateBillingDates = -1
            Throw
        Finally
            wConn.Close()
            wConn.Dispose()
            wConn = Nothing
            wCommand.Dispose()
            wCommand = Nothing
        End Try

    End Function
    ''' <summary>
    ''' Runs on its own connection with no transaction and returns the rows affected. Unset dates
    ''' are sent as NULL.
    ''' </summary>
    Public Function UpdateInspectionDates() As Integer
        ' Works like UpdateBillingDates: only the ID and the two inspection dates go to
        ' uspUpdateJobInspectionDates.
        Dim wConn As New System.Data.SqlClient.SqlConnection(gConn)
        Dim wCommand As SqlCommand = wConn.CreateCommand


        wCommand.Parameters.Add("@ID", SqlDbType.Int).Value = _ID


        If _LastInspectionDate = Nothing Then
            wCommand.Parameters.Add("@LastInspectionDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@LastInspectionDate", SqlDbType.DateTime).Value = _LastInspectionDate
        End If

        If _NextInspectionDate = Nothing Then
            wCommand.Parameters.Add("@NextInspectionDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@NextInspectionDate", SqlDbType.DateTime).Value = _NextInspectionDate
        End If

        Try
            wConn.Open()

            wCommand.CommandText = "uspUpdateJobInspectionDates"
            wCommand.CommandType = CommandType.StoredProcedure

            ' The row count from the procedure is returned, and a failure rethrows after Finally
            ' has cleaned up.
            Return wCommand.ExecuteNonQuery()

        Catch ex As Exception
            UpdateInspectionDates = -1
            Throw
        Finally
            wConn.Close()
            wConn.Dispose()
            wConn = Nothing
            wCommand.Dispose()
            wCommand = Nothing
        End Try

    End Function
    Public Function UpdateLinkedJobsNextBillingDate() As Integer
        Dim wConn As New System.Data.SqlClient.SqlConnection(gConn)
        Dim wCommand As SqlCommand = wConn.CreateCommand

        ' The parameter here is named @JobID, not @ID as in the other single-purpose updates.
        wCommand.Parameters.Add("@JobID", SqlDbType.Int).Value = _ID

        If _NextBillingDate = Nothing Then
            wCommand.Parameters.Add("@NextBillingDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@NextBillingDate", SqlDbType.DateTime).Value = _NextBillingDate
        End If

        Try
            wConn.Open()

            wCommand.CommandText = "uspUpdateLinkedJobsNextBillingDate"
            wCommand.CommandType = CommandType.StoredProcedure

            ' The count is returned as the procedure reports it. No check is made on the number of
            ' linked rows.
            Return wCommand.ExecuteNonQuery()

        Catch ex As Exception
            UpdateLinkedJobsNextBillingDate = -1
            Throw
        Finally
            wConn.Close()
            wConn.Dispose()
            wConn = Nothing
            wCommand.Dispose()
            wCommand = Nothing
        End Try

    End Function

    ''' <summary>
    ''' A file name that is Nothing or empty is stored as NULL. Returns True on success; failures
    ''' rethrow.
    ''' </summary>
    Public Function UpdateInvoiceFileName() As Boolean
        ' Only the ID and the invoice file name are sent, so the rest of the header is not
        ' touched.
        Dim wConn As New System.Data.SqlClient.SqlConnection(gConn)
        Dim wCommand As SqlCommand = wConn.CreateCommand
        wCommand.Parameters.Add("@ID", SqlDbType.Int).Value = _ID
        ' In VB, = Nothing on a string also matches "", so an empty file name clears the stored
        ' value to NULL.
        If _InvoiceDetails.InvoiceFileName = Nothing Then
            wCommand.Parameters.Add("@InvoiceFileName", SqlDbType.NVarChar, 250).Value = DBNull.Value
        Else
            wCommand.Parameters.Add("@InvoiceFileName", SqlDbType.NVarChar, 250).Value = _InvoiceDetails.InvoiceFileName
        End If

        Try
            wConn.Open()
            wCommand.CommandText = "uspUpdateJobInvoiceFileName"
            wCommand.CommandType = CommandType.StoredProcedure
            ' The row count is ignored. The method returns True whether or not a row matched.
            wCommand.ExecuteNonQuery()
        Catch wEx As Exception
            Throw
        Finally
            wConn.Close()
            wConn.Dispose()
            wConn = Nothing
            wCommand.Dispose()
            wCommand = Nothing
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Loads the header by fixed column position from the first result of uspReadJob, so the
    ''' procedure's column order must not change. Columns 9 and 15 are not read. Fields that are set
    ''' only when their column is not NULL keep whatever value the object already held.
    ''' </summary>
    Public Sub Read(pUserID As String, pInsightPath As String)

        ' Read uses its own connection for the header and reuses the same connection for the file,
        ' section and payment readers below.
        Dim wConn As New System.Data.SqlClient.SqlConnection(gConn)
        Dim wCommand As SqlCommand = wConn.CreateCommand

        ' The current _ID is the lookup key, so it must be set before Read is called.
        wCommand.Parameters.Add("@ID", SqlDbType.Int).Value = _ID
        wCommand.CommandText = "uspReadJob"
        wCommand.CommandType = CommandType.StoredProcedure
        Try

            wConn.Open()
            ' The reader returns two result sets: the header row first, and then the rows that set
            ' PrePaymentAccuralExists.
            Dim wReader As SqlDataReader = wCommand.ExecuteReader

            ' When no row matches, the loop body never runs, so the header fields and LockUser
            ' keep their previous values. The second result set and the file, section and payment
            ' lists are still read.
            While wReader.Read

                ' The one-character column is read as a string and narrowed to a Char, keeping its
                ' first character.
                If Not wReader.IsDBNull(0) Then _TypeOfJob = CType(wReader.GetString(0), Char)
                If Not wReader.IsDBNull(1) Then _Ref = wReader.GetString(1)

                If Not wReader.IsDBNull(2) Then _OrgID = wReader.GetString(2)
                If Not wReader.IsDBNull(3) Then _ContactID = wReader.GetString(3)
                ' DateAdded is read here but never sent back by Add or Update.
                If Not wReader.IsDBNull(4) Then _DateAdded = wReader.GetDateTime(4)
                If Not wReader.IsDBNull(5) Then _DateReceived = wReader.GetDateTime(5)
                If Not wReader.IsDBNull(6) Then _DateCompleted = wReader.GetDateTime(6)
                ' The third party comes from column 7, after the contact, so the system-type check
                ' below sees the values just read.
                If Not wReader.IsDBNull(7) Then _ClientPersonID = wReader.GetString(7)
                ' This check comes after both column 2 and column 7 are read, since it needs both
                ' to be empty. When it applies, the literal is stored into both fields as it
                ' stands.
                If gSystemType = "4" And _ClientPersonID = Nothing And _OrgID = Nothing Then
                    _ClientPersonID = "SALES  001"
                    _ContactID = "SALES  001"
                End If

                ' The stored folder path is read here. A non-empty pInsightPath later replaces it
                ' with the path CreateJobFolder builds.
                If Not wReader.IsDBNull(8) Then _JobDir = wReader.GetString(8)
                If Not wReader.IsDBNull(10) Then _Notes = wReader.GetString(10)
                ' Unlike Notes, UnitBilling is cleared on NULL, so a value from an earlier Read
                ' does not survive.
                If Not wReader.IsDBNull(11) Then
                    _UnitBilling = CType(wReader.GetString(11), Char)
                Else
                    _UnitBilling = Nothing
                End If
                If Not wReader.IsDBNull(12) Then _LastBillingDate = wReader.GetDateTime(12)
                If Not wReader.IsDBNull(13) Then _NextBillingDate = wReader.GetDateTime(13)
                If Not wReader.IsDBNull(14) Then
                    _StaffID = wReader.GetString(14)
                Else
                    _StaffID = Nothing
                End If
                ' The file name goes into InvoiceDetails, which must not be Nothing when Read
                ' runs.
                If Not wReader.IsDBNull(16) Then
                    _InvoiceDetails.InvoiceFileName = wReader.GetString(16)
                Else
                    _InvoiceDetails.InvoiceFileName = Nothing
                End If
                If Not wReader.IsDBNull(17) Then
                    _PaymentStatus = CType(wReader.GetString(17), Char)
                Else
                    _PaymentStatus = Nothing
                End If
                If Not wReader.IsDBNull(18) Then _OrgJobRef = wReader.GetString(18) 'ClientRef
                ' NULL maps to "" for Source, SubjectMatter, TypeOfDocument and VATNumber, but to
                ' Nothing for SaleType and Department.
                If Not wReader.IsDBNull(20) Then
                    _Source = wReader.GetString(20)
                Else
                    _Source = ""
                End If
                If Not wReader.IsDBNull(21) Then
                    _NumberOfLanguages = wReader.GetInt32(21)
                Else
                    _NumberOfLanguages = 0
                End If
                If Not wReader.IsDBNull(22) Then
                    _WordCount = wReader.GetInt32(22)
                Else
                    _WordCount = 0
                End If
                If Not wReader.IsDBNull(23) Then _Deadline = wReader.GetDateTime(23)
                If Not wReader.IsDBNull(24) Then
                    _SubjectMatter = wReader.GetString(24)
                Else
                    _SubjectMatter = ""
                End If
                If Not wReader.IsDBNull(25) Then
                    _TypeOfDocument = wReader.GetString(25)
                Else
                    _TypeOfDocument = ""
                End If
                If Not wReader.IsDBNull(26) Then
                    _VATNumber = wReader.GetString(26)
                Else
                    _VATNumber = ""
                End If
                ' A NULL VAT rate is read as 0D, the same as a rate of zero.
                If Not wReader.IsDBNull(27) Then
                    _VATRate = wReader.GetDecimal(27)
                Else
                    _VATRate = Nothing
                End If
                If Not wReader.IsDBNull(28) Then
                    ' Only "Y" means True; any other value reads as False.
                    _NonVat = If(CType(wReader.GetString(28), Char) = "Y", True, False)
                Else
                    _NonVat = False
                End If
                If Not wReader.IsDBNull(29) Then
                    _ECSupply = If(CType(wReader.GetString(29), Char) = "Y", True, False)
                Else
                    _ECSupply = False
                End If
                If Not wReader.IsDBNull(30) Then
                    _SaleType = wReader.GetString(30)
                Else
                    _SaleType = Nothing
                End If
                ' Column 31 is skipped here and read later, into InvoiceDetails.Date.
                If Not wReader.IsDBNull(32) Then
                    _AdjustmentType = CType(wReader.GetString(32), Char)
                Else
                    ' A NULL adjustment type becomes a space, not Nothing (Chr 0).
                    _AdjustmentType = " "
                End If
                If Not wReader.IsDBNull(33) Then
                    _Department = wReader.GetString(33)
                Else
                    _Department = Nothing
                End If
                If Not wReader.IsDBNull(34) Then
                    _Flag = CType(wReader.GetString(34), Char)
                Else
                    _Flag = Nothing
                End If
                If Not wReader.IsDBNull(35) Then
                    _JobOwner = wReader.GetString(35)
                Else
                    _JobOwner = Nothing
                End If
                ' NULL becomes 0, which Add and Update send back as NULL, so a job with no link
                ' keeps that state through a round trip.
                If Not wReader.IsDBNull(36) Then
                    _LinkedJobID = wReader.GetInt32(36)
                Else
                    _LinkedJobID = 0
                End If

                ' The invoice number comes from column 19, read out of column order, and is
                ' cleared to Nothing when that column is NULL.
                If Not wReader.IsDBNull(19) Then
                    _InvoiceDetails.Number = wReader.GetInt32(19)
                Else
                    _InvoiceDetails.Number = Nothing
                End If

                ' A NULL invoice date sets Date.MinValue, which Add and Update send back as NULL.
                If Not wReader.IsDBNull(31) Then
                    _InvoiceDetails.Date = wReader.GetDateTime(31)
                Else
                    _InvoiceDetails.Date = Nothing
                End If

                If Not wReader.IsDBNull(37) Then
                    _PaymentTerms = wReader.GetInt32(37)
                Else
                    _PaymentTerms = Nothing
                End If

                If Not wReader.IsDBNull(38) Then
                    _ISOCurrencyCode = wReader.GetString(38)
                Else
                    ' A NULL currency falls back to gDefault_ISOCurrencyCode, and a NULL branch
                    ' (below) falls back to gDefaultBranchID.
                    _ISOCurrencyCode = gDefault_ISOCurrencyCode
                End If

                If Not wReader.IsDBNull(39) Then
                    _BaseISOCurrencyCode = wReader.GetString(39)
                Else
                    _BaseISOCurrencyCode = gDefault_ISOCurrencyCode
                End If

                ' A NULL branch is replaced by gDefaultBranchID, so a later Update stores that
                ' default in place of the NULL.
                If Not wReader.IsDBNull(40) Then
                    _BranchID = wReader.GetInt32(40)
                Else
                    _BranchID = gDefaultBranchID
                End If

                ' GetBoolean requires the column to be a bit. Any other column type throws an
                ' InvalidCastException here.
                If Not wReader.IsDBNull(41) Then
                    _Deleted = wReader.GetBoolean(41)
                Else
                    _Deleted = Nothing
                End If

                ' DeletedReason, DeletedUser and DeletedTime are all cleared when NULL, so a job
                ' that has not been deleted shows no deletion details.
                If Not wReader.IsDBNull(42) Then
                    _DeletedReason = wReader.GetString(42)
                Else
                    _DeletedReason = Nothing
                End If

                If Not wReader.IsDBNull(43) Then
                    _DeletedUser = wReader.GetString(43)
                Else
                    _DeletedUser = Nothing
                End If

                If Not wReader.IsDBNull(44) Then
                    _DeletedTime = wReader.GetDateTime(44)
                Else
                    _DeletedTime = Nothing
                End If


                ' A NULL client section becomes 0, matching the rule in Add and Update that stores
                ' 0 as NULL.
                If Not wReader.IsDBNull(45) Then
                    _ClientSectionID = wReader.GetInt32(45)
                Else
                    _ClientSectionID = 0
                End If
                ' JobRef1 to JobRef6 are set only when not NULL, so they keep any earlier values.
                If Not wReader.IsDBNull(46) Then _JobRef1 = wReader.GetString(46)
                If Not wReader.IsDBNull(47) Then _JobRef2 = wReader.GetString(47)
                If Not wReader.IsDBNull(48) Then _JobRef3 = wReader.GetString(48)
                If Not wReader.IsDBNull(49) Then _JobRef4 = wReader.GetString(49)
                If Not wReader.IsDBNull(50) Then _JobRef5 = wReader.GetString(50)
                If Not wReader.IsDBNull(51) Then _JobRef6 = wReader.GetString(51)

                If Not wReader.IsDBNull(52) Then _PropertyID = wReader.GetInt32(52)

                ' Status, QuotationValidDays and the inspection dates come from columns 53 to 56,
                ' the last columns read.
                If Not wReader.IsDBNull(53) Then _Status = wReader.GetString(53)
                If Not wReader.IsDBNull(54) Then _QuotationValidDays = wReader.GetInt32(54)
                If Not wReader.IsDBNull(55) Then _LastInspectionDate = wReader.GetDateTime(55)
                If Not wReader.IsDBNull(56) Then _NextInspectionDate = wReader.GetDateTime(56)

                ' This only records the caller on the object; no lock is taken in the database
                ' here. TryLock does that.
                _LockUser = pUserID
            End While

            'Next result
            wReader.NextResult()
            ' The flag is cleared first, so an empty second result leaves it False. Any row whose
            ' first column is above 0 sets it.
            PrePaymentAccuralExists = False
            ' When the second result has several rows, one value above 0 is enough. Later zero or
            ' NULL rows do not clear the flag.
            While wReader.Read
                ' A NULL in the first column is skipped and does not change the flag.
                If Not wReader.IsDBNull(0) Then
                    If wReader.GetInt32(0) > 0 Then
                        PrePaymentAccuralExists = True
                    End If
                End If

            End While
            ' The reader must be closed before the helpers below reuse wConn, because a connection
            ' cannot run a second command while a reader is open unless the connection string
            ' enables MARS.
            wReader.Close()

            'All Client Section  Job Files
            _FilesIn = ReadJobFiles(wConn, _ID, 0)

            'Read Job Sections
            _JobSections = ReadJobSections(wConn, _ID, _TypeOfJob)

            'Read Job Payments
            _JobPayments = ReadJobPayments(wConn, _ID)


        Catch ex As Exception
            Throw
        Finally
            ' Finally closes the connection even if one of the list readers throws, and the
            ' exception still reaches the caller.
            wConn.Close()
            wConn.Dispose()
            wConn = Nothing
            wCommand.Dispose()
            wCommand = Nothing
        End Try
        ' This runs after the connection is closed and ignores any failure, so Read still succeeds
        ' when the folder cannot be made. When a path is given, it replaces the JobDir just read
        ' from the database with the path built from the install path, client and ID.
        If Not String.IsNullOrEmpty(pInsightPath) Then
            ' The folder is rebuilt from the type, client and ID that were just read. For example,
            ' type "Q" with client "C001" and ID 42 gives a "Quotation 42" folder under "Client
            ' C001".
            Try
                CreateJobFolder(pUserID, pInsightPath, _TypeOfJob)
            Catch
            End Try
        End If


    End Sub

    ''' <summary>
    ''' Asks uspLockRecord to lock this job header and returns its return code. LockUser is set from
    ''' the output parameter, or Nothing when that is NULL.
    ''' </summary>
    Public Function TryLock(pUserID As String) As Integer
        ' This holds the return code that uspLockRecord reports through its output parameter,
        ' which is what the method returns.
        Dim wRetVal As Integer

        Dim wConn As New System.Data.SqlClient.SqlConnection(gConn)
        Dim wCommand As SqlCommand = wConn.CreateCommand
        ' This Text setting is replaced by StoredProcedure just before the call.
        wCommand.CommandType = CommandType.Text

        ' The lock is keyed by the record type "JobHeader" and this job's ID, and the entity name
        ' is NULL.
        wCommand.Parameters.Add("@RecordType", SqlDbType.NVarChar, 10).Value = "JobHeader"
        wCommand.Parameters.Add("@RecordID", SqlDbType.Int).Value = _ID
        wCommand.Parameters.Add("@EntityName", SqlDbType.NVarChar, 50).Value = DBNull.Value
        wCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        wCommand.Parameters.Add("@Returncode", SqlDbType.Int).Direction = ParameterDirection.Output
        ' The output size is 10 characters, the same as the user ID parameters elsewhere.
        wCommand.Parameters.Add("@LockUser", SqlDbType.NVarChar, 10).Direction = ParameterDirection.Output

        wCommand.CommandText = "uspLockRecord"
        wCommand.CommandType = CommandType.StoredProcedure
        Try
            wConn.Open()
            ' The output parameters are filled only after ExecuteNonQuery returns, so they are
            ' read after this call.
            wCommand.ExecuteNonQuery()

            wRetVal = CType(wCommand.Parameters.Item("@ReturnCode").Value, Integer)
            ' A NULL lock user from the procedure clears LockUser on the object. Any other value
            ' replaces it.
            If wCommand.Parameters.Item("@LockUser").Value Is DBNull.Value Then
                _LockUser = Nothing
            Else
                _LockUser = CType(wCommand.Parameters.Item("@LockUser").Value, String)
            End If

        Catch ex As Exception
            wRetVal = -1
            Throw
        Finally
            wConn.Close()
            wConn.Dispose()
            wConn = Nothing
            wCommand.Dispose()
            wCommand = Nothing
        End Try

        Return wRetVal
    End Function

    ''' <summary>
    ''' Releases the lock held on this job header through uspUnLockRecord and returns the
    ''' procedure's return code. No user ID is sent, so the lock is identified only by "JobHeader"
    ''' and this job's ID.
    ''' </summary>
    Public Function UnLock() As Integer
        Dim wRetVal As Integer
        Dim wConn As New System.Data.SqlClient.SqlConnection(gConn)
        Dim wCommand As SqlCommand = wConn.CreateCommand
        ' As in TryLock, this Text setting is replaced by StoredProcedure before the command runs.
        wCommand.CommandType = CommandType.Text
        wCommand.Parameters.Add("@RecordType", SqlDbType.NVarChar, 10).Value = "JobHeader"
        wCommand.Parameters.Add("@RecordID", SqlDbType.Int).Value = _ID
        wCommand.Parameters.Add("@EntityName", SqlDbType.NVarChar, 50).Value = DBNull.Value
        wCommand.Parameters.Add("@Returncode", SqlDbType.Int).Direction = ParameterDirection.Output

        wCommand.CommandText = "uspUnLockRecord"
        wCommand.CommandType = CommandType.StoredProcedure
        Try
            wConn.Open()
            ' The return code is read from the output parameter after the call. A failure rethrows
            ' before LockUser is cleared.
            wCommand.ExecuteNonQuery()

            wRetVal = CType(wCommand.Parameters.Item("@ReturnCode").Value, Integer)
            ' LockUser is cleared whatever return code comes back.
            _LockUser = Nothing
        Catch ex As Exception
            wRetVal = -1
            Throw
        Finally
            wConn.Close()
            wConn.Dispose()
            wConn = Nothing
            wCommand.Dispose()
            wCommand = Nothing
        End Try

        Return wRetVal
    End Function


    ''' <summary>
    ''' Returns True on success; any failure is rethrown.
    ''' </summary>
    Public Function Reconcile(pUserID As String) As Boolean

        ' Runs uspReconcileJob for this job ID and records the user ID, on its own connection and
        ' with no transaction.
        Dim wConn As New System.Data.SqlClient.SqlConnection(gConn)
        Dim wCommand As SqlCommand = wConn.CreateCommand
        wCommand.CommandText = "uspReconcileJob"
        wCommand.CommandType = CommandType.StoredProcedure
        wCommand.Parameters.Add("@ID", SqlDbType.Int).Value = _ID
        wCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        Try
            wConn.Open()
            ' No row count or return code is read, so the method returns True whenever the
            ' procedure completes without an error.
            wCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            wConn.Close()
            wConn.Dispose()
            wConn = Nothing
            wCommand.Dispose()
            wCommand = Nothing
        End Try

        Return True
    End Function

End Class
