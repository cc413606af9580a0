' Loads read-only lists for client and supplier screens from SQL Server stored procedures:
' discount rates, equipment, property inventory, client jobs, supplier expenses, quotations,
' contracts and purchase orders. Each function builds its own connection from gConn and runs a
' single stored procedure with typed parameters. It then either fills a DataTable whose columns
' come straight from the procedure, or reads rows with a SqlDataReader and copies non-null
' columns, by ordinal position, into new objects. Apart from the global connection string and
' settings such as gSystemViewAdjustments, the calls share no state, so they can run in any order.
' On errors, most list readers report to UnhandledExceptionHandler and return the rows read so
' far, while the DataTable functions and GetPropertyInventoryList rethrow to the caller.
Imports System.Data.SqlClient
Imports NorteVo
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraEditors
Imports DevExpress.XtraScheduler
Imports DevExpress.Utils.Showing
Imports DevExpress.Utils
Imports System.Drawing
Imports DevExpress.XtraScheduler.iCalendar
Imports MimeKit
Imports SOLMELIN
Imports SOLMELIN.ShortTermLet
Imports System.Windows.Forms
Imports DevExpress.XtraRichEdit.Model
Imports DevExpress.XtraRichEdit.API.Native
Imports System.ComponentModel
Imports DevExpress.XtraTreeList
Imports System.Math
Imports SOLMELIN.AccountingIntegration
Imports DevExpress.XtraPrinting
Imports SOLMELIN.FinancialTransactions
Imports DevExpress.XtraPrinting.BrickExporters.MigraDocRendering

Partial Public Module CommonFormsubs

#Region "Discount Rates"

    ''' <summary>
    ''' Builds DiscountRate objects from columns 1, 2, 3 and 6 of the result; columns 0, 4 and 5 are
    ''' never read. A NULL column leaves that property at whatever the DiscountRate constructor
    ''' sets. If the procedure returns no rows, the caller gets an empty list, not Nothing.
    ''' </summary>
    Public Function GetDiscountRates() As List(Of DiscountRate)
        Dim returnValue As New List(Of DiscountRate)
        Dim Conn As New SqlConnection(gConn)
        Dim cmd As SqlCommand = Conn.CreateCommand
        cmd.CommandText = "uspGetDiscountRates"
        cmd.CommandType = CommandType.StoredProcedure
        Try
            Conn.Open()
            Dim reader As SqlDataReader = cmd.ExecuteReader()
            While reader.Read()
                Dim dr As New DiscountRate
                ' Columns are read by position, not name, so the procedure's column order must
                ' stay fixed. If a column moves, the wrong value lands in a property, or a typed
                ' getter such as GetString throws an InvalidCastException when the column type no
                ' longer matches.
                If Not reader.IsDBNull(1) Then dr.DiscountGroup = reader.GetString(1)
                If Not reader.IsDBNull(2) Then dr.Category = reader.GetString(2)
                If Not reader.IsDBNull(3) Then dr.DiscountPercentage = reader.GetDecimal(3)
                If Not reader.IsDBNull(6) Then dr.Description = reader.GetString(6)
                returnValue.Add(dr)
            End While
            reader.Close()
            reader = Nothing
        Catch ex As Exception
            ' The error is reported, with the user, application version, company and mail
            ' settings, and is not rethrown. Execution then reaches the Return below, so a failure
            ' partway through gives the caller a partial or empty list instead of an exception.
            Call UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            ' The Finally block closes and disposes the connection whether the read succeeded or
            ' failed, so a pooled connection is released on every path.
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing

            cmd.Dispose()
            cmd = Nothing
        End Try
        Return returnValue
    End Function

#End Region

#Region "Equipment"
    ''' <summary>
    ''' Returns the equipment search results as a DataTable; its column names and types are whatever
    ''' uspSearchEquipment returns. With no matching rows, the table comes back empty.
    ''' </summary>
    Public Function SearchEquipmentDT() As DataTable
        Dim dt As New DataTable
        Dim Conn As New SqlConnection(gConn)
        Dim cmd As SqlCommand = Conn.CreateCommand
        cmd.CommandText = "uspSearchEquipment"
        cmd.CommandType = CommandType.StoredProcedure
        ' Fill is called on a connection that is already open; in that case the adapter leaves the
        ' connection open, so the Finally block is what closes it.
        Dim da = New SqlDataAdapter(cmd)
        Try
            Conn.Open()
            da.Fill(dt)
        Catch ex As SqlException
            Throw
        Finally
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing
            da.Dispose()
            da = Nothing
            cmd.Dispose()
            cmd = Nothing
        End Try
        Return dt
    End Function
#End Region

#Region "Property Inventory"

    Public Function GetPropertyInventoryListDT(pType As String, pPropertyID As Integer, pTenancyID As Integer, pRoomID As Integer) As DataTable
        Dim dt As New DataTable
        Dim Conn As New SqlConnection(gConn)
        Dim cmd As SqlCommand = Conn.CreateCommand
        cmd.CommandText = "uspGetInventoryList"
        ' The parameter is declared as a fixed Char of length 1, so pType is expected to be a
        ' one-character code.
        cmd.Parameters.Add("@Type", SqlDbType.Char, 1).Value = pType
        cmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = pPropertyID
        If pRoomID = 0 Then
            cmd.Parameters.Add("@RoomID", SqlDbType.Int).Value = DBNull.Value
        Else
            cmd.Parameters.Add("@RoomID", SqlDbType.Int).Value = pRoomID
        End If
        If pTenancyID = 0 Then
            cmd.Parameters.Add("@TenancyID", SqlDbType.Int).Value = DBNull.Value
        Else
            cmd.Parameters.Add("@TenancyID", SqlDbType.Int).Value = pTenancyID
        End If

        cmd.CommandType = CommandType.StoredProcedure
        Dim da = New SqlDataAdapter(cmd)
        Try
            Conn.Open()
            da.Fill(dt)
        Catch ex As SqlException
            Throw
        Finally
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing
            da.Dispose()
            da = Nothing
            cmd.Dispose()
            cmd = Nothing
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Uses the same parameters and the same zero-to-NULL rule as GetPropertyInventoryListDT, but
    ''' maps each row into a PropertyInventory object from columns 0 to 7. Unlike the other list
    ''' readers in this module, any exception is rethrown, so callers see a failure instead of an
    ''' empty list.
    ''' </summary>
    Public Function GetPropertyInventoryList(pType As String, pPropertyID As Integer, pTenancyID As Integer, pRoomID As Integer) As List(Of PropertyInventory)
        Dim returnValue As New List(Of PropertyInventory)
        Dim Conn As New SqlConnection(gConn)
        Dim cmd As SqlCommand = Conn.CreateCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@Type", SqlDbType.Char, 1).Value = pType
        cmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = pPropertyID
        If pRoomID = 0 Then
            cmd.Parameters.Add("@RoomID", SqlDbType.Int).Value = DBNull.Value
        Else
            cmd.Parameters.Add("@RoomID", SqlDbType.Int).Value = pRoomID
        End If
        If pTenancyID = 0 Then
            cmd.Parameters.Add("@TenancyID", SqlDbType.Int).Value = DBNull.Value
        Else
            cmd.Parameters.Add("@TenancyID", SqlDbType.Int).Value = pTenancyID
        End If


        Try
            Conn.Open()
            ' CommandText is set after the connection opens; this works because it only has to be
            ' set before ExecuteReader runs.
            cmd.CommandText = "uspGetInventoryList"
            Dim reader As SqlDataReader = cmd.ExecuteReader()
            While reader.Read()
                Dim dr As New PropertyInventory
                If Not reader.IsDBNull(0) Then dr.ID = reader.GetInt32(0)
                If Not reader.IsDBNull(1) Then dr.PropertyID = reader.GetInt32(1)
                If Not reader.IsDBNull(2) Then dr.TenancyID = reader.GetInt32(2)
                If Not reader.IsDBNull(3) Then dr.RoomID = reader.GetInt32(3)
                ' EquipmentID is read as a string, while the other ID columns are Int32, so column
                ' 4 must be a character column in the procedure's result.
                If Not reader.IsDBNull(4) Then dr.EquipmentID = reader.GetString(4)
                If Not reader.IsDBNull(5) Then dr.Make = reader.GetString(5)
                If Not reader.IsDBNull(6) Then dr.Model = reader.GetString(6)
                If Not reader.IsDBNull(7) Then dr.Description = reader.GetString(7)
                returnValue.Add(dr)
            End While
            reader.Close()
        Catch ex As Exception
            Throw
        Finally
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing

            cmd.Dispose()
            cmd = Nothing
        End Try
        Return returnValue
    End Function

#End Region

#Region "Property Transactions"
    Public Function GetJobsByClient(pClientID As String, pIncludeDeleted As Boolean) As List(Of JobSummaryInfo)
        Dim returnValue As New List(Of JobSummaryInfo)
        Dim Conn As New SqlConnection(gConn)
        Dim cmd As SqlCommand = Conn.CreateCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "uspGetInvoiceSummaryByClient"
        ' The client ID is sent as NVarChar(10). GetQuotationsByClient sends the same value as a
        ' fixed-length NChar(10).
        cmd.Parameters.Add("@ClientID", SqlDbType.NVarChar, 10).Value = pClientID
        cmd.Parameters.Add("@ViewAdjustments", SqlDbType.Bit).Value = gSystemViewAdjustments
        cmd.Parameters.Add("@IncludeDeleted", SqlDbType.Bit).Value = pIncludeDeleted
        cmd.Parameters.Add("@CalledFromPortal", SqlDbType.Bit).Value = 0
        Try
            Conn.Open()
            Dim reader As SqlDataReader = cmd.ExecuteReader()
            While reader.Read()
                Dim jsi As New JobSummaryInfo()
                If Not reader.IsDBNull(0) Then jsi.ID = reader.GetInt32(0)
                If Not reader.IsDBNull(1) Then jsi.ClientName = reader.GetString(1)
                If Not reader.IsDBNull(2) Then jsi.JobRef = reader.GetString(2)
                ' GetSqlMoney requires columns 3 to 5 to be SQL money columns; each value is then
                ' converted to Decimal for the object.
                If Not reader.IsDBNull(3) Then jsi.NetValue = CType(reader.GetSqlMoney(3), Decimal)
                If Not reader.IsDBNull(4) Then jsi.VATValue = CType(reader.GetSqlMoney(4), Decimal)
                If Not reader.IsDBNull(5) Then jsi.GrossValue = CType(reader.GetSqlMoney(5), Decimal)
                If Not reader.IsDBNull(6) Then jsi.InvoiceNumber = reader.GetInt32(6)
                If Not reader.IsDBNull(7) Then jsi.JobDate = reader.GetDateTime(7)
                If Not reader.IsDBNull(8) Then jsi.InvoiceDate = reader.GetDateTime(8)
                If Not reader.IsDBNull(9) Then jsi.JobStatus = reader.GetString(9)
                If Not reader.IsDBNull(10) Then jsi.JobOwner = reader.GetString(10)
                If Not reader.IsDBNull(11) Then jsi.ISOCurrencyCode = reader.GetString(11)
                If Not reader.IsDBNull(12) Then jsi.TemplateType = reader.GetString(12)
                ' Converting the string to Char keeps only its first character; for example, a
                ' column value of "CR" becomes "C". The same conversion is used for Flag below.
                If Not reader.IsDBNull(13) Then jsi.AdjustmentType = CType(reader.GetString(13), Char)
                If Not reader.IsDBNull(14) Then jsi.Flag = CType(reader.GetString(14), Char)
                If Not reader.IsDBNull(15) Then jsi.Deleted = reader.GetBoolean(15)
                ' Payment and outstanding amounts are read with GetDecimal rather than
                ' GetSqlMoney, so columns 16 and 17 must come back as decimal-compatible types.
                If Not reader.IsDBNull(16) Then jsi.PaymentValue = reader.GetDecimal(16)
                If Not reader.IsDBNull(17) Then jsi.OSAmount = reader.GetDecimal(17)

                ' Columns 18 to 20 are skipped. Status and the quotation validity fields come from
                ' columns 21 to 23, positions that differ from those used in
                ' GetQuotationsByClient.
                If Not reader.IsDBNull(21) Then jsi.Status = reader.GetString(21)
                If Not reader.IsDBNull(22) Then jsi.QuotationValidDays = reader.GetInt32(22)
                If Not reader.IsDBNull(23) Then jsi.QuotationValidUntil = reader.GetDateTime(23)

                returnValue.Add(jsi)
            End While
            reader.Close()
            reader = Nothing
        Catch ex As Exception
            Call UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing

            cmd.Dispose()
            cmd = Nothing
        End Try
        Return returnValue
    End Function

#End Region

#Region "Expenses"
    ''' <summary>
    ''' Returns the expense records for one supplier, filtered by the global adjustment-view
    ''' setting. Many result columns are skipped (12, 18, 22, 23, 30 to 34, 36 to 38 and 42), so the
    ''' procedure's column order must be kept exactly as it is for these ordinals to line up. Some
    ''' properties are given an explicit value when their column is NULL; the rest keep the Expense
    ''' defaults.
    ''' </summary>
    Public Function GetExpensesBySupplier(pSupplierID As String) As List(Of Expense)
        Dim returnValue As New List(Of Expense)
        Dim Conn As New SqlConnection(gConn)
        Dim cmd As SqlCommand = Conn.CreateCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "uspGetExpensesBySupplier"
        cmd.Parameters.Add("@SupplierID", SqlDbType.NVarChar, 10).Value = pSupplierID
        cmd.Parameters.Add("@ViewAdjustments", SqlDbType.Bit).Value = gSystemViewAdjustments
        Try
            Conn.Open()
            Dim reader As SqlDataReader = cmd.ExecuteReader()
            While reader.Read()
                Dim expense As New Expense()
                If Not reader.IsDBNull(0) Then expense.BranchID = reader.GetInt32(0)
                If Not reader.IsDBNull(1) Then expense.InvoiceNumber = reader.GetInt32(1)
                If Not reader.IsDBNull(2) Then expense.InvoiceDate = reader.GetDateTime(2)
                If Not reader.IsDBNull(3) Then expense.ID = reader.GetInt32(3)
                If Not reader.IsDBNull(4) Then expense.SupplierID = reader.GetString(4)
                If Not reader.IsDBNull(5) Then expense.SupplierName = reader.GetString(5)
                If Not reader.IsDBNull(6) Then expense.Ref = reader.GetString(6)
                If Not reader.IsDBNull(7) Then expense.ValueNet = reader.GetDecimal(7)
                If Not reader.IsDBNull(8) Then expense.ValueVAT = reader.GetDecimal(8)
                If Not reader.IsDBNull(9) Then expense.ValueGross = reader.GetDecimal(9)
                If Not reader.IsDBNull(10) Then expense.PaymentStatus = CType(reader.GetString(10), Char)
                If Not reader.IsDBNull(11) Then expense.PaymentDate = reader.GetDateTime(11)
                If Not reader.IsDBNull(13) Then expense.VATNumber = reader.GetString(13)
                If Not reader.IsDBNull(14) Then expense.VATRate = reader.GetDecimal(14)
                ' A one-character flag becomes a Boolean: "Y" gives True, any other value such as
                ' "N" gives False, and NULL also gives False.
                If Not reader.IsDBNull(15) Then expense.NonVat = (CType(reader.GetString(15), Char) = "Y") Else expense.NonVat = False
                If Not reader.IsDBNull(16) Then expense.ECSupply = (CType(reader.GetString(16), Char) = "Y") Else expense.ECSupply = False
                If Not reader.IsDBNull(17) Then expense.PurchaseType = reader.GetString(17)
                ' A NULL adjustment type becomes a single space character. GetJobsByClient, by
                ' contrast, leaves AdjustmentType at its default when the column is NULL.
                If Not reader.IsDBNull(19) Then expense.AdjustmentType = CType(reader.GetString(19), Char) Else expense.AdjustmentType = " "c
                If Not reader.IsDBNull(20) Then expense.Department = reader.GetString(20) '  Department
                ' When the column is NULL, PaymentMethod and, below, Flag are reset to Nothing
                ' instead of being left untouched. This keeps the behaviour predictable even if
                ' the Expense constructor were ever to preset them.
                If Not reader.IsDBNull(21) Then expense.PaymentMethod = CType(reader.GetString(21), Char) Else expense.PaymentMethod = Nothing '  PaymentMethod
                If Not reader.IsDBNull(24) Then expense.PaymentRef = reader.GetString(24)
                If Not reader.IsDBNull(25) Then expense.Flag = CType(reader.GetString(25), Char) Else expense.Flag = Nothing  'Flag
                If Not reader.IsDBNull(26) Then expense.ISOCurrencyCode = reader.GetString(26)
                If Not reader.IsDBNull(27) Then expense.Reconciled = reader.GetBoolean(27)
                If Not reader.IsDBNull(28) Then expense.ReconciledDate = reader.GetDateTime(28)
                If Not reader.IsDBNull(29) Then expense.ReconciledUser = reader.GetString(29)
                If Not reader.IsDBNull(35) Then expense.PropertyID = reader.GetInt32(35)
                If Not reader.IsDBNull(39) Then expense.BankedDate = reader.GetDateTime(39)
                If Not reader.IsDBNull(40) Then expense.SupplierPersonID = reader.GetString(40)
                If Not reader.IsDBNull(41) Then expense.Filename = reader.GetString(41)
                ' Column 43 is the last one read. Any extra columns the procedure returns beyond
                ' this are ignored.
                If Not reader.IsDBNull(43) Then expense.BankAccountID = reader.GetInt32(43)

                returnValue.Add(expense)

            End While
            reader.Close()
            reader = Nothing
        Catch ex As Exception
            Call UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing

            cmd.Dispose()
            cmd = Nothing
        End Try
        Return returnValue
    End Function

#End Region

#Region "Quotation"
    Public Function GetQuotationsByClient(pClientID As String) As List(Of JobSummaryInfo)
        Dim returnValue As New List(Of JobSummaryInfo)
        Dim Conn As New SqlConnection(gConn)
        Dim cmd As SqlCommand = Conn.CreateCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "uspGetQuotationSummaryByClient"
        ' The client ID is declared as fixed-length NChar(10), unlike the NVarChar(10) used in
        ' GetJobsByClient and GetContractsByClient.
        cmd.Parameters.Add("@ClientID", SqlDbType.NChar, 10).Value = pClientID
        cmd.Parameters.Add("@CalledFromPortal", SqlDbType.Bit).Value = 0
        Try
            Conn.Open()
            Dim reader As SqlDataReader = cmd.ExecuteReader()
            While reader.Read()
                Dim jsi As New JobSummaryInfo()
                If Not reader.IsDBNull(0) Then jsi.ID = reader.GetInt32(0)
                If Not reader.IsDBNull(1) Then jsi.ClientName = reader.GetString(1)
                If Not reader.IsDBNull(2) Then jsi.JobRef = reader.GetString(2)
                If Not reader.IsDBNull(3) Then jsi.NetValue = CType(reader.GetSqlMoney(3), Decimal)
                If Not reader.IsDBNull(4) Then jsi.VATValue = CType(reader.GetSqlMoney(4), Decimal)
                If Not reader.IsDBNull(5) Then jsi.GrossValue = CType(reader.GetSqlMoney(5), Decimal)
                If Not reader.IsDBNull(6) Then jsi.InvoiceNumber = reader.GetInt32(6)
                If Not reader.IsDBNull(7) Then jsi.JobDate = reader.GetDateTime(7)
                If Not reader.IsDBNull(8) Then jsi.InvoiceDate = reader.GetDateTime(8)
                If Not reader.IsDBNull(9) Then jsi.JobStatus = reader.GetString(9)
                If Not reader.IsDBNull(10) Then jsi.JobOwner = reader.GetString(10)
                If Not reader.IsDBNull(11) Then jsi.ISOCurrencyCode = reader.GetString(11)
                ' Status and the validity fields are read from columns 15 to 17 here, so this
                ' mapping cannot be swapped for the one in GetJobsByClient.
                If Not reader.IsDBNull(15) Then jsi.Status = reader.GetString(15)
                If Not reader.IsDBNull(16) Then jsi.QuotationValidDays = reader.GetInt32(16)
                If Not reader.IsDBNull(17) Then jsi.QuotationValidUntil = reader.GetDateTime(17)
                returnValue.Add(jsi)
            End While
            reader.Close()
            reader = Nothing
        Catch ex As Exception
            Call UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing

            cmd.Dispose()
            cmd = Nothing
        End Try
        Return returnValue
    End Function
#End Region

#Region "Contracts"

    ''' <summary>
    ''' Returns contract summaries for a client within one branch, reusing JobSummaryInfo. Only
    ''' columns 0 to 9 are mapped, so every other property, including the currency code and status,
    ''' keeps its default. There is no adjustment-view or portal parameter for this procedure.
    ''' </summary>
    Public Function GetContractsByClient(pBranchID As Integer, pClientID As String) As List(Of JobSummaryInfo)
        Dim returnValue As New List(Of JobSummaryInfo)
        Dim Conn As New SqlConnection(gConn)
        Dim cmd As SqlCommand = Conn.CreateCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "uspGetContractsSummaryByClient"
        cmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        cmd.Parameters.Add("@ClientID", SqlDbType.NVarChar, 10).Value = pClientID
        Try
            Conn.Open()
            Dim reader As SqlDataReader = cmd.ExecuteReader()
            While reader.Read()
                Dim jsi As New JobSummaryInfo()
                If Not reader.IsDBNull(0) Then jsi.ID = reader.GetInt32(0)
                If Not reader.IsDBNull(1) Then jsi.ClientName = reader.GetString(1)
                If Not reader.IsDBNull(2) Then jsi.JobRef = reader.GetString(2)
                If Not reader.IsDBNull(3) Then jsi.NetValue = CType(reader.GetSqlMoney(3), Decimal)
                If Not reader.IsDBNull(4) Then jsi.VATValue = CType(reader.GetSqlMoney(4), Decimal)
                If Not reader.IsDBNull(5) Then jsi.GrossValue = CType(reader.GetSqlMoney(5), Decimal)
                If Not reader.IsDBNull(6) Then jsi.InvoiceNumber = reader.GetInt32(6)
                If Not reader.IsDBNull(7) Then jsi.JobDate = reader.GetDateTime(7)
                If Not reader.IsDBNull(8) Then jsi.InvoiceDate = reader.GetDateTime(8)
                If Not reader.IsDBNull(9) Then jsi.JobStatus = reader.GetString(9)
                returnValue.Add(jsi)
            End While
            reader.Close()
            reader = Nothing
        Catch ex As Exception
            Call UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing

            cmd.Dispose()
            cmd = Nothing
        End Try
        Return returnValue
    End Function

#End Region

#Region "Purchase Orders"


    ''' <summary>
    ''' Returns purchase order summaries for a supplier, with the supplier ID sent as fixed-length
    ''' NChar(10). Values are copied from columns 0 to 13 in order. Status and Type keep only the
    ''' first character of their strings. Errors are reported and a partial or empty list is
    ''' returned.
    ''' </summary>
    Public Function GetPurchaseOrderBySupplier(pSupplierID As String) As List(Of PurchaseOrderSummary)
        Dim returnValue As New List(Of PurchaseOrderSummary)
        Dim Conn As New SqlConnection(gConn)
        Dim cmd As SqlCommand = Conn.CreateCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "uspGetPurchaseOrderSummaryBySupplier"
        cmd.Parameters.Add("@SupplierID", SqlDbType.NChar, 10).Value = pSupplierID
        Try
            Conn.Open()
            Dim reader As SqlDataReader = cmd.ExecuteReader()
            While reader.Read()
                Dim poi As New PurchaseOrderSummary()
                If Not reader.IsDBNull(0) Then poi.ID = reader.GetInt32(0)
                If Not reader.IsDBNull(1) Then poi.SupplierName = reader.GetString(1)
                If Not reader.IsDBNull(2) Then poi.OurRef = reader.GetString(2)
                If Not reader.IsDBNull(3) Then poi.YourRef = reader.GetString(3)
                ' Like the job summaries, the monetary columns 4 to 6 must be SQL money columns;
                ' each value is converted to Decimal.
                If Not reader.IsDBNull(4) Then poi.NetValue = CType(reader.GetSqlMoney(4), Decimal)
                If Not reader.IsDBNull(5) Then poi.VATValue = CType(reader.GetSqlMoney(5), Decimal)
                If Not reader.IsDBNull(6) Then poi.GrossValue = CType(reader.GetSqlMoney(6), Decimal)
                If Not reader.IsDBNull(7) Then poi.DateAddedd = reader.GetDateTime(7)
                If Not reader.IsDBNull(8) Then poi.TransactionDate = reader.GetDateTime(8)
                ' A multi-character status string is cut down to its first character; for example,
                ' "AP" is stored as "A".
                If Not reader.IsDBNull(9) Then poi.Status = CType(reader.GetString(9), Char)
                If Not reader.IsDBNull(10) Then poi.RequestedBy = reader.GetString(10)
                If Not reader.IsDBNull(11) Then poi.AuthoirsedBy = reader.GetString(11)
                If Not reader.IsDBNull(12) Then poi.ISOCurrencyCode = reader.GetString(12)
                If Not reader.IsDBNull(13) Then poi.Type = CType(reader.GetString(13), Char)
                returnValue.Add(poi)
            End While
            reader.Close()
            reader = Nothing
        Catch ex As Exception
            Call UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing

            cmd.Dispose()
            cmd = Nothing
        End Try
        Return returnValue
    End Function

#End Region

End Module
