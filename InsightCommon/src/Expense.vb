' Holds one expense record and moves it between memory and the database through stored procedures.
' Read fills the fields, child expenses and product lines from four result sets in turn. AddUpdate
' inserts or updates the row and, in one transaction, also applies product stock movements,
' supplier cost prices, a history entry and a linked purchase order status. Delete removes the
' row, its child links, a linked purchase order and its stock, inside the caller's transaction or
' its own. TryLock and UnLock guard editing with a record lock whose holder is kept in LockUser.
' Because this is a Structure, the ID and lists these methods write back appear only on the
' instance the method was called on, not on copies taken earlier.
Imports System.IO
Imports SOLMELIN
Imports NorteVo
Imports System.Data.SqlClient

Public Structure Expense
    ''' <summary>
    ''' Zero means the record is not yet stored, so AddUpdate inserts it and replaces this with the
    ''' new identity; any other value makes AddUpdate update that row and is the key for Read,
    ''' Delete and the lock calls.
    ''' </summary>
    Public ID As Integer
    Public BranchID As Integer
    ''' <summary>
    ''' A single-character code, sent as an NChar(1) parameter and read back from column 1.
    ''' </summary>
    Public TypeOfExpense As Char
    Public PurchaseType As String
    Public Ref As String
    Public InvoiceNumber As Integer
    ''' <summary>
    ''' Left at Nothing (the default Date), this is sent to the database as NULL by AddUpdate;
    ''' PaymentDate, BankedDate and ReconciledDate follow the same rule.
    ''' </summary>
    Public InvoiceDate As Date
    Public SupplierName As String
    Public SupplierRef As String
    ''' <summary>
    ''' AddUpdate sends both Nothing and an empty string as NULL, because VB string equality treats
    ''' Nothing and "" as equal; SupplierPersonID is handled the same way.
    ''' </summary>
    Public SupplierID As String
    Public Notes As String
    Public VATNumber As String
    Public VATRate As Decimal
    ''' <summary>
    ''' Stored as "Y"/"N" text rather than a bit; Read sets it to True only when the first character
    ''' of the column is "Y". ECSupply is handled the same way.
    ''' </summary>
    Public NonVat As Boolean
    Public ECSupply As Boolean
    Public ValueNet As Decimal
    Public ValueVAT As Decimal
    Public ValueGross As Decimal
    Public PaymentDate As Date
    ''' <summary>
    ''' "P" and "W" are the values that make AddUpdate move a linked purchase order to status "9".
    ''' </summary>
    Public PaymentStatus As Char
    Public PaymentMethod As Char
    Public PaymentRef As String
    Public DateAdded As Date
    Public UserId As String
    Public AdjustmentType As Char
    Public Department As String
    Public Flag As Char
    Public ISOCurrencyCode As String
    ''' <summary>
    ''' Set to the current user by Read, to the holder reported by TryLock, and cleared by UnLock;
    ''' AddUpdate does not send it.
    ''' </summary>
    Public LockUser As String
    ''' <summary>
    ''' Read treats a NULL column as True.
    ''' </summary>
    Public TillPayment As Boolean
    ''' <summary>
    ''' Zero is sent as NULL by AddUpdate.
    ''' </summary>
    Public PropertyID As Integer
    Public BankedDate As Date
    Public SupplierPersonID As String
    Public Filename As String
    Public Reconciled As Boolean
    Public ReconciledDate As Date
    Public ReconciledUser As String
    Public BankAccountID As Integer
    ''' <summary>
    ''' Set by Read from the fourth result set: True when any row there has a positive integer in
    ''' its first column.
    ''' </summary>
    Public PrePaymentAccuralExists As Boolean
    ''' <summary>
    ''' Replaced by a new list on each Read from the second result set, so after a Read it is empty
    ''' rather than Nothing when there are no children.
    ''' </summary>
    Public ChildExpenses As List(Of ChildExpense)
    ''' <summary>
    ''' Filled by Read from the third result set; Delete walks this list to void stock, so products
    ''' are reversed only if the list was loaded or set before Delete is called.
    ''' </summary>
    Public ExpenseProductList As List(Of ExpenseProduct)


    ''' <summary>
    ''' Writes the expense and its dependent changes in one transaction and returns the row's ID.
    ''' Lines in pProductUpdates are acted on by RowState: Deleted, Modified and Added lines are
    ''' processed, and all others are skipped. On any failure the transaction is rolled back, an ID
    ''' assigned by this call is reset to 0 so a retry inserts again, and the exception is rethrown.
    ''' </summary>
    Public Function AddUpdate(ByVal pUserID As String, ByVal pInsightPath As String, ByVal pFormMode As String, ByVal pSupplierType As String, ByVal pBaseISOCurrencyCode As String, ByVal pProductUpdates As List(Of ExpenseProduct)) As Integer
        Dim conn As New SqlConnection(gConn)
        Dim sqlTrans As SqlTransaction = Nothing
        Dim cmd As SqlCommand = conn.CreateCommand
        cmd.CommandType = CommandType.StoredProcedure

        Dim added As Boolean
        ' Insert path: the procedure hands back the new identity through the @Identity output
        ' parameter once it has run.
        If ID = 0 Then
            added = True
            cmd.CommandText = "uspInsertExpense"
            cmd.Parameters.Add("@Identity", SqlDbType.Int).Direction = ParameterDirection.Output
            ' Batch and Import entries are stored as unconfirmed ("N"); every other form mode
            ' stores a confirmed entry ("Y").
            If pFormMode = "Batch" Or pFormMode = "Import" Then
                cmd.Parameters.Add("@ConfirmedEntry", SqlDbType.NChar, 1).Value = "N"
            Else
                cmd.Parameters.Add("@ConfirmedEntry", SqlDbType.NChar, 1).Value = "Y"
            End If
        Else
            cmd.CommandText = "uspUpdateExpense"
            cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        End If
        cmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = BranchID
        cmd.Parameters.Add("@TypeOfExpense", SqlDbType.NChar, 1).Value = TypeOfExpense
        cmd.Parameters.Add("@PurchaseType", SqlDbType.NVarChar, 50).Value = PurchaseType
        cmd.Parameters.Add("@Ref", SqlDbType.NVarChar, 1024).Value = Ref
        cmd.Parameters.Add("@InvoiceNumber", SqlDbType.Int).Value = InvoiceNumber
        ' Added as NULL first and overwritten only when a real date is set, so an unset Date never
        ' reaches the database as year 1.
        cmd.Parameters.Add("@InvoiceDate", SqlDbType.DateTime).Value = DBNull.Value
        If InvoiceDate <> Nothing Then
            cmd.Parameters(cmd.Parameters.IndexOf("@InvoiceDate")).Value = InvoiceDate
        End If
        If SupplierID = Nothing Then
            cmd.Parameters.Add("@SupplierID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            cmd.Parameters.Add("@SupplierID", SqlDbType.NVarChar, 10).Value = SupplierID
        End If
        If SupplierPersonID = Nothing Then
            cmd.Parameters.Add("@SupplierPersonID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            cmd.Parameters.Add("@SupplierPersonID", SqlDbType.NVarChar, 10).Value = SupplierPersonID
        End If
        cmd.Parameters.Add("@SupplierName", SqlDbType.NVarChar, 100).Value = SupplierName
        cmd.Parameters.Add("@SupplierRef", SqlDbType.NVarChar, 50).Value = SupplierRef
        cmd.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = Notes
        cmd.Parameters.Add("@VATNumber", SqlDbType.NVarChar, 15).Value = VATNumber
        cmd.Parameters.Add("@VATRate", SqlDbType.Decimal).Value = VATRate
        cmd.Parameters.Add("@NonVAT", SqlDbType.NChar, 1).Value = If(NonVat, "Y", "N")
        cmd.Parameters.Add("@ECSupply", SqlDbType.NChar, 1).Value = If(ECSupply, "Y", "N")
        cmd.Parameters.Add("@ValueNet", SqlDbType.Money).Value = ValueNet
        cmd.Parameters.Add("@ValueVAT", SqlDbType.Money).Value = ValueVAT
        cmd.Parameters.Add("@ValueGross", SqlDbType.Money).Value = ValueGross
        cmd.Parameters.Add("@PaymentDate", SqlDbType.DateTime).Value = DBNull.Value
        If PaymentDate <> Nothing Then
            cmd.Parameters(cmd.Parameters.IndexOf("@PaymentDate")).Value = PaymentDate
        End If
        cmd.Parameters.Add("@PaymentStatus", SqlDbType.NChar, 1).Value = PaymentStatus
        cmd.Parameters.Add("@PaymentMethod", SqlDbType.NChar, 1).Value = PaymentMethod
        cmd.Parameters.Add("@PaymentRef", SqlDbType.NVarChar, 50).Value = PaymentRef
        cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        cmd.Parameters.Add("@AdjustmentType", SqlDbType.NChar, 1).Value = AdjustmentType
        cmd.Parameters.Add("@Department", SqlDbType.NVarChar, 50).Value = Department
        cmd.Parameters.Add("@Flag", SqlDbType.NChar, 1).Value = Flag
        cmd.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = ISOCurrencyCode
        ' The base currency comes from the caller, not from the record, and travels alongside the
        ' record's own currency code.
        cmd.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = pBaseISOCurrencyCode
        cmd.Parameters.Add("@TillPayment", SqlDbType.Bit).Value = TillPayment
        If PropertyID = 0 Then
            cmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = DBNull.Value
        Else
            cmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = PropertyID
        End If
        cmd.Parameters.Add("@BankedDate", SqlDbType.DateTime).Value = DBNull.Value
        If BankedDate <> Nothing Then
            cmd.Parameters(cmd.Parameters.IndexOf("@BankedDate")).Value = BankedDate
        End If
        cmd.Parameters.Add("@Filename", SqlDbType.NVarChar, 250).Value = Filename
        cmd.Parameters.Add("@Reconciled", SqlDbType.Bit).Value = Reconciled
        cmd.Parameters.Add("@ReconciledDate", SqlDbType.DateTime).Value = DBNull.Value
        If ReconciledDate <> Nothing Then
            cmd.Parameters(cmd.Parameters.IndexOf("@ReconciledDate")).Value = ReconciledDate
        End If
        ' A ReconciledUser that is Nothing or empty stays NULL.
        cmd.Parameters.Add("@ReconciledUser", SqlDbType.NVarChar, 10).Value = DBNull.Value
        If ReconciledUser <> Nothing Then
            cmd.Parameters(cmd.Parameters.IndexOf("@ReconciledUser")).Value = ReconciledUser
        End If
        cmd.Parameters.Add("@BankAccountID", SqlDbType.Int).Value = BankAccountID

        Try
            conn.Open()
            ' Every later write (products, supplier prices, history and purchase order) is
            ' enlisted in this transaction, so a failure in any of them also undoes the expense
            ' row.
            sqlTrans = conn.BeginTransaction
            cmd.Transaction = sqlTrans
            cmd.ExecuteNonQuery()
            If added Then
                ' The new identity is copied onto this instance before the product loop, which
                ' passes it to ReturnStock and stores it on each product line.
                ID = cmd.Parameters("@Identity").Value
            End If
            If pProductUpdates IsNot Nothing AndAlso pProductUpdates.Count > 0 Then
                For Each product As ExpenseProduct In pProductUpdates
                    ' A deleted line reverses its whole quantity: quantity 5 is passed as -5 under
                    ' "Void" before the product row is removed.
                    If product.RowState = DataRowState.Deleted Then
                        Dim intQuantity As Decimal = product.Quantity * (-1)
                        ReturnStock(conn, sqlTrans, "Void", Nothing, BranchID, product.ProductCode, intQuantity, product.Location, gUser.ID, True, 0, "Expense Form", product.ValueNET, product.ValueVAT, product.ValueGross, 0, ID, product.UnitPrice, product.VATRate)
                        product.Delete(conn, sqlTrans)
                    ElseIf product.RowState = DataRowState.Modified OrElse product.RowState = DataRowState.Added Then
                        ' Only the change in quantity is passed as a receipt. Quantity 10 with
                        ' original 4 passes 6, quantity 3 with original 5 passes -2, and a line
                        ' whose OriginalQuantity is 0 passes its full quantity.
                        Dim intQuantity As Decimal = product.Quantity - product.OriginalQuantity
                        ReturnStock(conn, sqlTrans, "Receipt", Nothing, BranchID, product.ProductCode, intQuantity, product.Location, gUser.ID, True, 0, "Expense Form", product.ValueNET, product.ValueVAT, product.ValueGross, 0, ID, product.UnitPrice, product.VATRate)
                        ' Records this supplier's cost price for the product when a supplier link
                        ' already exists or a price was entered. The saved link's ID is written
                        ' back to the line so the product row is stored with it.
                        If product.ProductSupplierID > 0 Or product.UnitPrice > 0 Then
                            Dim ProductSupplier As New ProductSupplier
                            ProductSupplier.ID = product.ProductSupplierID
                            ProductSupplier.SupplierID = SupplierID
                            ProductSupplier.ProductCode = product.ProductCode
                            ProductSupplier.SupplierProductCode = product.AlternativeID
                            ProductSupplier.CostPrice = product.UnitPrice
                            ProductSupplier.MinimumCharge = 0
                            ProductSupplier.ISOCurrencyCode = ISOCurrencyCode
                            ' Holds today's date as a short date string in the current culture.
                            ProductSupplier.Notes = Now.ToShortDateString
                            ProductSupplier.AddUpdate(conn, sqlTrans, gUser.ID, pBaseISOCurrencyCode)
                            product.ProductSupplierID = ProductSupplier.ID
                        End If
                        ' On an update the line keeps the ExpenseID it already carries.
                        If added Then
                            product.ExpenseID = ID
                        End If
                        product.AddUpdate(conn, sqlTrans, gUser.ID)
                    End If
                Next
            End If
            ' A history entry is written only when at least one of the two supplier keys is
            ' non-empty.
            If SupplierPersonID <> Nothing Or SupplierID <> Nothing Then
                Dim ThirdPartyHistory As New HistoryEvent
                ' Picks the owner of the entry. A "ThirdParty" supplier type files it under
                ' SupplierID as a third party; otherwise SupplierPersonID is used when set;
                ' failing that, SupplierID is used as the organisation.
                If pSupplierType = "ThirdParty" Then
                    ThirdPartyHistory.ThirdPartyID = SupplierID
                ElseIf SupplierPersonID <> Nothing Then
                    ThirdPartyHistory.ThirdPartyID = SupplierPersonID
                Else
                    ThirdPartyHistory.OrgId = SupplierID
                End If
                ThirdPartyHistory.UserID = pUserID
                ' For example, ID 42 with ValueNet 100 and Ref "INV7" gives "Payment Added/Updated
                ' ID-42 Net Value: 100.00 Ref-INV7", with the symbol and format of the current
                ' culture's currency.
                ThirdPartyHistory.Narrative = "Payment Added/Updated ID-" & ID.ToString & " Net Value: " & ValueNet.ToString("C") & " Ref-" & Ref
                ThirdPartyHistory.TypeofEntry = "V"c
                ThirdPartyHistory.AddHistoryRecord(gConn, conn, sqlTrans, gUser.ID)
                ThirdPartyHistory = Nothing
            End If
            'if not new rec (added) and notes like Purchase Order then update Purchase Order status
            If Not added Then
                If Notes IsNot Nothing AndAlso Notes.StartsWith("Purchase Order") Then
                    Dim PurchaseOrder As New PurchaseOrder
                    ' The ID follows the 15 characters "Purchase Order " and ends at the next
                    ' space. For "Purchase Order 123 received", Substring(15) is "123 received",
                    ' the space is at index 3, and the ID string is "123".
                    Dim PurchaseOrderIDstring As String = Notes.Substring(15, Notes.Substring(15).IndexOf(" "))
                    ' A non-numeric string leaves the ID at 0, which skips the status update
                    ' below.
                    Integer.TryParse(PurchaseOrderIDstring, PurchaseOrder.ID)
                    PurchaseOrder.PurchaseType = PurchaseType
                    ' Paid statuses "P" and "W" give the order status "9"; any other payment
                    ' status sets it back to "1".
                    If PaymentStatus = "P"c Or PaymentStatus = "W"c Then
                        PurchaseOrder.Status = "9"c
                    Else
                        PurchaseOrder.Status = "1"c
                    End If
                    If PurchaseOrder.ID > 0 Then
                        PurchaseOrder.UpdateStatusAndPurchaseType(conn, sqlTrans, pUserID)
                    End If
                End If
            End If
            ' Reached only when every step above has succeeded.
            sqlTrans.Commit()
        Catch ex As Exception
            If added Then ID = 0
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            Throw
        Finally
            conn.Close()
            conn.Dispose()
            conn = Nothing
            ' The transaction is disposed here whether it was committed or rolled back.
            If sqlTrans IsNot Nothing Then sqlTrans.Dispose()
            sqlTrans = Nothing
            cmd.Dispose()
            cmd = Nothing
        End Try
        Return ID
    End Function

    ''' <summary>
    ''' Deletes the expense, its child links, a linked purchase order and its product stock. When
    ''' pSQlConn is Nothing, the method opens its own connection and transaction and commits or
    ''' rolls back itself; when a connection is passed in, commit, rollback and disposal are left to
    ''' the caller. The result is Nothing converted to Integer, so it is always 0.
    ''' </summary>
    Public Function Delete(pSQlConn As SqlConnection, pSqlTrans As SqlTransaction) As Integer
        Dim unitsAllocated As Decimal
        Dim ownConnection As Boolean
        If pSQlConn Is Nothing Then
            ownConnection = True
            pSQlConn = New SqlClient.SqlConnection(gConn)
        End If
        If ownConnection Then
            pSQlConn.Open()
            pSqlTrans = pSQlConn.BeginTransaction
        End If
        Try
            Dim cmd As SqlClient.SqlCommand = pSQlConn.CreateCommand()
            cmd.Transaction = pSqlTrans
            cmd.Parameters.Add("@ID", SqlDbType.NChar).Value = ID
            cmd.CommandText = "uspDeleteExpense"
            cmd.CommandType = CommandType.StoredProcedure
            cmd.ExecuteNonQuery()
            ' The same command is reused, so the parameters are cleared and the second procedure
            ' receives only @ID as an Int.
            cmd.CommandText = "uspDeleteChildExpenses"
            cmd.Parameters.Clear()
            cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID
            cmd.ExecuteNonQuery()
            ' Notes uses the same format as in AddUpdate, but here the order is deleted rather
            ' than re-statused; a non-numeric ID string leaves the ID at 0.
            If Not String.IsNullOrEmpty(Notes) Then
                If Notes.StartsWith("Purchase Order") Then
                    Dim PurchaseOrder As New PurchaseOrder
                    Dim PurchaseOrderIDstring As String = Notes.Substring(15, Notes.Substring(15).IndexOf(" "))
                    Integer.TryParse(PurchaseOrderIDstring, PurchaseOrder.ID)
                    PurchaseOrder.Delete(pSQlConn, pSqlTrans, False, False)
                End If
            End If
            ' If the list is Nothing, no stock is touched.
            If ExpenseProductList IsNot Nothing Then
                For Each product As ExpenseProduct In ExpenseProductList
                    ' Each line's full quantity is passed under "Void" with
                    ' gDefault_ISOCurrencyCode, not the record's own ISOCurrencyCode.
                    AllocateStock(pSQlConn, pSqlTrans, "Void", Nothing, BranchID, product.ProductCode, product.Quantity, gUser.ID, True, gDefault_ISOCurrencyCode, unitsAllocated, "Expense Invoice Deleted", product.ValueNET, product.ValueVAT, product.ValueGross, product.Location, 0, ID, product.UnitPrice, product.VATRate)
                Next
            End If
            ' With a caller's transaction nothing is committed here; the caller decides.
            If ownConnection Then pSqlTrans.Commit()
        Catch ex As Exception
            ' A caller's transaction is left untouched, and the rethrown exception lets the caller
            ' roll it back.
            If ownConnection Then pSqlTrans.Rollback()
            Throw
        Finally
            If ownConnection Then
                pSQlConn.Close()
                pSQlConn.Dispose()
                pSQlConn = Nothing
                pSqlTrans.Dispose()
                pSqlTrans = Nothing
            End If
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Links this expense as a child of pParentID on its own connection, outside any transaction.
    ''' Errors are reported through ErrorHandler and become a False result instead of being thrown;
    ''' True means the procedure ran without error.
    ''' </summary>
    Public Function AddChildExpense(pParentID As Integer) As Boolean
        Dim conn As New SqlClient.SqlConnection(gConn)
        Dim cmd As SqlClient.SqlCommand = conn.CreateCommand

        cmd.CommandType = CommandType.StoredProcedure

        cmd.CommandText = "uspInsertChildExpense"
        cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        cmd.Parameters.Add("@ParentID", SqlDbType.Int).Value = pParentID
        Try
            conn.Open()

            cmd.ExecuteNonQuery()

        Catch ex As Exception
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            Return False
        Finally
            conn.Close()
            conn.Dispose()
            conn = Nothing
            cmd.Dispose()
            cmd = Nothing
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Loads the expense whose ID is set, reading four result sets in order: the expense row, its
    ''' child expenses, its product lines and a prepayment/accrual indicator. Columns are read by
    ''' position, so the column order of uspReadExpense must match; ordinals 0, 23 and 28 to 35 are
    ''' not read. Fields with no Else branch keep whatever value the instance already held when
    ''' their column is NULL.
    ''' </summary>
    Public Sub Read()
        Dim conn As New SqlClient.SqlConnection(gConn)
        Dim cmd As SqlClient.SqlCommand = conn.CreateCommand
        cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID

        cmd.CommandText = "uspReadExpense"
        cmd.CommandType = CommandType.StoredProcedure

        Try
            conn.Open()
            Dim reader As SqlDataReader = cmd.ExecuteReader
            ' If no row matches, the loop body never runs and the fields stay as they were, but
            ' the later result sets are still read.
            While reader.Read
                If Not reader.IsDBNull(1) Then TypeOfExpense = reader.GetString(1)
                If Not reader.IsDBNull(2) Then PurchaseType = reader.GetString(2)
                If Not reader.IsDBNull(3) Then Ref = reader.GetString(3)
                If Not reader.IsDBNull(4) Then InvoiceNumber = reader.GetInt32(4)
                If Not reader.IsDBNull(5) Then InvoiceDate = reader.GetDateTime(5)
                If Not reader.IsDBNull(6) Then SupplierID = reader.GetString(6)
                If Not reader.IsDBNull(7) Then SupplierName = reader.GetString(7)
                If Not reader.IsDBNull(8) Then SupplierRef = reader.GetString(8)
                If Not reader.IsDBNull(9) Then Notes = reader.GetString(9)
                If Not reader.IsDBNull(10) Then VATNumber = reader.GetString(10) Else VATNumber = ""
                If Not reader.IsDBNull(11) Then VATRate = reader.GetDecimal(11) Else VATRate = 0
                If Not reader.IsDBNull(12) Then NonVat = CChar(reader.GetString(12)) = "Y" Else NonVat = False
                If Not reader.IsDBNull(13) Then ECSupply = CChar(reader.GetString(13)) = "Y" Else ECSupply = False
                If Not reader.IsDBNull(14) Then ValueNet = reader.GetSqlMoney(14) Else ValueNet = 0
                If Not reader.IsDBNull(15) Then ValueVAT = reader.GetSqlMoney(15) Else ValueVAT = 0
                If Not reader.IsDBNull(16) Then ValueGross = reader.GetSqlMoney(16) Else ValueGross = 0
                If Not reader.IsDBNull(17) Then PaymentDate = reader.GetDateTime(17)
                If Not reader.IsDBNull(18) Then PaymentStatus = reader.GetString(18) Else PaymentStatus = ""
                If Not reader.IsDBNull(19) Then PaymentMethod = reader.GetString(19) Else PaymentMethod = ""
                If Not reader.IsDBNull(20) Then PaymentRef = reader.GetString(20)
                If Not reader.IsDBNull(21) Then DateAdded = reader.GetDateTime(21)
                If Not reader.IsDBNull(22) Then UserId = reader.GetString(22)
                ' A NULL adjustment type becomes a single space, while a NULL Flag is set from an
                ' empty string instead.
                If Not reader.IsDBNull(24) Then AdjustmentType = reader.GetString(24) Else AdjustmentType = " "
                If Not reader.IsDBNull(25) Then Department = reader.GetString(25)
                If Not reader.IsDBNull(26) Then Flag = reader.GetString(26) Else Flag = ""
                If Not reader.IsDBNull(27) Then ISOCurrencyCode = reader.GetString(27) Else ISOCurrencyCode = Nothing
                If Not reader.IsDBNull(36) Then BranchID = reader.GetInt32(36)
                If Not reader.IsDBNull(37) Then TillPayment = reader.GetBoolean(37) Else TillPayment = True
                If Not reader.IsDBNull(38) Then PropertyID = reader.GetInt32(38)
                If Not reader.IsDBNull(39) Then BankedDate = reader.GetDateTime(39)
                If Not reader.IsDBNull(40) Then SupplierPersonID = reader.GetString(40)
                If Not reader.IsDBNull(41) Then Filename = reader.GetString(41)
                If Not reader.IsDBNull(42) Then Reconciled = reader.GetBoolean(42)
                If Not reader.IsDBNull(43) Then ReconciledDate = reader.GetDateTime(43)
                If Not reader.IsDBNull(44) Then ReconciledUser = reader.GetString(44)
                If Not reader.IsDBNull(45) Then BankAccountID = reader.GetInt32(45)
                ' Marks the current user as the holder on each row read, without calling
                ' uspLockRecord.
                LockUser = gUser.ID
            End While

            ' Moves to the child expense set; the remaining sets are consumed in a fixed order, so
            ' the procedure must return them in this order.
            reader.NextResult()

            Dim ChildList = New List(Of ChildExpense)
            While reader.Read
                Dim child As New ChildExpense
                If Not reader.IsDBNull(0) Then child.ID = reader.GetInt32(0)
                If Not reader.IsDBNull(1) Then child.PurchaseType = reader.GetString(1)
                If Not reader.IsDBNull(2) Then child.Department = reader.GetString(2)
                If Not reader.IsDBNull(3) Then child.ValueNet = reader.GetSqlMoney(3) Else child.ValueNet = 0
                If Not reader.IsDBNull(4) Then child.ValueVAT = reader.GetSqlMoney(4) Else child.ValueVAT = 0
                If Not reader.IsDBNull(5) Then child.ValueGross = reader.GetSqlMoney(5) Else child.ValueGross = 0
                If Not reader.IsDBNull(6) Then child.Ref = reader.GetString(6)
                ChildList.Add(child)
            End While
            ChildExpenses = ChildList

            reader.NextResult()

            Dim ProductList = New List(Of ExpenseProduct)
            While reader.Read
                Dim product As New ExpenseProduct
                If Not reader.IsDBNull(0) Then product.ID = reader.GetInt32(0)
                If Not reader.IsDBNull(1) Then product.ProductCode = reader.GetString(1)
                If Not reader.IsDBNull(2) Then product.Location = reader.GetString(2)
                If Not reader.IsDBNull(3) Then product.UnitPrice = reader.GetSqlMoney(3) Else product.UnitPrice = 0
                If Not reader.IsDBNull(4) Then product.Quantity = reader.GetDecimal(4) Else product.Quantity = 0
                If Not reader.IsDBNull(5) Then product.ValueNET = reader.GetSqlMoney(5) Else product.ValueNET = 0
                If Not reader.IsDBNull(6) Then product.ValueVAT = reader.GetSqlMoney(6) Else product.ValueVAT = 0
                If Not reader.IsDBNull(7) Then product.ValueGross = reader.GetSqlMoney(7) Else product.ValueGross = 0
                If Not reader.IsDBNull(8) Then product.VATRate = reader.GetDecimal(8) Else product.VATRate = 0
                ' A NULL value is taken to mean tax is included.
                If Not reader.IsDBNull(9) Then product.TaxIncludedInSellingPrice = reader.GetBoolean(9) Else product.TaxIncludedInSellingPrice = True
                If Not reader.IsDBNull(10) Then product.AlternativeID = reader.GetString(10)
                If Not reader.IsDBNull(11) Then product.BarcodeNumber = reader.GetString(11)
                If Not reader.IsDBNull(12) Then product.Manufacturer = reader.GetString(12)
                If Not reader.IsDBNull(13) Then product.ExpenseID = reader.GetInt32(13)
                If Not reader.IsDBNull(14) Then product.ProductSupplierID = reader.GetInt32(14)
                ProductList.Add(product)
            End While
            ExpenseProductList = ProductList

            reader.NextResult()

            ' Reset first so the flag reflects only this read.
            PrePaymentAccuralExists = False

            While reader.Read
                If Not reader.IsDBNull(0) Then
                    If reader.GetInt32(0) > 0 Then
                        PrePaymentAccuralExists = True
                    End If
                End If
            End While

            reader.Close()
        Catch ex As Exception
            Throw
        Finally
            conn.Close()
            conn.Dispose()
            conn = Nothing
            cmd.Dispose()
            cmd = Nothing
        End Try
    End Sub

    Public Function TryLock(ByVal pUserID As String) As Integer
        Dim conn As New SqlClient.SqlConnection(gConn)
        Dim cmd As SqlClient.SqlCommand = conn.CreateCommand
        cmd.CommandType = CommandType.Text
        cmd.Parameters.Add("@RecordType", SqlDbType.NVarChar, 10).Value = "Expenses"
        cmd.Parameters.Add("@RecordID", SqlDbType.Int).Value = ID
        cmd.Parameters.Add("@EntityName", SqlDbType.NVarChar, 50).Value = DBNull.Value
        cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        cmd.Parameters.Add("@Returncode", SqlDbType.Int).Direction = ParameterDirection.Output
        cmd.Parameters.Add("@LockUser", SqlDbType.NVarChar, 10).Direction = ParameterDirection.Output
        cmd.CommandText = "uspLockRecord"
        cmd.CommandType = CommandType.StoredProcedure
        Try
            conn.Open()
            cmd.ExecuteNonQuery()
            ' The function name serves as its result variable, so this value, or -1 from the
            ' Catch, is what the final Return hands back.
            TryLock = cmd.Parameters("@ReturnCode").Value
            If cmd.Parameters("@LockUser").Value Is DBNull.Value Then
                LockUser = Nothing
            Else
                LockUser = cmd.Parameters("@LockUser").Value
            End If
        Catch ex As Exception
            TryLock = -1
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            conn.Close()
            conn.Dispose()
            conn = Nothing
            cmd.Dispose()
            cmd = Nothing
        End Try
        Return TryLock
    End Function

    Public Function UnLock() As Integer
        Dim conn As New SqlClient.SqlConnection(gConn)
        Dim cmd As SqlClient.SqlCommand = conn.CreateCommand
        cmd.CommandType = CommandType.Text
        cmd.Parameters.Add("@RecordType", SqlDbType.NVarChar, 10).Value = "Expenses"
        cmd.Parameters.Add("@RecordID", SqlDbType.Int).Value = ID
        cmd.Parameters.Add("@EntityName", SqlDbType.NVarChar, 50).Value = DBNull.Value
        cmd.Parameters.Add("@Returncode", SqlDbType.Int).Direction = ParameterDirection.Output
        cmd.CommandText = "uspUnLockRecord"
        cmd.CommandType = CommandType.StoredProcedure
        Try
            conn.Open()
            cmd.ExecuteNonQuery()
            UnLock = cmd.Parameters("@ReturnCode").Value
            LockUser = Nothing
        Catch ex As Exception
            UnLock = -1
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            conn.Close()
            conn.Dispose()
            conn = Nothing
            cmd.Dispose()
            cmd = Nothing
        End Try
        Return UnLock
    End Function

    ''' <summary>
    ''' Returns the full path of the receipts folder for this expense, creating it if needed; an
    ''' empty or missing base path returns Nothing without touching the disk. For example, a base of
    ''' "Receipts" and ID 57 give a folder ending in "Receipts\57", and an unsaved expense (ID 0)
    ''' maps to a folder named "0".
    ''' </summary>
    Public Function CreateDirectory(pInsightPathReceipts As String) As String
        If String.IsNullOrEmpty(pInsightPathReceipts) Then Return Nothing
        'create (or check existance) of a folder using the path and the expense ID
        Dim ImageFolder As String = pInsightPathReceipts & "\" & ID.ToString
        Dim Folder As New DirectoryInfo(ImageFolder)
        ' Create runs only when the folder is missing, so repeated calls return the same path.
        If Not Folder.Exists Then
            Folder.Create()
        End If
        Return Folder.FullName
    End Function

    ''' <summary>
    ''' Marks this expense reconciled through uspReconcileExpense for pUserID on its own connection.
    ''' Errors are rethrown, and success always returns True. The Reconciled fields on this instance
    ''' are not refreshed, so Read must run again to see them.
    ''' </summary>
    Public Function Reconcile(pUserID As String) As Boolean
        Dim conn As New SqlClient.SqlConnection(gConn)
        Dim cmd As SqlClient.SqlCommand = conn.CreateCommand

        cmd.CommandText = "uspReconcileExpense"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        Try
            conn.Open()

            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
            conn = Nothing
            cmd.Dispose()
            cmd = Nothing
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Follows the same pattern as Reconcile but calls uspReconcileExpenseWithPaymentDetails. Only
    ''' ID and pUserID are passed, errors are rethrown, and success always returns True.
    ''' </summary>
    Public Function ReconcileWithPaymentDetails(pUserID As String) As Boolean
        Dim conn As New SqlClient.SqlConnection(gConn)
        Dim cmd As SqlClient.SqlCommand = conn.CreateCommand

        cmd.CommandText = "uspReconcileExpenseWithPaymentDetails"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        Try
            conn.Open()

            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            conn.Close()
            conn.Dispose()
            conn = Nothing
            cmd.Dispose()
            cmd = Nothing
        End Try
        Return True
    End Function

End Structure
