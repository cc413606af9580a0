''' <summary>
''' Holds one employee's pay record from a wages import and saves or removes it through SQL Server
''' stored procedures. Private fields are exposed through plain get/set properties with no
''' validation, so callers fill the object before calling AddUpdate. AddUpdate picks the insert or
''' update procedure and sends only a subset of the fields. DeleteAllWagesImportByBatchNumber needs
''' only ImportBatchNumber and removes the whole batch, turning return code 50000 into a locked-date
''' exception. Each method opens and disposes its own connection from gConn, so no transaction spans
''' calls. Being a Class, it is shared by reference, unlike the statement structures.
''' </summary>
Public Class WagesImport

    ''' <summary>
    ''' Row key, sent by AddUpdate for both insert and update.
    ''' </summary>
    Private _ID As Integer
    Private _BranchID As Integer
    ''' <summary>
    ''' Kept on the object but not among the AddUpdate parameters, like PaymentDate, StudentLoan
    ''' through OtherDeductions, and LastUpdatedTime; values set there are not persisted by this
    ''' class.
    ''' </summary>
    Private _BankAccountID As Integer
    ''' <summary>
    ''' Text, sent as NVarChar(10), while TaxMonth and TaxWeek are Integers.
    ''' </summary>
    Private _TaxYear As String
    Private _TaxMonth As Integer
    Private _TaxWeek As Integer
    ''' <summary>
    ''' Sent with its time of day intact, unlike the date-only values that BankTransaction and
    ''' DeptSale send.
    ''' </summary>
    Private _Date As Date
    Private _PaymentDate As Date
    Private _EmployeeID As String
    Private _EmployeeName As String
    Private _GrossValue As Decimal
    ''' <summary>
    ''' The single deduction total that AddUpdate sends; nothing in this class adds the separate
    ''' deduction fields into it.
    ''' </summary>
    Private _Deductions As Decimal
    Private _StudentLoan As Decimal
    Private _PAYE As Decimal
    Private _EmployeeNIC As Decimal
    Private _EmployerNIC As Decimal
    Private _EmployeePension As Decimal
    Private _EmployerPension As Decimal
    Private _StatutoryDeductions As Decimal
    Private _OtherDeductions As Decimal
    Private _NetValue As Decimal
    Private _ImportBatchNumber As Integer
    ''' <summary>
    ''' Sent as it stands, so 0 reaches the procedure as 0, not NULL.
    ''' </summary>
    Private _LinkedExpenseID As Integer
    Private _ISOCurrencyCode As String
    Private _Reconciled As Boolean
    Private _ReconciledUser As String
    ''' <summary>
    ''' The default Date value is sent as NULL by AddUpdate.
    ''' </summary>
    Private _ReconciledDate As Date
    Private _LastUpdatedTime As Date
    Private _LastUpdatedUser As String

    ''' <summary>
    ''' Leaves every field at its type default: 0 for numbers, Nothing for strings, False for
    ''' Reconciled, and the minimum Date for dates, which AddUpdate treats as no ReconciledDate.
    ''' </summary>
    Public Sub New()

    End Sub

    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal value As Integer)
            _ID = value
        End Set
    End Property
    Public Property BranchID() As Integer
        Get
            Return _BranchID
        End Get
        Set(ByVal value As Integer)
            _BranchID = value
        End Set
    End Property
    Public Property BankAccountID() As Integer
        Get
            Return _BankAccountID
        End Get
        Set(ByVal value As Integer)
            _BankAccountID = value
        End Set
    End Property
    Public Property TaxYear() As String
        Get
            Return _TaxYear
        End Get
        Set(ByVal value As String)
            _TaxYear = value
        End Set
    End Property
    Public Property TaxMonth() As Integer
        Get
            Return _TaxMonth
        End Get
        Set(ByVal value As Integer)
            _TaxMonth = value
        End Set
    End Property
    Public Property TaxWeek() As Integer
        Get
            Return _TaxWeek
        End Get
        Set(ByVal value As Integer)
            _TaxWeek = value
        End Set
    End Property
    ''' <summary>
    ''' The brackets let the property use the keyword Date as its name; inside the class, Me.Date
    ''' reads this property.
    ''' </summary>
    Public Property [Date]() As Date
        Get
            Return _Date
        End Get
        Set(ByVal value As Date)
            _Date = value
        End Set
    End Property
    Public Property PaymentDate() As Date
        Get
            Return _PaymentDate
        End Get
        Set(ByVal value As Date)
            _PaymentDate = value
        End Set
    End Property
    Public Property EmployeeID() As String
        Get
            Return _EmployeeID
        End Get
        Set(ByVal value As String)
            _EmployeeID = value
        End Set
    End Property
    Public Property EmployeeName() As String
        Get
            Return _EmployeeName
        End Get
        Set(ByVal value As String)
            _EmployeeName = value
        End Set
    End Property
    Public Property GrossValue() As Decimal
        Get
            Return _GrossValue
        End Get
        Set(ByVal value As Decimal)
            _GrossValue = value
        End Set
    End Property
    Public Property Deductions() As Decimal
        Get
            Return _Deductions
        End Get
        Set(ByVal value As Decimal)
            _Deductions = value
        End Set
    End Property
    Public Property StudentLoan() As Decimal
        Get
            Return _StudentLoan
        End Get
        Set(ByVal value As Decimal)
            _StudentLoan = value
        End Set
    End Property
    Public Property PAYE() As Decimal
        Get
            Return _PAYE
        End Get
        Set(ByVal value As Decimal)
            _PAYE = value
        End Set
    End Property
    Public Property EmployeeNIC() As Decimal
        Get
            Return _EmployeeNIC
        End Get
        Set(ByVal value As Decimal)
            _EmployeeNIC = value
        End Set
    End Property
    Public Property EmployerNIC() As Decimal
        Get
            Return _EmployerNIC
        End Get
        Set(ByVal value As Decimal)
            _EmployerNIC = value
        End Set
    End Property
    Public Property EmployeePension() As Decimal
        Get
            Return _EmployeePension
        End Get
        Set(ByVal value As Decimal)
            _EmployeePension = value
        End Set
    End Property
    Public Property EmployerPension() As Decimal
        Get
            Return _EmployerPension
        End Get
        Set(ByVal value As Decimal)
            _EmployerPension = value
        End Set
    End Property
    Public Property StatutoryDeductions() As Decimal
        Get
            Return _StatutoryDeductions
        End Get
        Set(ByVal value As Decimal)
            _StatutoryDeductions = value
        End Set
    End Property
    Public Property OtherDeductions() As Decimal
        Get
            Return _OtherDeductions
        End Get
        Set(ByVal value As Decimal)
            _OtherDeductions = value
        End Set
    End Property
    Public Property NetValue() As Decimal
        Get
            Return _NetValue
        End Get
        Set(ByVal value As Decimal)
            _NetValue = value
        End Set
    End Property
    ''' <summary>
    ''' The only value that DeleteAllWagesImportByBatchNumber reads from the object.
    ''' </summary>
    Public Property ImportBatchNumber() As Integer
        Get
            Return _ImportBatchNumber
        End Get
        Set(ByVal value As Integer)
            _ImportBatchNumber = value
        End Set
    End Property
    ''' <summary>
    ''' Unlike BankTransaction, AddUpdate applies no 0-to-NULL mapping to this value.
    ''' </summary>
    Public Property LinkedExpenseID() As Integer
        Get
            Return _LinkedExpenseID
        End Get
        Set(ByVal value As Integer)
            _LinkedExpenseID = value
        End Set
    End Property
    Public Property ISOCurrencyCode() As String
        Get
            Return _ISOCurrencyCode
        End Get
        Set(value As String)
            _ISOCurrencyCode = value
        End Set
    End Property
    Public Property Reconciled() As Boolean
        Get
            Return _Reconciled
        End Get
        Set(value As Boolean)
            _Reconciled = value
        End Set
    End Property
    Public Property ReconciledUser() As String
        Get
            Return _ReconciledUser
        End Get
        Set(value As String)
            _ReconciledUser = value
        End Set
    End Property
    Public Property ReconciledDate() As Date
        Get
            Return _ReconciledDate
        End Get
        Set(value As Date)
            _ReconciledDate = value
        End Set
    End Property
    Public Property LastUpdatedTime() As Date
        Get
            Return _LastUpdatedTime
        End Get
        Set(value As Date)
            _LastUpdatedTime = value
        End Set
    End Property
    Public Property LastUpdatedUser() As String
        Get
            Return _LastUpdatedUser
        End Get
        Set(value As String)
            _LastUpdatedUser = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the insert procedure when pAddNewRecord is True and the update procedure otherwise,
    ''' with the same parameter list for both. A parameter added here must therefore exist in both
    ''' procedures.
    ''' </summary>
    Public Sub AddUpdate(ByVal pAddNewRecord As Boolean)


        Dim lConnection As New SqlClient.SqlConnection(gConn)
        Dim lCommand As SqlClient.SqlCommand

        lCommand = lConnection.CreateCommand
        lCommand.CommandType = CommandType.StoredProcedure
        If pAddNewRecord Then
            lCommand.CommandText = "uspInsertWagesImport"
        Else
            lCommand.CommandText = "uspUpdateWagesImport"
        End If


        lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID
        lCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = Me.BranchID
        lCommand.Parameters.Add("@EmployeeID", SqlDbType.NVarChar, 10).Value = Me.EmployeeID
        lCommand.Parameters.Add("@TaxYear", SqlDbType.NVarChar, 10).Value = Me.TaxYear
        lCommand.Parameters.Add("@TaxMonth", SqlDbType.Int).Value = Me.TaxMonth
        lCommand.Parameters.Add("@TaxWeek", SqlDbType.Int).Value = Me.TaxWeek
        ' The full date and time are passed, not just the date.
        lCommand.Parameters.Add("@Date", SqlDbType.DateTime).Value = Me.Date
        lCommand.Parameters.Add("@EmployeeName", SqlDbType.NVarChar, 100).Value = Me.EmployeeName
        lCommand.Parameters.Add("@GrossValue", SqlDbType.Money).Value = Me.GrossValue
        lCommand.Parameters.Add("@Deductions", SqlDbType.Money).Value = Me.Deductions
        lCommand.Parameters.Add("@NetValue", SqlDbType.Money).Value = Me.NetValue
        ' 0 is passed as 0 here; only ReconciledDate gets a NULL substitution in this method.
        lCommand.Parameters.Add("@LinkedExpenseID", SqlDbType.Int).Value = Me.LinkedExpenseID
        lCommand.Parameters.Add("@Reconciled", SqlDbType.Bit).Value = Me.Reconciled
        ' A default ReconciledDate is stored as NULL, and any set date is sent with its time. E.g.
        ' a new object reconciled later only gets a stored date once ReconciledDate is assigned.
        If Me.ReconciledDate = Nothing Then
            lCommand.Parameters.Add("@ReconciledDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@ReconciledDate", SqlDbType.DateTime).Value = Me.ReconciledDate
        End If
        lCommand.Parameters.Add("@ReconciledUser", SqlDbType.NVarChar, 10).Value = Me.ReconciledUser
        lCommand.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = Me.ISOCurrencyCode
        lCommand.Parameters.Add("@LastUpdatedUser", SqlDbType.NVarChar, 10).Value = Me.LastUpdatedUser
        ' The batch number written here is the key that DeleteAllWagesImportByBatchNumber later
        ' deletes by.
        lCommand.Parameters.Add("@ImportBatchNumber", SqlDbType.Int).Value = Me.ImportBatchNumber

        ' Any exception is rethrown unchanged after Finally has closed and disposed the connection
        ' and command.
        Try

            lConnection.Open()
            lCommand.ExecuteNonQuery()

        Catch ex As Exception
            Throw
        Finally

            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lCommand.Dispose()
            lCommand = Nothing

        End Try

    End Sub
    Public Function DeleteAllWagesImportByBatchNumber() As Integer

        Dim lConnection As New SqlClient.SqlConnection(gConn)
        Dim lCommand As SqlClient.SqlCommand
        Dim lReturnCode As Integer

        lCommand = lConnection.CreateCommand
        lCommand.CommandType = CommandType.StoredProcedure
        lCommand.CommandText = "uspDeleteAllWagesImportByBatchNumber"
        lCommand.Parameters.Add("@ImportBatchNumber", SqlDbType.Int).Value = Me.ImportBatchNumber
        ' An output parameter, readable only after ExecuteNonQuery has finished.
        lCommand.Parameters.Add("@ReturnCode", SqlDbType.Int).Direction = ParameterDirection.Output

        Try
            lConnection.Open()
            lCommand.ExecuteNonQuery()

            lReturnCode = lCommand.Parameters("@ReturnCode").Value

        Catch ex As Exception
            Throw
        Finally

            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lCommand.Dispose()
            lCommand = Nothing

        End Try

        ' The message treats 50000 as a refusal because of the locked date, shown as a short date
        ' in the current culture. The exception is raised after the connection is already closed.
        If lReturnCode = 50000 Then
            Throw New Exception("This wages import can not be deleted as " & Environment.NewLine &
                                "there are transactions before the locked date (" & gLockedDate.ToString("d") & ")")
        End If

        ' Any code other than 50000 is handed back for the caller to interpret.
        Return lReturnCode

    End Function
End Class
