' Keeps one recurring payment in memory and moves it to and from SQL Server through stored
' procedures. Read fills the fields by column position from uspGetRecurringPayment: the header
' comes from the first result set and the child lines from the second. AddUpdate sends the fields
' back through uspUpdateRecurringPayment and takes the record's ID from an output parameter.
' TryLock and UnLock call uspLockRecord and uspUnLockRecord with record type "RecurPay" and keep
' LockUser in step with the result. Each method opens and closes its own connection, so nothing is
' held between calls, but ID must be set before Read, Delete, TryLock or UnLock.
Imports System.Data.SqlClient
Imports NorteVo

''' <summary>
''' No amount is validated or recalculated in this class: net, VAT and gross values and their
''' base-currency copies are stored exactly as set or read, so keeping them consistent is up to
''' whoever sets them.
''' </summary>
Public Class RecurringPayment

#Region "Private Variables"
    Private m_ID As Int32
    ''' <summary>
    ''' Stored as an opaque string and sent as NVarChar(4096); no method here parses it.
    ''' </summary>
    Private m_RecurrenceInfo As String
    ''' <summary>
    ''' AddUpdate sends this as NVarChar(10), whereas ReadAllRecurringPayments filters on a type
    ''' passed separately as NChar(1).
    ''' </summary>
    Private m_Type As String
    Private m_BranchID As Int32
    Private m_OrgID As String
    Private m_PropertyID As Int32
    Private m_PaymentType As String
    Private m_Department As String
    Private m_Ref As String
    Private m_Notes As String
    Private m_VATNumber As String
    Private m_VATRate As Decimal
    Private m_NonVAT As Char
    Private m_ECSupply As Char
    Private m_ISOCurrencyCode As String
    ''' <summary>
    ''' Sent as SQL money, which keeps four decimal places, as are the other five amount fields.
    ''' </summary>
    Private m_ValueNET As Decimal
    Private m_ValueVAT As Decimal
    Private m_ValueGross As Decimal
    Private m_BaseISOCurrencyCode As String
    Private m_BaseCurrencyValueNET As Decimal
    Private m_BaseCurrencyValueVAT As Decimal
    Private m_BaseCurrencyValueGross As Decimal
    Private m_PaymentStatus As Char
    Private m_PaymentMethod As Char
    Private m_PaymentRef As String
    Private m_Flag As Char
    Private m_AdjustmentType As Char
    Private m_LockUser As String
    ''' <summary>
    ''' When left at Date's default value, AddUpdate sends NULL instead; Read leaves it untouched
    ''' when the column is NULL.
    ''' </summary>
    Private m_LastPaymentRecordDate As Date
    ''' <summary>
    ''' Filled only by Read; AddUpdate sends neither this nor LastUpdatedUser, passing the caller's
    ''' user ID instead.
    ''' </summary>
    Private m_LastUpdatedTime As Date
    Private m_LastUpdatedUser As String
    ''' <summary>
    ''' PropertyName and OrgName are filled by Read from ordinals 33 and 32 and are never sent by
    ''' AddUpdate.
    ''' </summary>
    Private m_PropertyName As String
    Private m_OrgName As String
    ''' <summary>
    ''' Loaded by Read from ordinal 31 but not passed by AddUpdate, so changing it here does not
    ''' reach the database.
    ''' </summary>
    Private m_ParentID As Integer
    ''' <summary>
    ''' Nothing until the first Read, then replaced by a new list from the second result set on each
    ''' Read; AddUpdate does not save it.
    ''' </summary>
    Private m_RecurringChildPayments As List(Of RecurringChildPayment)
    ''' <summary>
    ''' Last column Read expects (ordinal 34) and the last input parameter AddUpdate sends.
    ''' </summary>
    Private m_BankAccountID As Integer
#End Region

#Region "Public Properties"
    Public Property ID() As Int32
        Get
            Return m_ID
        End Get
        Set(ByVal value As Int32)
            m_ID = value
        End Set
    End Property

    Public Property RecurrenceInfo() As String
        Get
            Return m_RecurrenceInfo
        End Get
        Set(ByVal value As String)
            m_RecurrenceInfo = value
        End Set
    End Property

    Public Property Type() As String
        Get
            Return m_Type
        End Get
        Set(ByVal value As String)
            m_Type = value
        End Set
    End Property

    Public Property BranchID() As Int32
        Get
            Return m_BranchID
        End Get
        Set(ByVal value As Int32)
            m_BranchID = value
        End Set
    End Property

    Public Property OrgID() As String
        Get
            Return m_OrgID
        End Get
        Set(ByVal value As String)
            m_OrgID = value
        End Set
    End Property

    Public Property PropertyID() As Int32
        Get
            Return m_PropertyID
        End Get
        Set(ByVal value As Int32)
            m_PropertyID = value
        End Set
    End Property

    Public Property PaymentType() As String
        Get
            Return m_PaymentType
        End Get
        Set(ByVal value As String)
            m_PaymentType = value
        End Set
    End Property

    Public Property Department() As String
        Get
            Return m_Department
        End Get
        Set(ByVal value As String)
            m_Department = value
        End Set
    End Property

    Public Property Ref() As String
        Get
            Return m_Ref
        End Get
        Set(ByVal value As String)
            m_Ref = value
        End Set
    End Property

    Public Property Notes() As String
        Get
            Return m_Notes
        End Get
        Set(ByVal value As String)
            m_Notes = value
        End Set
    End Property

    Public Property VATNumber() As String
        Get
            Return m_VATNumber
        End Get
        Set(ByVal value As String)
            m_VATNumber = value
        End Set
    End Property

    Public Property VATRate() As Decimal
        Get
            Return m_VATRate
        End Get
        Set(ByVal value As Decimal)
            m_VATRate = value
        End Set
    End Property

    Public Property NonVAT() As Char
        Get
            Return m_NonVAT
        End Get
        Set(ByVal value As Char)
            m_NonVAT = value
        End Set
    End Property

    Public Property ECSupply() As Char
        Get
            Return m_ECSupply
        End Get
        Set(ByVal value As Char)
            m_ECSupply = value
        End Set
    End Property

    Public Property ISOCurrencyCode() As String
        Get
            Return m_ISOCurrencyCode
        End Get
        Set(ByVal value As String)
            m_ISOCurrencyCode = value
        End Set
    End Property

    Public Property ValueNET() As Decimal
        Get
            Return m_ValueNET
        End Get
        Set(ByVal value As Decimal)
            m_ValueNET = value
        End Set
    End Property

    Public Property ValueVAT() As Decimal
        Get
            Return m_ValueVAT
        End Get
        Set(ByVal value As Decimal)
            m_ValueVAT = value
        End Set
    End Property

    Public Property ValueGross() As Decimal
        Get
            Return m_ValueGross
        End Get
        Set(ByVal value As Decimal)
            m_ValueGross = value
        End Set
    End Property

    Public Property BaseISOCurrencyCode() As String
        Get
            Return m_BaseISOCurrencyCode
        End Get
        Set(ByVal value As String)
            m_BaseISOCurrencyCode = value
        End Set
    End Property

    Public Property BaseCurrencyValueNET() As Decimal
        Get
            Return m_BaseCurrencyValueNET
        End Get
        Set(ByVal value As Decimal)
            m_BaseCurrencyValueNET = value
        End Set
    End Property

    Public Property BaseCurrencyValueVAT() As Decimal
        Get
            Return m_BaseCurrencyValueVAT
        End Get
        Set(ByVal value As Decimal)
            m_BaseCurrencyValueVAT = value
        End Set
    End Property

    Public Property BaseCurrencyValueGross() As Decimal
        Get
            Return m_BaseCurrencyValueGross
        End Get
        Set(ByVal value As Decimal)
            m_BaseCurrencyValueGross = value
        End Set
    End Property

    Public Property PaymentStatus() As Char
        Get
            Return m_PaymentStatus
        End Get
        Set(ByVal value As Char)
            m_PaymentStatus = value
        End Set
    End Property

    Public Property PaymentMethod() As Char
        Get
            Return m_PaymentMethod
        End Get
        Set(ByVal value As Char)
            m_PaymentMethod = value
        End Set
    End Property

    Public Property PaymentRef() As String
        Get
            Return m_PaymentRef
        End Get
        Set(ByVal value As String)
            m_PaymentRef = value
        End Set
    End Property

    Public Property Flag() As Char
        Get
            Return m_Flag
        End Get
        Set(ByVal value As Char)
            m_Flag = value
        End Set
    End Property

    Public Property AdjustmentType() As Char
        Get
            Return m_AdjustmentType
        End Get
        Set(ByVal value As Char)
            m_AdjustmentType = value
        End Set
    End Property

    Public Property LockUser() As String
        Get
            Return m_LockUser
        End Get
        Set(ByVal value As String)
            m_LockUser = value
        End Set
    End Property

    Public Property LastPaymentRecordDate() As Date
        Get
            Return m_LastPaymentRecordDate
        End Get
        Set(ByVal value As Date)
            m_LastPaymentRecordDate = value
        End Set
    End Property

    Public Property LastUpdatedTime() As Date
        Get
            Return m_LastUpdatedTime
        End Get
        Set(ByVal value As Date)
            m_LastUpdatedTime = value
        End Set
    End Property

    Public Property LastUpdatedUser() As String
        Get
            Return m_LastUpdatedUser
        End Get
        Set(ByVal value As String)
            m_LastUpdatedUser = value
        End Set
    End Property

    Public Property PropertyName() As String
        Get
            Return m_PropertyName
        End Get
        Set(ByVal value As String)
            m_PropertyName = value
        End Set
    End Property

    Public Property OrgName() As String
        Get
            Return m_OrgName
        End Get
        Set(ByVal value As String)
            m_OrgName = value
        End Set
    End Property

    Public Property ParentID() As Integer
        Get
            Return m_ParentID
        End Get
        Set(ByVal value As Integer)
            m_ParentID = value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the list itself, not a copy, so items a caller adds or removes change
    ''' this object's list directly.
    ''' </summary>
    Public Property RecurringChildPayments() As List(Of RecurringChildPayment)
        Get
            Return m_RecurringChildPayments
        End Get
        Set(ByVal value As List(Of RecurringChildPayment))
            m_RecurringChildPayments = value
        End Set
    End Property

    Public Property BankAccountID() As Integer
        Get
            Return m_BankAccountID
        End Get
        Set(ByVal value As Integer)
            m_BankAccountID = value
        End Set
    End Property


#End Region

#Region "Public Methods"
    Public Function AddUpdate(ByVal pUserID As String) As Boolean
        Dim lConn As SqlConnection = New SqlConnection(gConn)
        Dim lCMD As SqlCommand = lConn.CreateCommand

        lCMD.CommandType = CommandType.StoredProcedure
        lCMD.CommandText = "uspUpdateRecurringPayment"
        lCMD.Parameters.Add("@ID", SqlDbType.Int).Value = m_ID
        ' Text parameters have fixed sizes: 4096 here, 10 for IDs and users, 1 for the Char codes
        ' and 3 for currency codes. SqlClient sends at most Size characters of a longer value.
        lCMD.Parameters.Add("@RecurrenceInfo", SqlDbType.NVarChar, 4096).Value = m_RecurrenceInfo
        lCMD.Parameters.Add("@Type", SqlDbType.NVarChar, 10).Value = m_Type
        lCMD.Parameters.Add("@BranchID", SqlDbType.Int).Value = m_BranchID
        lCMD.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = m_OrgID
        lCMD.Parameters.Add("@PropertyID", SqlDbType.Int).Value = m_PropertyID
        lCMD.Parameters.Add("@PaymentType", SqlDbType.NVarChar, 50).Value = m_PaymentType
        lCMD.Parameters.Add("@Department", SqlDbType.NVarChar, 50).Value = m_Department
        lCMD.Parameters.Add("@Ref", SqlDbType.NVarChar, 1024).Value = m_Ref
        lCMD.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = m_Notes
        lCMD.Parameters.Add("@VATNumber", SqlDbType.NVarChar, 15).Value = m_VATNumber
        lCMD.Parameters.Add("@VATRate", SqlDbType.Decimal).Value = m_VATRate
        lCMD.Parameters.Add("@NonVAT", SqlDbType.NChar, 1).Value = m_NonVAT
        lCMD.Parameters.Add("@ECSupply", SqlDbType.NChar, 1).Value = m_ECSupply
        lCMD.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = m_ISOCurrencyCode
        lCMD.Parameters.Add("@ValueNET", SqlDbType.Money).Value = m_ValueNET
        lCMD.Parameters.Add("@ValueVAT", SqlDbType.Money).Value = m_ValueVAT
        lCMD.Parameters.Add("@ValueGross", SqlDbType.Money).Value = m_ValueGross
        lCMD.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = m_BaseISOCurrencyCode
        lCMD.Parameters.Add("@BaseCurrencyValueNET", SqlDbType.Money).Value = m_BaseCurrencyValueNET
        lCMD.Parameters.Add("@BaseCurrencyValueVAT", SqlDbType.Money).Value = m_BaseCurrencyValueVAT
        lCMD.Parameters.Add("@BaseCurrencyValueGross", SqlDbType.Money).Value = m_BaseCurrencyValueGross
        lCMD.Parameters.Add("@PaymentStatus", SqlDbType.NChar, 1).Value = m_PaymentStatus
        lCMD.Parameters.Add("@PaymentMethod", SqlDbType.NChar, 1).Value = m_PaymentMethod
        lCMD.Parameters.Add("@PaymentRef", SqlDbType.NVarChar, 50).Value = m_PaymentRef
        lCMD.Parameters.Add("@AdjustmentType", SqlDbType.NChar, 1).Value = m_AdjustmentType
        lCMD.Parameters.Add("@Flag", SqlDbType.NChar, 1).Value = m_Flag
        lCMD.Parameters.Add("@LockUser", SqlDbType.NVarChar, 10).Value = m_LockUser
        ' An unset Date is 00:00 on 1 January of year 1, which SQL DateTime cannot hold because
        ' its range starts in 1753, so that default is sent as NULL.
        If Me.LastPaymentRecordDate = Nothing Then
            lCMD.Parameters.Add("@LastPaymentRecordDate", SqlDbType.DateTime).Value = DBNull.Value
        Else
            lCMD.Parameters.Add("@LastPaymentRecordDate", SqlDbType.DateTime).Value = Me.LastPaymentRecordDate
        End If
        lCMD.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        lCMD.Parameters.Add("@BankAccountID", SqlDbType.Int).Value = m_BankAccountID
        ' Output only; its value exists after ExecuteNonQuery returns, which is why ID is assigned
        ' after the call and not before.
        lCMD.Parameters.Add("@OutID", SqlDbType.Int).Direction = ParameterDirection.Output

        Try
            lConn.Open()
            lCMD.ExecuteNonQuery()
            Me.ID = lCMD.Parameters("@OutID").Value
        Catch lEX As Exception
            ' A bare Throw keeps the original stack trace while still letting Finally close the
            ' connection.
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCMD.Dispose()
            lCMD = Nothing
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Loads the record whose key is in ID. A field whose column is NULL keeps the value it had
    ''' before the call, so reading into a reused object can leave old values in place. If the first
    ''' result set has no rows, no header field changes; if it has several, the last row wins.
    ''' </summary>
    Public Sub Read(ByVal pUserID As String)
        Dim lConn As New SqlClient.SqlConnection(gConn)
        Dim lCMD As SqlCommand = lConn.CreateCommand

        lCMD.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        lCMD.CommandText = "uspGetRecurringPayment"
        lCMD.CommandType = CommandType.StoredProcedure

        Try
            lConn.Open()
            Dim lDR As SqlClient.SqlDataReader = lCMD.ExecuteReader
            ' Ordinals must match the procedure's column order exactly. OrgName is ordinal 32 and
            ' PropertyName 33, the reverse of their field order above.
            While lDR.Read
                If Not lDR.IsDBNull(0) Then
                    m_ID = lDR.GetInt32(0)
                End If
                If Not lDR.IsDBNull(1) Then
                    m_RecurrenceInfo = lDR.GetString(1)
                End If
                If Not lDR.IsDBNull(2) Then
                    m_Type = lDR.GetString(2)
                End If
                If Not lDR.IsDBNull(3) Then
                    m_BranchID = lDR.GetInt32(3)
                End If
                If Not lDR.IsDBNull(4) Then
                    m_OrgID = lDR.GetString(4)
                End If
                If Not lDR.IsDBNull(5) Then
                    m_PropertyID = lDR.GetInt32(5)
                End If
                If Not lDR.IsDBNull(6) Then
                    m_PaymentType = lDR.GetString(6)
                End If
                If Not lDR.IsDBNull(7) Then
                    m_Department = lDR.GetString(7)
                End If
                If Not lDR.IsDBNull(8) Then
                    m_Ref = lDR.GetString(8)
                End If
                If Not lDR.IsDBNull(9) Then
                    m_Notes = lDR.GetString(9)
                End If
                If Not lDR.IsDBNull(10) Then
                    m_VATNumber = lDR.GetString(10)
                End If
                If Not lDR.IsDBNull(11) Then
                    m_VATRate = lDR.GetDecimal(11)
                End If
                If Not lDR.IsDBNull(12) Then
                    ' GetString returns the one-character value as a String, and assigning it to a
                    ' Char field keeps its first character; the other Char columns work the same
                    ' way.
                    m_NonVAT = lDR.GetString(12)
                End If
                If Not lDR.IsDBNull(13) Then
                    m_ECSupply = lDR.GetString(13)
                End If
                If Not lDR.IsDBNull(14) Then
                    m_ISOCurrencyCode = lDR.GetString(14)
                End If
                If Not lDR.IsDBNull(15) Then
                    ' GetDecimal reads the money columns straight into the Decimal fields.
                    m_ValueNET = lDR.GetDecimal(15)
                End If
                If Not lDR.IsDBNull(16) Then
                    m_ValueVAT = lDR.GetDecimal(16)
                End If
                If Not lDR.IsDBNull(17) Then
                    m_ValueGross = lDR.GetDecimal(17)
                End If
                If Not lDR.IsDBNull(18) Then
                    m_BaseISOCurrencyCode = lDR.GetString(18)
                End If
                If Not lDR.IsDBNull(19) Then
                    m_BaseCurrencyValueNET = lDR.GetDecimal(19)
                End If
                If Not lDR.IsDBNull(20) Then
                    m_BaseCurrencyValueVAT = lDR.GetDecimal(20)
                End If
                If Not lDR.IsDBNull(21) Then
                    m_BaseCurrencyValueGross = lDR.GetDecimal(21)
                End If
                If Not lDR.IsDBNull(22) Then
                    m_PaymentStatus = lDR.GetString(22)
                End If
                If Not lDR.IsDBNull(23) Then
                    m_PaymentMethod = lDR.GetString(23)
                End If
                If Not lDR.IsDBNull(24) Then
                    m_PaymentRef = lDR.GetString(24)
                End If
                If Not lDR.IsDBNull(25) Then
                    m_Flag = lDR.GetString(25)
                End If
                If Not lDR.IsDBNull(26) Then
                    m_AdjustmentType = lDR.GetString(26)
                End If
                If Not lDR.IsDBNull(27) Then
                    m_LockUser = lDR.GetString(27)
                End If
                If Not lDR.IsDBNull(28) Then
                    ' A NULL here leaves a fresh object at Date's default, the same value
                    ' AddUpdate turns back into NULL, so an empty date round-trips.
                    m_LastPaymentRecordDate = lDR.GetDateTime(28)
                End If
                If Not lDR.IsDBNull(29) Then
                    m_LastUpdatedTime = lDR.GetDateTime(29)
                End If
                If Not lDR.IsDBNull(30) Then
                    m_LastUpdatedUser = lDR.GetString(30)
                End If
                If Not lDR.IsDBNull(31) Then
                    m_ParentID = lDR.GetInt32(31)
                End If
                If Not lDR.IsDBNull(32) Then
                    m_OrgName = lDR.GetString(32)
                End If
                If Not lDR.IsDBNull(33) Then
                    m_PropertyName = lDR.GetString(33)
                End If
                If Not lDR.IsDBNull(34) Then
                    m_BankAccountID = lDR.GetInt32(34)
                End If
            End While

            ' The Boolean result is not checked; if the procedure returns only one result set, the
            ' loop below reads no rows and the child list stays empty.
            lDR.NextResult()
            ' A fresh list replaces any earlier one, so repeated Reads do not pile up duplicate
            ' children.
            RecurringChildPayments = New List(Of RecurringChildPayment)
            While lDR.Read()
                Dim lChildPayment As New RecurringChildPayment
                If Not lDR.IsDBNull(0) Then
                    lChildPayment.ID = lDR.GetInt32(0)
                End If
                If Not lDR.IsDBNull(1) Then
                    lChildPayment.PaymentType = lDR.GetString(1)
                End If
                If Not lDR.IsDBNull(2) Then
                    lChildPayment.Department = lDR.GetString(2)
                End If
                If Not lDR.IsDBNull(3) Then
                    ' NULL amounts on child lines are set to 0 rather than skipped, unlike the
                    ' header fields, so each child always gets all three amounts assigned.
                    lChildPayment.ValueNet = lDR.GetSqlMoney(3)
                Else
                    lChildPayment.ValueNet = 0
                End If
                If Not lDR.IsDBNull(4) Then
                    lChildPayment.ValueVAT = lDR.GetSqlMoney(4)
                Else
                    lChildPayment.ValueVAT = 0
                End If
                If Not lDR.IsDBNull(5) Then
                    lChildPayment.ValueGross = lDR.GetSqlMoney(5)
                Else
                    lChildPayment.ValueGross = 0
                End If
                If Not lDR.IsDBNull(6) Then
                    lChildPayment.Ref = lDR.GetString(6)
                End If
                ' Children are kept in the order the procedure returns them.
                RecurringChildPayments.Add(lChildPayment)
            End While

            lDR.Close()
        Catch ex As Exception
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCMD.Dispose()
            lCMD = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Removes the record whose key is in ID via uspDeleteRecurringPayment. Returns True whenever
    ''' the procedure runs without error, however many rows it affected; exceptions from opening or
    ''' executing reach the caller through both Catch blocks.
    ''' </summary>
    Public Function Delete() As Boolean
        Try
            Dim lConn As New SqlClient.SqlConnection(gConn)
            ' Unlike the other methods, the connection is opened before the command is built; the
            ' inner Finally releases it once the command has run.
            lConn.Open()
            Dim lCMD As SqlClient.SqlCommand = lConn.CreateCommand
            lCMD.Parameters.Add("@ID", SqlDbType.Int).Value = ID

            lCMD.CommandText = "uspDeleteRecurringPayment"
            lCMD.CommandType = CommandType.StoredProcedure

            Try
                lCMD.ExecuteNonQuery()
            Catch ex As Exception
                Throw
            Finally
                lConn.Close()
                lConn.Dispose()
                lConn = Nothing
                lCMD.Dispose()
                lCMD = Nothing

            End Try
        Catch ex As Exception
            Throw
        End Try

        Return True
    End Function
    ''' <summary>
    ''' Returns every row uspGetRecurringPayments yields for a branch and type as a new DataTable,
    ''' independent of this object's fields. The type parameter has Size 1, so at most its first
    ''' character is sent; a value such as "Sales" would go out as "S".
    ''' </summary>
    Public Function ReadAllRecurringPayments(pBranchID As Int32, pType As String) As DataTable
        ReadAllRecurringPayments = New DataTable
        Dim lConn As SqlConnection = New SqlConnection(gConn)
        Dim lCMD As SqlCommand = lConn.CreateCommand
        lCMD.CommandText = "uspGetRecurringPayments"
        lCMD.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        lCMD.Parameters.Add("@Type", SqlDbType.NChar, 1).Value = pType
        lCMD.CommandType = CommandType.StoredProcedure

        Dim lDA As SqlDataAdapter = New SqlDataAdapter(lCMD)
        Try
            lConn.Open()
            lDA.Fill(ReadAllRecurringPayments)
        Catch ex As Exception
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lDA.Dispose()
            lDA = Nothing
            lCMD.Dispose()
            lCMD = Nothing
        End Try
    End Function

    Public Function TryLock(ByVal pUserID As String) As Integer

        Dim lReturnValue As Integer
        '1. Open a DB connection
        Dim lConn As New SqlClient.SqlConnection(gConn)
        '2. Create a command object to open the connection
        Dim lCMD As SqlClient.SqlCommand = lConn.CreateCommand
        lCMD.CommandType = CommandType.Text
        '3. Add the parameters for the stored procedure
        lCMD.Parameters.Add("@RecordType", SqlDbType.NVarChar, 10).Value = "RecurPay"
        lCMD.Parameters.Add("@RecordID", SqlDbType.Int).Value = ID
        lCMD.Parameters.Add("@EntityName", SqlDbType.NVarChar, 50).Value = DBNull.Value
        lCMD.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        ' Added as @Returncode but fetched below as @ReturnCode; the parameter collection's lookup
        ' by name falls back to a case-insensitive match, so both names reach this parameter.
        lCMD.Parameters.Add("@Returncode", SqlDbType.Int).Direction = ParameterDirection.Output
        lCMD.Parameters.Add("@LockUser", SqlDbType.NVarChar, 10).Direction = ParameterDirection.Output
        '4. Set the command text (stored procedure name or SQL statement)
        lCMD.CommandText = "uspLockRecord"
        '5. Set the command type
        lCMD.CommandType = CommandType.StoredProcedure

        Try
            '6. Open the connection & execute the command
            lConn.Open()
            lCMD.ExecuteNonQuery()
            lReturnValue = lCMD.Parameters("@ReturnCode").Value
            ' Maps a NULL lock owner to Nothing, so callers test LockUser with Is Nothing rather
            ' than against DBNull.
            If lCMD.Parameters("@LockUser").Value Is DBNull.Value Then
                Me.LockUser = Nothing
            Else
                Me.LockUser = lCMD.Parameters("@LockUser").Value
            End If
        Catch ex As Exception
            ' -1 marks the exception path; the procedure's own return codes are passed through
            ' uninterpreted.
            lReturnValue = -1
            ' Reports the exception with the current user, application name and version and the
            ' mail settings from InsightSettings instead of rethrowing, so the caller only sees
            ' the -1.
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, InsightSettings.gUser.ID, InsightSettings.gAppName, InsightSettings.gAppVersionMajor + "." + InsightSettings.gAppVersionMinor, InsightSettings.gCompanyName, Nothing, InsightSettings.gSMTPServer, InsightSettings.gSMTPServerPort, InsightSettings.gSMTPServerUseSSL, InsightSettings.gEmailUserName, InsightSettings.gEmailPassword)
        Finally
            '7. Close the connection
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCMD.Dispose()
            lCMD = Nothing
        End Try

        Return lReturnValue
    End Function

    Public Function UnLock() As Integer

        Dim lReturnValue As Integer
        '1. Open a DB connection
        Dim lConn As New SqlClient.SqlConnection(gConn)
        '2. Create a command object to open the connection
        Dim lCMD As SqlClient.SqlCommand = lConn.CreateCommand
        lCMD.CommandType = CommandType.Text
        '3. Add the parameters for the stored procedure
        lCMD.Parameters.Add("@RecordType", SqlDbType.NVarChar, 10).Value = "RecurPay"
        lCMD.Parameters.Add("@RecordID", SqlDbType.Int).Value = ID
        lCMD.Parameters.Add("@EntityName", SqlDbType.NVarChar, 50).Value = DBNull.Value
        lCMD.Parameters.Add("@Returncode", SqlDbType.Int).Direction = ParameterDirection.Output
        '4. Set the command text (stored procedure name or SQL statement)
        lCMD.CommandText = "uspUnLockRecord"
        '5. Set the command type
        lCMD.CommandType = CommandType.StoredProcedure

        Try
            '6. Open the connection & execute the command
            lConn.Open()
            lCMD.ExecuteNonQuery()
            lReturnValue = lCMD.Parameters("@ReturnCode").Value
            LockUser = Nothing
        Catch ex As Exception
            lReturnValue = -1
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, InsightSettings.gUser.ID, InsightSettings.gAppName, InsightSettings.gAppVersionMajor + "." + InsightSettings.gAppVersionMinor, InsightSettings.gCompanyName, Nothing, InsightSettings.gSMTPServer, InsightSettings.gSMTPServerPort, InsightSettings.gSMTPServerUseSSL, InsightSettings.gEmailUserName, InsightSettings.gEmailPassword)
        Finally
            '7. Close the connection
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCMD.Dispose()
            lCMD = Nothing
        End Try
        Return lReturnValue
    End Function


#End Region

End Class
