' Holds one purchase order header with its detail lines and attached file records, and saves it
' through SQL Server stored procedures. AddUpdate and Copy can allocate a number and write history
' events. When asked, they also create or refresh a linked supplier expense. They then save the
' header and push each detail line and the file list over the same open connection. Read fills the
' header, lines and attachments from three result sets of one call, while TryLock and UnLock
' manage a record lock keyed by "PO" and the order ID. Delete removes the order and any linked
' expense together, and the smaller helpers take a caller's connection or open their own when
' given Nothing.
Imports System.Data.SqlClient
Imports System.IO
Imports SOLMELIN
Imports NorteVo

''' <summary>
''' An ID of 0 marks an order that has not been saved yet; AddUpdate replaces it with the next
''' number from the shared counter before anything is written.
''' </summary>
Public Class PurchaseOrder
    Private _ID As Integer
    Private _BranchID As Integer
    Private _Type As Char
    ''' <summary>
    ''' Compared with "9" in AddUpdate and Copy. A "9" marks the linked expense with payment status
    ''' "P" and any other value gives "O".
    ''' </summary>
    Private _Status As Char
    Private _PurchaseType As String
    Private _OrgID As String
    Private _ContactID As String
    Private _OurReference As String
    Private _YourReference As String
    Private _Description As String
    Private _TransactionDate As Date
    Private _DateAdded As Date
    Private _FOB As String
    Private _PaymentTerms As Integer
    Private _RequestedBy As String
    Private _ApprovedBy As String
    Private _ISOCurrencyCode As String
    Private _BaseISOCurrencyCode As String
    ''' <summary>
    ''' Zero means no job link. While it is non-zero, AddUpdate and Copy leave expenses alone, and a
    ''' zero is stored as NULL on save.
    ''' </summary>
    Private _LinkedJobID As Integer
    ''' <summary>
    ''' Zero means no linked expense. AddUpdate stores the ID of an expense it creates here before
    ''' the header is saved, and Delete also deletes that expense when the value is non-zero.
    ''' </summary>
    Private _LinkedExpenseID As Integer
    ''' <summary>
    ''' Set by Read to the reading user, set by TryLock from the procedure's output and cleared by
    ''' UnLock; it is never read from the header row.
    ''' </summary>
    Private _LockUser As String
    ''' <summary>
    ''' Rebuilt by CreatePurchaseOrderFolder as insight path + "\Supplier " + OrgID + "\Purchase
    ''' Order " + number, and Copy reads the old value before that rebuild overwrites it.
    ''' </summary>
    Private _PurchaseOrderDir As String
    Private _Notes As String
    ''' <summary>
    ''' When Nothing, AddUpdate and Copy save no detail lines; Read replaces it with a fresh list
    ''' before loading.
    ''' </summary>
    Private _PurchaseOrderDetails As List(Of PurchaseOrderDetail)
    ''' <summary>
    ''' When not Nothing, a save deletes every stored file row for the order and re-inserts this
    ''' list, so an empty list clears them all.
    ''' </summary>
    Private _Attachments As List(Of JobFiles)
    Public Property ID As Integer
        Get
            Return _ID
        End Get
        Set(value As Integer)
            _ID = value
        End Set
    End Property
    Public Property BranchID As Integer
        Get
            Return _BranchID
        End Get
        Set(value As Integer)
            _BranchID = value
        End Set
    End Property
    Public Property Type As Char
        Get
            Return _Type
        End Get
        Set(value As Char)
            _Type = value
        End Set
    End Property
    Public Property Status As Char
        Get
            Return _Status
        End Get
        Set(value As Char)
            _Status = value
        End Set
    End Property
    Public Property PurchaseType As String
        Get
            Return _PurchaseType
        End Get
        Set(value As String)
            _PurchaseType = value
        End Set
    End Property
    Public Property OrgID As String
        Get
            Return _OrgID
        End Get
        Set(value As String)
            _OrgID = value
        End Set
    End Property
    Public Property ContactID As String
        Get
            Return _ContactID
        End Get
        Set(value As String)
            _ContactID = value
        End Set
    End Property
    Public Property OurReference As String
        Get
            Return _OurReference
        End Get
        Set(value As String)
            _OurReference = value
        End Set
    End Property
    Public Property YourReference As String
        Get
            Return _YourReference
        End Get
        Set(value As String)
            _YourReference = value
        End Set
    End Property
    Public Property Description As String
        Get
            Return _Description
        End Get
        Set(value As String)
            _Description = value
        End Set
    End Property
    Public Property TransactionDate As Date
        Get
            Return _TransactionDate
        End Get
        Set(value As Date)
            _TransactionDate = value
        End Set
    End Property
    Public Property DateAdded As Date
        Get
            Return _DateAdded
        End Get
        Set(value As Date)
            _DateAdded = value
        End Set
    End Property
    Public Property FOB As String
        Get
            Return _FOB
        End Get
        Set(value As String)
            _FOB = value
        End Set
    End Property
    Public Property PaymentTerms As Integer
        Get
            Return _PaymentTerms
        End Get
        Set(value As Integer)
            _PaymentTerms = value
        End Set
    End Property
    Public Property RequestedBy As String
        Get
            Return _RequestedBy
        End Get
        Set(value As String)
            _RequestedBy = value
        End Set
    End Property
    Public Property ApprovedBy As String
        Get
            Return _ApprovedBy
        End Get
        Set(value As String)
            _ApprovedBy = value
        End Set
    End Property
    Public Property ISOCurrencyCode As String
        Get
            Return _ISOCurrencyCode
        End Get
        Set(value As String)
            _ISOCurrencyCode = value
        End Set
    End Property
    Public Property BaseISOCurrencyCode As String
        Get
            Return _BaseISOCurrencyCode
        End Get
        Set(value As String)
            _BaseISOCurrencyCode = value
        End Set
    End Property
    Public Property LinkedJobID As Integer
        Get
            Return _LinkedJobID
        End Get
        Set(value As Integer)
            _LinkedJobID = value
        End Set
    End Property

    Public Property LinkedExpenseID As Integer
        Get
            Return _LinkedExpenseID
        End Get
        Set(value As Integer)
            _LinkedExpenseID = value
        End Set
    End Property

    Public Property LockUser As String
        Get
            Return _LockUser
        End Get
        Set(value As String)
            _LockUser = value
        End Set
    End Property

    Public Property PurchaseOrderDir As String
        Get
            Return _PurchaseOrderDir
        End Get
        Set(value As String)
            _PurchaseOrderDir = value
        End Set
    End Property
    Public Property Notes As String
        Get
            Return _Notes
        End Get
        Set(value As String)
            _Notes = value
        End Set
    End Property

    Public Property PurchaseOrderDetails As List(Of PurchaseOrderDetail)
        Get
            Return _PurchaseOrderDetails
        End Get
        Set(value As List(Of PurchaseOrderDetail))
            _PurchaseOrderDetails = value
        End Set
    End Property

    Public Property Attachments As List(Of JobFiles)
        Get
            Return _Attachments
        End Get
        Set(value As List(Of JobFiles))
            _Attachments = value
        End Set
    End Property

    ''' <summary>
    ''' Saves header, detail lines and file rows and returns the order ID, newly allocated when ID
    ''' was 0. The totals are taken from the caller rather than summed from the lines, and pSupplier
    ''' only supplies the name and VAT number copied onto a linked expense. If the database phase
    ''' throws, ID is set back to 0 and the exception is rethrown.
    ''' </summary>
    Public Function AddUpdate(ByVal pUserID As String, ByVal pInsightPath As String, pSupplier As Org, pTotalNet As Decimal, pTotalVAT As Decimal,
                              pTotalGross As Decimal, ByVal pBankAccountID As Integer, ByVal pLinkExpenses As Boolean) As Integer
        'Returns the Record ID
        Dim _SqlConn As New SqlConnection(gConn)
        Dim oCmd As SqlCommand = _SqlConn.CreateCommand()
        oCmd.CommandText = "uspUpdatePurchaseOrderHeader"
        ' Remembers that the number was allocated in this call, because ID is no longer 0
        ' afterwards and OrgLastEntry is updated only for new orders.
        Dim isnewHeader As Boolean
        Dim PODetail As PurchaseOrderDetail

        If Me.ID = 0 Then
            isnewHeader = True
            ' Numbering and the history entry both happen before the header save and outside the
            ' try block that resets ID on failure.
            Me.ID = CommonFormsubs.GetNextNumber(MyEnums.Parm_LastPurchaseOrderNumber)
            'Add History Entry
            Dim herec As New HistoryEvent
            herec.OrgId = Me.OrgID
            ' The history event's JobID field carries the purchase order number here.
            herec.JobID = ID
            herec.UserID = pUserID
            herec.Narrative = "New Purchase Order Added ID-" & Me.ID.ToString & " Ref-" & Me.OurReference
            herec.TypeofEntry = "P"
            ' The entry's UserID is the caller's pUserID, while the record call itself is given
            ' the global user ID.
            herec.AddHistoryRecord(gConn, Nothing, Nothing, gUser.ID)
            herec = Nothing
        End If

        ' Expenses are created or refreshed only for orders with no job link, and only when the
        ' caller sets pLinkExpenses.
        If Me.LinkedJobID = 0 Then
            Dim ThisExpense As New Expense
            If pLinkExpenses Then
                ' No expense linked yet, so a new one is built wholly from the header and the
                ' caller's totals; its ID starts at 0 (the current LinkedExpenseID).
                If Me.LinkedExpenseID = 0 Then
                    'Add
                    ThisExpense.ID = LinkedExpenseID
                    ThisExpense.BranchID = _BranchID
                    ThisExpense.BankAccountID = pBankAccountID
                    ThisExpense.TypeOfExpense = "V"
                    ThisExpense.Ref = "Purchase Order " & Me.ID.ToString & " Ref-" & Me.OurReference
                    ThisExpense.SupplierID = Me.OrgID
                    ThisExpense.SupplierName = pSupplier.Name
                    ThisExpense.VATNumber = pSupplier.VATNo
                    ThisExpense.SupplierRef = Me.YourReference
                    ThisExpense.Notes = "Purchase Order " & Me.ID.ToString & " Ref-" & Me.OurReference
                    ThisExpense.InvoiceDate = Me.TransactionDate
                    ThisExpense.ValueNet = pTotalNet
                    ThisExpense.ValueVAT = pTotalVAT
                    ThisExpense.ValueGross = pTotalGross
                    ThisExpense.ISOCurrencyCode = _ISOCurrencyCode
                    ThisExpense.PurchaseType = _PurchaseType
                    ThisExpense.Department = ""
                    ' Status "9" gives payment status "P"; every other status, including an unset
                    ' Char, gives "O".
                    If _Status = "9" Then
                        ThisExpense.PaymentStatus = "P"
                    Else
                        ThisExpense.PaymentStatus = "O"
                    End If
                    ' The literal is midnight with no date part, which equals Date's default
                    ' value, the same value the update branch tests with = Nothing.
                    ThisExpense.PaymentDate = #12:00:00 AM#
                    ThisExpense.BankedDate = #12:00:00 AM#
                    ThisExpense.PaymentMethod = Nothing
                    ThisExpense.PaymentRef = Nothing
                    ThisExpense.AdjustmentType = " "
                    ThisExpense.Flag = Nothing
                    ' Saved with the global user and insight path rather than pUserID and
                    ' pInsightPath, and in the base currency passed here.
                    ThisExpense.AddUpdate(gUser.ID, gInsightPathCurrent, "Single", "Supplier", _BaseISOCurrencyCode, Nothing)
                    ' The ID the expense save leaves on ThisExpense becomes the link, so the
                    ' header parameters below send it instead of NULL.
                    _LinkedExpenseID = ThisExpense.ID
                Else        'LinkedExpenseID <> 0 so update 
                    ThisExpense.ID = LinkedExpenseID
                    ThisExpense.Read()
                    ThisExpense.BranchID = _BranchID
                    ThisExpense.BankAccountID = pBankAccountID
                    ThisExpense.PurchaseType = _PurchaseType
                    If ThisExpense.Ref = Nothing Then
                        ThisExpense.Ref = "Purchase Order " & Me.ID.ToString & " Ref-" & Me.OurReference
                    End If
                    ThisExpense.SupplierID = Me.OrgID
                    ThisExpense.SupplierName = pSupplier.Name
                    ThisExpense.VATNumber = pSupplier.VATNo
                    ThisExpense.SupplierRef = Me.YourReference
                    If ThisExpense.InvoiceDate = Nothing Then
                        ThisExpense.InvoiceDate = Me.TransactionDate
                    End If
                    ThisExpense.ValueNet = pTotalNet
                    ThisExpense.ValueVAT = pTotalVAT
                    ThisExpense.ValueGross = pTotalGross
                    ' Reaching status "9" sets "P" and fills PaymentMethod and the payment and
                    ' banked dates only where they are still empty; any other status sets "O" but
                    ' keeps dates already recorded.
                    If _Status = "9" Then
                        ThisExpense.PaymentStatus = "P"
                        If ThisExpense.PaymentMethod = Nothing Then
                            ' Substring(0, 1) of the literal stores just "O".
                            ThisExpense.PaymentMethod = ("O - Other").Substring(0, 1)
                        End If
                        If ThisExpense.PaymentDate = Nothing Then
                            ThisExpense.PaymentDate = Now
                            ThisExpense.BankedDate = Now
                        End If
                    Else
                        ThisExpense.PaymentStatus = "O"
                    End If
                    ThisExpense.AddUpdate(gUser.ID, gInsightPathCurrent, "Single", "Supplier", _BaseISOCurrencyCode, Nothing)
                End If
            End If

        End If

        ' The header parameters below are the same set that Copy sends, except that here @ID is
        ' this order's own number.
        oCmd.CommandType = CommandType.StoredProcedure

        oCmd.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID
        oCmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = Me.BranchID
        oCmd.Parameters.Add("@Type", SqlDbType.NChar, 1).Value = Me.Type
        oCmd.Parameters.Add("@Status", SqlDbType.NChar, 1).Value = Me.Status
        oCmd.Parameters.Add("@PurchaseType", SqlDbType.NVarChar, 50).Value = Me.PurchaseType

        ' With a String, = Nothing is true for both Nothing and "", so a missing or empty OrgID is
        ' stored as NULL; ContactID below works the same way.
        If Me.OrgID = Nothing Then
            oCmd.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            oCmd.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = Me.OrgID
        End If

        If Me.ContactID = Nothing Then
            oCmd.Parameters.Add("@ContactID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            oCmd.Parameters.Add("@ContactID", SqlDbType.NVarChar, 10).Value = Me.ContactID
        End If

        oCmd.Parameters.Add("@OurReference", SqlDbType.NVarChar, 50).Value = Me.OurReference
        oCmd.Parameters.Add("@YourReference", SqlDbType.NVarChar, 50).Value = Me.YourReference
        oCmd.Parameters.Add("@Description", SqlDbType.NVarChar, 2048).Value = Me.Description
        ' A default Date (year 1, midnight) is sent as NULL rather than as a real date.
        If Me.TransactionDate = Nothing Then
            oCmd.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            oCmd.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = Me.TransactionDate
        End If
        oCmd.Parameters.Add("@FOB", SqlDbType.NVarChar, 50).Value = Me.FOB
        oCmd.Parameters.Add("@PaymentTerms", SqlDbType.Int).Value = Me.PaymentTerms
        oCmd.Parameters.Add("@RequestedBy", SqlDbType.NVarChar, 10).Value = Me.RequestedBy
        oCmd.Parameters.Add("@ApprovedBy", SqlDbType.NVarChar, 10).Value = Me.ApprovedBy
        oCmd.Parameters.Add("@PurchaseOrderDir", SqlDbType.NVarChar, 255).Value = Me.PurchaseOrderDir
        oCmd.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = Me.Notes
        oCmd.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = Me.ISOCurrencyCode
        oCmd.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = Me.BaseISOCurrencyCode

        ' Zero links are stored as NULL so the database never holds 0 as a job or expense
        ' reference.
        If LinkedJobID = 0 Then 'not already linked to a job
            oCmd.Parameters.Add("@LinkedJobID", SqlDbType.Int).Value = DBNull.Value
        Else    'Linked
            oCmd.Parameters.Add("@LinkedJobID", SqlDbType.Int).Value = Me.LinkedJobID
        End If

        If LinkedExpenseID = 0 Then 'not already linked to an expense
            oCmd.Parameters.Add("@LinkedExpenseID", SqlDbType.Int).Value = DBNull.Value
        Else    'Linked
            oCmd.Parameters.Add("@LinkedExpenseID", SqlDbType.Int).Value = Me.LinkedExpenseID
        End If

        oCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        Try
            ' One connection is opened for the header and reused by the detail and file helpers;
            ' because they receive it already created, they neither open nor close it.
            _SqlConn.Open()
            ' If the header procedure reports no affected rows, the user sees a message box and
            ' the lines are skipped. Files, folder creation and OrgLastEntry still run, and ID is
            ' still returned.
            Dim nRows As Int32 = oCmd.ExecuteNonQuery
            'Now update/delete the details
            If nRows < 1 Then
                MsgBox("Record Not Added/Updated - Response Code " & nRows.ToString)
            Else
                ' Each line is stamped with the header ID before saving, so lines of a new order
                ' point at the number allocated above.
                If Me.PurchaseOrderDetails IsNot Nothing Then 'Detail records required to be added
                    For Each PODetail In Me.PurchaseOrderDetails
                        PODetail.HeaderID = Me.ID
                        Me.AddUpdatePurchaseOrderDetail(_SqlConn, PODetail, pUserID)
                    Next
                End If
            End If

            ' Files are replaced wholesale: all rows for the order are deleted, then the current
            ' list is inserted with file type "1".
            If Me.Attachments IsNot Nothing Then
                DeletePurchaseOrderFiles(_SqlConn, Me.ID)
                AddPurchaseOrderFiles(_SqlConn, "1", Me.ID, Me.Attachments)
            End If

            'Create Purchase Order directory 
            CreatePurchaseOrderFolder(pUserID, pInsightPath, Me.ID)

            ' For new orders only, the supplier's OrgLastEntry (type "O") is loaded, given this
            ' order's purchase type and currency, and saved.
            If isnewHeader Then 'update OrgLastEntry
                Dim OrgLastEnt As New OrgLastEntry
                OrgLastEnt.ID = Me.OrgID
                OrgLastEnt.OrgType = "O"
                OrgLastEnt.GetDetails()
                OrgLastEnt.LastType = Me.PurchaseType
                OrgLastEnt.LastISOCurrencyCode = Me.ISOCurrencyCode
                OrgLastEnt.Update()
            End If

        Catch ex As Exception
            ' Puts the object back to the unsaved state before the original exception continues to
            ' the caller.
            Me.ID = 0
            Throw
        Finally
            _SqlConn.Close()
            _SqlConn.Dispose()
            _SqlConn = Nothing
            oCmd.Dispose()
            oCmd = Nothing
        End Try

        Return Me.ID

    End Function
    ''' <summary>
    ''' Writes only Status and PurchaseType. With pSqlConn Nothing it opens its own connection and
    ''' transaction and commits or rolls back itself. With a caller's connection it uses pSqltrans
    ''' as given, and the caller must have opened the connection and must commit and close it.
    ''' </summary>
    Public Sub UpdateStatusAndPurchaseType(pSqlConn As SqlConnection, pSqltrans As SqlTransaction, pUserID As String)
        Dim mySqlConn As Boolean

        If pSqlConn Is Nothing Then
            mySqlConn = True
            pSqlConn = New SqlConnection(gConn)
        End If

        If mySqlConn Then
            pSqlConn.Open()
            pSqltrans = pSqlConn.BeginTransaction
        End If
        Dim oCmd As SqlCommand = pSqlConn.CreateCommand()
        oCmd.Transaction = pSqltrans
        oCmd.CommandText = "uspUpdatePurchaseOrderStatusAndPurchaseType"
        oCmd.CommandType = CommandType.StoredProcedure
        oCmd.Transaction = pSqltrans

        oCmd.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID
        oCmd.Parameters.Add("@Status", SqlDbType.NChar, 1).Value = Me.Status
        oCmd.Parameters.Add("@PurchaseType", SqlDbType.NVarChar, 50).Value = Me.PurchaseType
        oCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        Try

            Dim nRows As Int32 = oCmd.ExecuteNonQuery
            ' Zero affected rows is turned into an exception, so an owned transaction is rolled
            ' back in the Catch.
            If nRows < 1 Then
                Throw New Exception("Record Not Added/Updated - Response Code " & nRows.ToString)
            End If
            If mySqlConn Then pSqltrans.Commit()

        Catch ex As Exception
            If mySqlConn Then pSqltrans.Rollback()
            ' As in AddUpdate, a failure leaves the object with ID 0 before the exception is
            ' rethrown.
            Me.ID = 0
            Throw
        Finally
            If mySqlConn Then
                pSqlConn.Close()
                pSqlConn.Dispose()
                pSqlConn = Nothing
                pSqltrans.Dispose()
                pSqltrans = Nothing
            End If
            oCmd.Dispose()
            oCmd = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Removes every file row for pHeaderId. It returns 0, while the -1 set on error is followed by
    ''' a rethrow, so callers see the exception rather than -1. A passed connection must already be
    ''' open and is left open.
    ''' </summary>
    Public Function DeletePurchaseOrderFiles(pSqlConn As SqlConnection, ByVal pHeaderId As Integer) As Integer
        'Return val 0 for success
        Dim mySQLConn As Boolean
        If pSqlConn Is Nothing Then
            mySQLConn = True
            pSqlConn = New SqlConnection(gConn)
        End If

        Dim oCmd As SqlCommand = pSqlConn.CreateCommand()
        oCmd.Parameters.Add("@HeaderID", SqlDbType.Int).Value = pHeaderId
        oCmd.CommandText = "uspDeletePurchaseOrderFiles"
        oCmd.CommandType = CommandType.StoredProcedure

        Try
            If mySQLConn Then pSqlConn.Open()
            oCmd.ExecuteNonQuery()

        Catch ex As Exception
            DeletePurchaseOrderFiles = -1
            Throw
        Finally
            If mySQLConn Then
                pSqlConn.Close()
                pSqlConn.Dispose()
                pSqlConn = Nothing
            End If
            oCmd.Dispose()
            oCmd = Nothing
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Inserts one row per file, reusing a single command and clearing its parameters before each
    ''' row. Nothing or an empty list inserts nothing, though an owned connection is still opened
    ''' and closed.
    ''' </summary>
    Public Sub AddPurchaseOrderFiles(pSqlConn As SqlConnection, pFileType As String, ByVal pHeaderID As Integer, ByVal pFiles As List(Of JobFiles))
        Dim mySQLConn As Boolean = False
        If pSqlConn Is Nothing Then
            mySQLConn = True
            pSqlConn = New SqlConnection(gConn)
        End If

        Dim oCmd As SqlCommand = pSqlConn.CreateCommand()
        oCmd.CommandText = "uspInsertPurchaseOrderFile"
        oCmd.CommandType = CommandType.StoredProcedure
        Dim ThisFile As JobFiles

        Try
            If mySQLConn Then pSqlConn.Open()
            If Not pFiles Is Nothing Then
                If pFiles.Count > 0 Then
                    For Each ThisFile In pFiles
                        ' Without Clear, the second file would add a duplicate set of parameter
                        ' names to the same command.
                        oCmd.Parameters.Clear()
                        oCmd.Parameters.Add("@FileType", SqlDbType.NVarChar, 10).Value = pFileType
                        oCmd.Parameters.Add("@HeaderID", SqlDbType.Int).Value = pHeaderID
                        oCmd.Parameters.Add("@FileName", SqlDbType.NVarChar, 100).Value = ThisFile.FileName
                        oCmd.Parameters.Add("@FullFilePath", SqlDbType.NVarChar, 255).Value = ThisFile.FullFilePath
                        oCmd.ExecuteNonQuery()
                    Next
                End If
            End If
        Catch ex As Exception
            Throw
        Finally
            If mySQLConn Then
                pSqlConn.Close()
                pSqlConn.Dispose()
                pSqlConn = Nothing
            End If
            oCmd.Dispose()
            oCmd = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Saves one detail line, taking the currency codes and transaction date from the header and
    ''' everything else from the line. It returns the header's ID, not a line ID. A passed
    ''' connection must already be open and is left open for the next line.
    ''' </summary>
    Public Function AddUpdatePurchaseOrderDetail(pSqlConn As SqlConnection, pPurchaseOrderDetail As PurchaseOrderDetail, pUserID As String) As Integer
        'Returns the header Record ID
        Dim mySQLConn As Boolean
        If pSqlConn Is Nothing Then
            mySQLConn = True
            pSqlConn = New SqlConnection(gConn)
        End If

        Dim oCmd As SqlCommand = pSqlConn.CreateCommand()
        oCmd.CommandText = "uspUpdatePurchaseOrderDetail"
        oCmd.CommandType = CommandType.StoredProcedure

        oCmd.Parameters.Add("@ID", SqlDbType.Int).Value = pPurchaseOrderDetail.ID
        oCmd.Parameters.Add("@HeaderID", SqlDbType.Int).Value = pPurchaseOrderDetail.HeaderID
        ' = Nothing catches both Nothing and empty strings, so blank codes and descriptions are
        ' stored as NULL.
        If pPurchaseOrderDetail.OurProductCode = Nothing Then
            oCmd.Parameters.Add("@OurProductCode", SqlDbType.NVarChar, 20).Value = DBNull.Value
        Else
            oCmd.Parameters.Add("@OurProductCode", SqlDbType.NVarChar, 20).Value = pPurchaseOrderDetail.OurProductCode
        End If
        If pPurchaseOrderDetail.SupplierProductCode = Nothing Then
            oCmd.Parameters.Add("@SupplierProductCode", SqlDbType.NVarChar, 20).Value = DBNull.Value
        Else
            oCmd.Parameters.Add("@SupplierProductCode", SqlDbType.NVarChar, 20).Value = pPurchaseOrderDetail.SupplierProductCode
        End If
        If pPurchaseOrderDetail.Description = Nothing Then
            oCmd.Parameters.Add("@Description", SqlDbType.NVarChar, 80).Value = DBNull.Value
        Else
            oCmd.Parameters.Add("@Description", SqlDbType.NVarChar, 80).Value = pPurchaseOrderDetail.Description
        End If
        ' Quantity and VAT rate go as Decimal and the three amounts as Money, so the line's values
        ' must fit those SQL types.
        oCmd.Parameters.Add("@Quantity", SqlDbType.Decimal).Value = pPurchaseOrderDetail.Quantity
        oCmd.Parameters.Add("@UnitPrice", SqlDbType.Money).Value = pPurchaseOrderDetail.UnitPrice
        oCmd.Parameters.Add("@VATRate", SqlDbType.Decimal).Value = pPurchaseOrderDetail.VATRate
        oCmd.Parameters.Add("@ValueNet", SqlDbType.Money).Value = pPurchaseOrderDetail.ValueNet
        oCmd.Parameters.Add("@ValueVAT", SqlDbType.Money).Value = pPurchaseOrderDetail.ValueVAT
        oCmd.Parameters.Add("@ValueGross", SqlDbType.Money).Value = pPurchaseOrderDetail.ValueGross
        ' Because currency and date come from the header object, every line saved through this
        ' instance shares them.
        oCmd.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = Me.ISOCurrencyCode
        oCmd.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = Me.BaseISOCurrencyCode
        oCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        oCmd.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = Me.TransactionDate
        oCmd.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = pPurchaseOrderDetail.Status

        Try
            If mySQLConn Then pSqlConn.Open()
            Dim nRows As Int32 = oCmd.ExecuteNonQuery
            ' A zero row count only shows a message, so the caller's loop carries on with the next
            ' line.
            If nRows < 1 Then
                MsgBox("Record Not Added - Response Code " & nRows.ToString)
            End If

        Catch ex As Exception
            Me.ID = 0
            Throw
        Finally
            If mySQLConn Then
                pSqlConn.Close()
                pSqlConn.Dispose()
                pSqlConn = Nothing
            End If
            oCmd.Dispose()
            oCmd = Nothing
        End Try

        Return Me.ID

    End Function

    ''' <summary>
    ''' Sets PurchaseOrderDir and creates that directory if it is missing. For example, insight path
    ''' "C:\Insight", OrgID "S100" and header 42 give "C:\Insight\Supplier S100\Purchase Order 42".
    ''' With an empty or Nothing insight path it returns at once and PurchaseOrderDir keeps its
    ''' previous value.
    ''' </summary>
    Public Sub CreatePurchaseOrderFolder(ByVal pUserid As String, ByVal pInsightPath As String, ByVal pHeaderID As Integer)
        Try

            If String.IsNullOrEmpty(pInsightPath) Then
                Exit Sub
            End If

            ' pHeaderID is used rather than Me.ID so Copy can build the new order's path while
            ' this object still holds the source ID.
            Me.PurchaseOrderDir = pInsightPath & "\Supplier " & Me.OrgID & "\Purchase Order " & pHeaderID.ToString

            Dim di As New DirectoryInfo(Me.PurchaseOrderDir)

            If Not di.Exists Then
                ' DirectoryInfo.Create also creates the Supplier level when that does not exist
                ' yet, and does nothing to an existing directory.
                di.Create()
            End If

        Catch ex As Exception
            Throw
        Finally
        End Try

    End Sub
    ''' <summary>
    ''' Deletes the order, then its linked expense when LinkedExpenseID is non-zero, on one
    ''' connection and transaction, so an owned transaction commits or rolls back both together. A
    ''' history event is written afterwards, failures propagate, and it returns 0.
    ''' </summary>
    Public Function Delete(pSQlConn As SqlConnection, pSqlTrans As SqlTransaction, ByVal DeleteFolder As Boolean, pBeingConvertedToJob As Boolean) As Integer
        Dim mySQLConn As Boolean = False
        Try
            'PurchaseOrders and all Purchase Order data (inc PurchaseOrderFiles and PurchaseOrderDetails) are
            'deleted and a record move saved to the history table
            If pSQlConn Is Nothing Then
                mySQLConn = True
                pSQlConn = New SqlConnection(gConn)
            End If

            If mySQLConn Then
                pSQlConn.Open()
                pSqlTrans = pSQlConn.BeginTransaction()
            End If

            ' The command joins pSqlTrans, which is either the caller's transaction or the one
            ' just begun, so the order delete and the expense delete share it.
            Dim oCmd As SqlCommand = pSQlConn.CreateCommand
            oCmd.Transaction = pSqlTrans

            oCmd.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID

            oCmd.CommandText = "uspDeletePurchaseOrder"
            oCmd.CommandType = CommandType.StoredProcedure
            Try
                oCmd.ExecuteNonQuery()

                ' The expense is given the same connection and transaction, so a failure deleting
                ' it rolls back the order delete when this method owns the transaction.
                If Me.LinkedExpenseID <> 0 Then 'Delete Linked Expense
                    Dim ThisExpense As New Expense
                    ThisExpense.ID = Me.LinkedExpenseID
                    ThisExpense.Delete(pSQlConn, pSqlTrans)
                End If

                If mySQLConn Then pSqlTrans.Commit()

            Catch ex As Exception
                If mySQLConn Then pSqlTrans.Rollback()
                Throw
            Finally
                If mySQLConn Then
                    pSQlConn.Close()
                    pSQlConn.Dispose()
                    pSQlConn = Nothing
                    pSqlTrans.Dispose()
                    pSqlTrans = Nothing
                End If
                oCmd.Dispose()
                oCmd = Nothing
            End Try

            'Add History Entry
            Dim herec As New HistoryEvent
            herec.OrgId = _OrgID
            herec.JobID = _ID
            herec.UserID = gUser.ID
            herec.Narrative = "Purchase Order Deleted ID-" & Me.ID.ToString & " Ref-" & Me.OurReference & " Linked Expense also deleted ID " & LinkedExpenseID.ToString
            herec.TypeofEntry = "P"
            ' When this method opened its own connection, the Finally above has already set both
            ' pSQlConn and pSqlTrans to Nothing, so the history record gets Nothing for both. With
            ' a caller's connection it is written inside the caller's transaction.
            herec.AddHistoryRecord(gConn, pSQlConn, pSqlTrans, gUser.ID)
            herec = Nothing
        Catch ex As Exception
            Throw
        Finally
        End Try

        Return 0
    End Function
    ''' <summary>
    ''' Deletes one detail line by its ID on a connection of its own. It returns 0, while the -1 set
    ''' on error is followed by a rethrow.
    ''' </summary>
    Public Function DeletePurchaseOrderDetail(ByVal pPurchaseOrderDetail As PurchaseOrderDetail) As Integer
        'Return val 0 for success
        Dim _SqlConn As New SqlConnection(gConn)
        _SqlConn.Open()
        Dim oCmd As SqlCommand = _SqlConn.CreateCommand()
        oCmd.Parameters.Add("@ID", SqlDbType.Int).Value = pPurchaseOrderDetail.ID
        oCmd.CommandText = "uspDeletePurchaseOrderDetail"
        oCmd.CommandType = CommandType.StoredProcedure

        Try
            oCmd.ExecuteNonQuery()

        Catch ex As Exception
            DeletePurchaseOrderDetail = -1
            Throw
        Finally
            _SqlConn.Close()
            _SqlConn.Dispose()
            _SqlConn = Nothing
            oCmd.Dispose()
            oCmd = Nothing
        End Try

        Return 0
    End Function

    ''' <summary>
    ''' Loads the order from three result sets of one procedure, read in order: header, detail
    ''' lines, attachments. Both lists are replaced with empty ones first, so they end empty when no
    ''' rows come back. Header columns that are NULL leave the current property values unchanged,
    ''' except currencies and links, which are reset.
    ''' </summary>
    Public Sub Read(pUserID As String, pInsightPath As String)
        'Read Header, Details and Attachments
        Dim _SqlConn As New SqlConnection(gConn)
        Dim oCmd As SqlCommand = _SqlConn.CreateCommand()
        oCmd.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID
        oCmd.CommandText = "uspReadPurchaseOrder"
        oCmd.CommandType = CommandType.StoredProcedure

        'Reset the current arrays
        Me.PurchaseOrderDetails = New List(Of PurchaseOrderDetail)
        Me.Attachments = New List(Of JobFiles)

        Try
            _SqlConn.Open()

            'Get the header, details and attachments
            Dim reader As SqlDataReader = oCmd.ExecuteReader()

            ' With several header rows the last one wins; with none the object keeps its previous
            ' header values and only the lists change.
            Do While reader.Read

                If Not reader.IsDBNull(0) Then Me.ID = reader.GetInt32(0)
                If Not reader.IsDBNull(1) Then Me.BranchID = reader.GetInt32(1)
                ' The string column is converted to Char on assignment, as is Status on the next
                ' line.
                If Not reader.IsDBNull(2) Then Me.Type = reader.GetString(2)
                If Not reader.IsDBNull(3) Then Me.Status = reader.GetString(3)
                If Not reader.IsDBNull(4) Then Me.PurchaseType = reader.GetString(4)
                If Not reader.IsDBNull(5) Then Me.OrgID = reader.GetString(5)
                If Not reader.IsDBNull(6) Then Me.ContactID = reader.GetString(6)
                If Not reader.IsDBNull(7) Then Me.OurReference = reader.GetString(7)
                If Not reader.IsDBNull(8) Then Me.YourReference = reader.GetString(8)
                If Not reader.IsDBNull(9) Then Me.Description = reader.GetString(9)
                If Not reader.IsDBNull(10) Then Me.TransactionDate = reader.GetDateTime(10)

                If Not reader.IsDBNull(11) Then Me.DateAdded = reader.GetDateTime(11)
                If Not reader.IsDBNull(12) Then Me.FOB = reader.GetString(12)
                If Not reader.IsDBNull(13) Then Me.PaymentTerms = reader.GetInt32(13)
                If Not reader.IsDBNull(14) Then Me.RequestedBy = reader.GetString(14)
                If Not reader.IsDBNull(15) Then Me.ApprovedBy = reader.GetString(15)
                If Not reader.IsDBNull(16) Then Me.PurchaseOrderDir = reader.GetString(16)
                If Not reader.IsDBNull(17) Then Me.Notes = reader.GetString(17)
                ' A NULL currency falls back to the global default, so a later save sends that
                ' code instead of a stale one.
                If Not reader.IsDBNull(18) Then
                    Me.ISOCurrencyCode = reader.GetString(18)
                Else
                    Me.ISOCurrencyCode = gDefault_ISOCurrencyCode
                End If
                If Not reader.IsDBNull(19) Then
                    Me.BaseISOCurrencyCode = reader.GetString(19)
                Else
                    Me.BaseISOCurrencyCode = gDefault_ISOCurrencyCode
                End If
                ' NULL links become 0, matching the rule that 0 means unlinked.
                If Not reader.IsDBNull(20) Then
                    Me.LinkedJobID = reader.GetInt32(20)
                Else
                    Me.LinkedJobID = 0
                End If
                If Not reader.IsDBNull(21) Then
                    Me.LinkedExpenseID = reader.GetInt32(21)
                Else
                    Me.LinkedExpenseID = 0
                End If

                ' LockUser is set to the user doing the read, not loaded from the database.
                Me.LockUser = pUserID

            Loop

            ' Moves to the detail result set. Columns are read by fixed position, and positions 11
            ' to 13 are not read.
            reader.NextResult()

            Do While reader.Read
                Dim PODetail As New PurchaseOrderDetail
                If Not reader.IsDBNull(0) Then PODetail.ID = reader.GetInt32(0)
                If Not reader.IsDBNull(1) Then PODetail.HeaderID = reader.GetInt32(1)
                If Not reader.IsDBNull(2) Then PODetail.OurProductCode = reader.GetString(2)
                If Not reader.IsDBNull(3) Then PODetail.SupplierProductCode = reader.GetString(3)
                If Not reader.IsDBNull(4) Then PODetail.Description = reader.GetString(4)
                If Not reader.IsDBNull(5) Then PODetail.Quantity = reader.GetDecimal(5)
                If Not reader.IsDBNull(6) Then PODetail.UnitPrice = reader.GetSqlMoney(6)
                If Not reader.IsDBNull(7) Then PODetail.VATRate = reader.GetDecimal(7)
                ' Missing net, VAT and gross become 0 and a missing StockItem becomes False, while
                ' other NULL columns leave the new line's defaults.
                If Not reader.IsDBNull(8) Then PODetail.ValueNet = reader.GetSqlMoney(8) Else PODetail.ValueNet = 0
                If Not reader.IsDBNull(9) Then PODetail.ValueVAT = reader.GetSqlMoney(9) Else PODetail.ValueVAT = 0
                If Not reader.IsDBNull(10) Then PODetail.ValueGross = reader.GetSqlMoney(10) Else PODetail.ValueGross = 0
                If Not reader.IsDBNull(14) Then PODetail.Status = reader.GetString(14)
                If Not reader.IsDBNull(15) Then PODetail.StockItem = reader.GetBoolean(15) Else PODetail.StockItem = False

                Me.PurchaseOrderDetails.Add(PODetail)
            Loop

            ' Moves to the attachment result set, where position 1 is not read.
            reader.NextResult()
            Do While reader.Read
                Dim file As New JobFiles

                If Not reader.IsDBNull(0) Then file.ID = reader.GetInt32(0)
                If Not reader.IsDBNull(2) Then file.FileType = reader.GetString(2)
                If Not reader.IsDBNull(3) Then file.FileName = reader.GetString(3)
                If Not reader.IsDBNull(4) Then file.FullFilePath = reader.GetString(4)

                Me.Attachments.Add(file)
            Loop

            ' The reader is closed before the Finally closes the connection.
            reader.Close()
            reader = Nothing

        Catch ex As Exception
            Throw
        Finally
            _SqlConn.Close()
            _SqlConn.Dispose()
            _SqlConn = Nothing
            oCmd.Dispose()
            oCmd = Nothing
        End Try

    End Sub
    Public Function TryLock(pUserID As String) As Integer
        'Returns the lock return code
        Dim _SqlConn As New SqlConnection(gConn)
        Dim oCmd As SqlCommand = _SqlConn.CreateCommand()
        oCmd.CommandType = CommandType.Text

        oCmd.Parameters.Add("@RecordType", SqlDbType.NVarChar, 10).Value = "PO"
        oCmd.Parameters.Add("@RecordID", SqlDbType.Int).Value = Me.ID
        oCmd.Parameters.Add("@EntityName", SqlDbType.NVarChar, 50).Value = DBNull.Value
        oCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        oCmd.Parameters.Add("@Returncode", SqlDbType.Int).Direction = ParameterDirection.Output
        oCmd.Parameters.Add("@LockUser", SqlDbType.NVarChar, 10).Direction = ParameterDirection.Output

        oCmd.CommandText = "uspLockRecord"
        oCmd.CommandType = CommandType.StoredProcedure

        Dim retcode As Integer
        Try
            _SqlConn.Open()
            oCmd.ExecuteNonQuery()
            ' The parameter was added as "@Returncode"; SqlParameterCollection name lookup falls
            ' back to a case-insensitive match, so "@ReturnCode" still finds it.
            retcode = oCmd.Parameters.Item("@ReturnCode").Value
            If oCmd.Parameters.Item("@LockUser").Value Is DBNull.Value Then
                Me.LockUser = Nothing
            Else
                Me.LockUser = oCmd.Parameters.Item("@LockUser").Value
            End If

        Catch ex As Exception
            retcode = -1
            Throw

        Finally
            _SqlConn.Close()
            _SqlConn.Dispose()
            _SqlConn = Nothing
            oCmd.Dispose()
            oCmd = Nothing
        End Try

        Return retcode


    End Function

    Public Function UnLock() As Integer
        Dim _SqlConn As New SqlConnection(gConn)
        Dim oCmd As SqlCommand = _SqlConn.CreateCommand()

        oCmd.Parameters.Add("@RecordType", SqlDbType.NVarChar, 10).Value = "PO"
        oCmd.Parameters.Add("@RecordID", SqlDbType.Int).Value = Me._ID
        oCmd.Parameters.Add("@EntityName", SqlDbType.NVarChar, 50).Value = DBNull.Value
        oCmd.Parameters.Add("@Returncode", SqlDbType.Int).Direction = ParameterDirection.Output

        oCmd.CommandText = "uspUnLockRecord"
        oCmd.CommandType = CommandType.StoredProcedure

        Dim retcode As Integer
        Try
            _SqlConn.Open()
            oCmd.ExecuteNonQuery()
            retcode = oCmd.Parameters.Item("@ReturnCode").Value
            Me.LockUser = Nothing

        Catch ex As Exception
            retcode = -1
            Throw

        Finally
            _SqlConn.Close()
            _SqlConn.Dispose()
            _SqlConn = Nothing
            oCmd.Dispose()
            oCmd = Nothing
        End Try

        Return retcode

    End Function

    ''' <summary>
    ''' Creates a new order under a newly allocated number from this object's header, lines and
    ''' attachments, and returns that number. Me.ID stays the source ID, but LinkedExpenseID,
    ''' PurchaseOrderDir and each line's ID, HeaderID and Status are changed on this object.
    ''' </summary>
    Public Function Copy(ByVal pUserID As String, ByVal pInsightPath As String,
                         pSupplier As Org, pTotalNet As Decimal, pTotalVAT As Decimal, pTotalGross As Decimal,
                         pBankAccountID As Integer, pLinkExpenses As Boolean) As Integer
        'Return newHeaderID 
        Dim newID As Integer = 0
        Dim _SqlConn As New SqlConnection(gConn)
        Dim oCmd As SqlCommand = _SqlConn.CreateCommand()
        oCmd.CommandText = "uspUpdatePurchaseOrderHeader"

        ' The new number is taken and both history events are written before any of the copy is
        ' saved.
        newID = CommonFormsubs.GetNextNumber(MyEnums.Parm_LastPurchaseOrderNumber)
        'Add History Entry
        Dim herec As New HistoryEvent
        ' Two events link source and copy in both directions, each filed under its own order
        ' number.
        herec.OrgId = Me.OrgID
        herec.JobID = Me.ID
        herec.UserID = pUserID
        herec.Narrative = "Purchase Order ID " & Me.ID.ToString & " copied to new PO ID " & newID.ToString
        herec.TypeofEntry = "P"
        herec.AddHistoryRecord(gConn, Nothing, Nothing, gUser.ID)
        herec = Nothing

        herec = New HistoryEvent
        herec.OrgId = Me.OrgID
        herec.JobID = newID
        herec.UserID = pUserID
        herec.Narrative = "Purchase Order ID " & newID.ToString & " copied from PO ID " & Me.ID.ToString
        herec.TypeofEntry = "P"
        herec.AddHistoryRecord(gConn, Nothing, Nothing, gUser.ID)
        herec = Nothing

        ' A fresh expense is created only when linking is requested and there is no job link.
        ' Otherwise the copy gets no expense link, even if the source had one.
        If pLinkExpenses AndAlso LinkedJobID = 0 Then
            Dim ThisExpense As New Expense
            ' ID 0 with the new number in Ref and Notes ties this expense to the copy, not to the
            ' source order.
            ThisExpense.ID = 0 'New Expense is added as linked to new Purchase Order
            ThisExpense.BranchID = BranchID
            ThisExpense.BankAccountID = pBankAccountID
            ThisExpense.TypeOfExpense = "V"
            ThisExpense.Ref = "Purchase Order " & newID.ToString & " Ref-" & Me.OurReference
            ThisExpense.SupplierID = Me.OrgID
            ThisExpense.SupplierName = pSupplier.Name
            ThisExpense.VATNumber = pSupplier.VATNo
            ThisExpense.SupplierRef = Me.YourReference
            ThisExpense.Notes = "Purchase Order " & newID.ToString & " copied to from " & Me.ID.ToString & " Ref-" & Me.OurReference
            ThisExpense.InvoiceDate = Me.TransactionDate
            ThisExpense.ValueNet = pTotalNet
            ThisExpense.ValueVAT = pTotalVAT
            ThisExpense.ValueGross = pTotalGross
            ThisExpense.ISOCurrencyCode = Me.ISOCurrencyCode
            ThisExpense.PurchaseType = Me.PurchaseType
            ThisExpense.Department = ""
            If _Status = "9" Then
                ThisExpense.PaymentStatus = "P"
            Else
                ThisExpense.PaymentStatus = "O"
            End If
            ThisExpense.PaymentDate = #12:00:00 AM#
            ThisExpense.BankedDate = #12:00:00 AM#
            ThisExpense.PaymentMethod = Nothing
            ThisExpense.PaymentRef = Nothing
            ThisExpense.AdjustmentType = " "
            ThisExpense.Flag = Nothing
            ThisExpense.AddUpdate(gUser.ID, gInsightPathCurrent, "Single", "Supplier", _BaseISOCurrencyCode, Nothing)
            ' The new expense ID is sent as the copy's @LinkedExpenseID below.
            Me.LinkedExpenseID = ThisExpense.ID
        Else
            Me.LinkedExpenseID = 0
        End If

        ' The source folder path is kept before CreatePurchaseOrderFolder overwrites
        ' PurchaseOrderDir with the new order's path; the source folder's contents are then copied
        ' into the new one.
        Dim existingDirPath As String = Me.PurchaseOrderDir

        Me.CreatePurchaseOrderFolder(pUserID, pInsightPath, newID)

        ' Any failure copying the folder, such as a missing source directory, is ignored and the
        ' database save still runs.
        Try
            FileUtils.CopyDirectory(existingDirPath, Me.PurchaseOrderDir)
        Catch ex As Exception

        End Try

        oCmd.CommandType = CommandType.StoredProcedure

        ' The header goes in under newID. The other values are this object's, except
        ' PurchaseOrderDir, which now holds the copy's folder.
        oCmd.Parameters.Add("@ID", SqlDbType.Int).Value = newID
        oCmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = Me.BranchID
        oCmd.Parameters.Add("@Type", SqlDbType.NChar, 1).Value = Me.Type
        oCmd.Parameters.Add("@Status", SqlDbType.NChar, 1).Value = Me.Status
        oCmd.Parameters.Add("@PurchaseType", SqlDbType.NVarChar, 50).Value = Me.PurchaseType

        If Me.OrgID = Nothing Then
            oCmd.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            oCmd.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = Me.OrgID
        End If

        If Me.ContactID = Nothing Then
            oCmd.Parameters.Add("@ContactID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            oCmd.Parameters.Add("@ContactID", SqlDbType.NVarChar, 10).Value = Me.ContactID
        End If

        oCmd.Parameters.Add("@OurReference", SqlDbType.NVarChar, 50).Value = Me.OurReference
        oCmd.Parameters.Add("@YourReference", SqlDbType.NVarChar, 50).Value = Me.YourReference
        oCmd.Parameters.Add("@Description", SqlDbType.NVarChar, 2048).Value = Me.Description
        If Me.TransactionDate = Nothing Then
            oCmd.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            oCmd.Parameters.Add("@TransactionDate", SqlDbType.DateTime).Value = Me.TransactionDate
        End If
        oCmd.Parameters.Add("@FOB", SqlDbType.NVarChar, 50).Value = Me.FOB
        oCmd.Parameters.Add("@PaymentTerms", SqlDbType.Int).Value = Me.PaymentTerms
        oCmd.Parameters.Add("@RequestedBy", SqlDbType.NVarChar, 10).Value = Me.RequestedBy
        oCmd.Parameters.Add("@ApprovedBy", SqlDbType.NVarChar, 10).Value = Me.ApprovedBy
        oCmd.Parameters.Add("@PurchaseOrderDir", SqlDbType.NVarChar, 255).Value = Me.PurchaseOrderDir
        oCmd.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = Me.Notes
        oCmd.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = Me.ISOCurrencyCode
        oCmd.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = Me.BaseISOCurrencyCode

        ' A copy keeps the source's job link but, by the branch above, only carries an expense
        ' link when one was just created.
        If LinkedJobID = 0 Then 'not already linked to a job
            oCmd.Parameters.Add("@LinkedJobID", SqlDbType.Int).Value = DBNull.Value
        Else
            oCmd.Parameters.Add("@LinkedJobID", SqlDbType.Int).Value = Me.LinkedJobID
        End If

        If LinkedExpenseID = 0 Then 'not already linked to an expense
            oCmd.Parameters.Add("@LinkedExpenseID", SqlDbType.Int).Value = DBNull.Value
        Else    'Linked
            oCmd.Parameters.Add("@LinkedExpenseID", SqlDbType.Int).Value = Me.LinkedExpenseID
        End If

        oCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        Try
            _SqlConn.Open()
            ' As in AddUpdate, a zero row count shows a message and skips the lines, but the file
            ' rows are still written.
            Dim nRows As Int32 = oCmd.ExecuteNonQuery
            'Now update/delete the details
            If nRows < 1 Then
                MsgBox("Record Not Added/Updated - Response Code " & nRows.ToString)
            Else
                If Me.PurchaseOrderDetails IsNot Nothing Then 'Detail records required to be added
                    ' Each line is set to ID 0, linked to newID and given status "Ordered" before
                    ' saving. These changes are made to the line objects held in this instance's
                    ' list.
                    For Each detail In Me.PurchaseOrderDetails
                        detail.HeaderID = newID
                        detail.Status = "Ordered"
                        detail.ID = 0
                        Me.AddUpdatePurchaseOrderDetail(_SqlConn, detail, pUserID)
                    Next
                End If
            End If

            ' File rows are attached to the copy with file type "1", but their FullFilePath values
            ' still point at the stored source locations.
            If Me.Attachments IsNot Nothing Then
                DeletePurchaseOrderFiles(_SqlConn, newID)
                AddPurchaseOrderFiles(_SqlConn, "1", newID, Me.Attachments)
            End If


        Catch ex As Exception
            Throw
        Finally
            _SqlConn.Close()
            _SqlConn.Dispose()
            _SqlConn = Nothing
            oCmd.Dispose()
            oCmd = Nothing
        End Try

        ' The new number is returned while Me.ID still identifies the source order.
        Return newID

    End Function

End Class
