' Holds one product line of an expense in memory and saves, loads or deletes it through three SQL
' Server stored procedures, each keyed on ID. AddUpdate, Read and Delete each accept an optional
' connection. When it is Nothing, the method opens its own connection from InsightSettings.gConn,
' and the write methods also begin their own transaction, which they commit or roll back before
' closing everything. When a caller passes a connection, the caller must have opened it and owns
' any transaction and its commit. AddUpdate stores the ID returned by its procedure, so a later
' Read or Delete on the same object reaches the saved row.
Imports System.Data.SqlClient

Public Class ExpenseProduct
	Private m_ID As Integer
	Private m_ExpenseID As Integer
	Private m_ProductCode As String
	Private m_UnitPrice As Decimal
	Private m_Quantity As Decimal
	Private m_OriginalQuantity As Decimal
	Private m_ValueNET As Decimal
	Private m_ValueVAT As Decimal
	Private m_ValueGross As Decimal
	Private m_TaxIncludedInSellingPrice As Boolean
	Private m_Comments As String
	Private m_Location As String
	Private m_VATRate As Decimal
	Private m_LastUpdatedTime As Date
	Private m_LastUpdatedUser As String
	Private m_AlternativeID As String
	Private m_BarcodeNumber As String
	Private m_Manufacturer As String
	Private m_RowState As Integer
	''' <summary>
	''' Zero is sent as NULL, in the same way as m_ExpenseID. Read leaves it unchanged when the
	''' column comes back NULL.
	''' </summary>
	Private m_ProductSupplierID As Integer

	Public Property ID() As Integer
		Get
			Return Me.m_ID
		End Get
		Set(value As Integer)
			Me.m_ID = value
		End Set
	End Property

	Public Property ExpenseID() As Integer
		Get
			Return Me.m_ExpenseID
		End Get
		Set(value As Integer)
			Me.m_ExpenseID = value
		End Set
	End Property

	Public Property ProductCode() As String
		Get
			Return Me.m_ProductCode
		End Get
		Set(value As String)
			Me.m_ProductCode = value
		End Set
	End Property

	Public Property UnitPrice() As Decimal
		Get
			Return Me.m_UnitPrice
		End Get
		Set(value As Decimal)
			Me.m_UnitPrice = value
		End Set
	End Property

	Public Property Quantity() As Decimal
		Get
			Return Me.m_Quantity
		End Get
		Set(value As Decimal)
			Me.m_Quantity = value
		End Set
	End Property
	Public Property OriginalQuantity() As Decimal
		Get
			Return Me.m_OriginalQuantity
		End Get
		Set(value As Decimal)
			Me.m_OriginalQuantity = value
		End Set
	End Property

	Public Property ValueNET() As Decimal
		Get
			Return Me.m_ValueNET
		End Get
		Set(value As Decimal)
			Me.m_ValueNET = value
		End Set
	End Property

	Public Property ValueVAT() As Decimal
		Get
			Return Me.m_ValueVAT
		End Get
		Set(value As Decimal)
			Me.m_ValueVAT = value
		End Set
	End Property

	Public Property ValueGross() As Decimal
		Get
			Return Me.m_ValueGross
		End Get
		Set(value As Decimal)
			Me.m_ValueGross = value
		End Set
	End Property

	Public Property TaxIncludedInSellingPrice() As Boolean
		Get
			Return Me.m_TaxIncludedInSellingPrice
		End Get
		Set(value As Boolean)
			Me.m_TaxIncludedInSellingPrice = value
		End Set
	End Property

	Public Property Comments() As String
		Get
			Return Me.m_Comments
		End Get
		Set(value As String)
			Me.m_Comments = value
		End Set
	End Property

	Public Property Location() As String
		Get
			Return Me.m_Location
		End Get
		Set(value As String)
			Me.m_Location = value
		End Set
	End Property

	Public Property VATRate() As Decimal
		Get
			Return Me.m_VATRate
		End Get
		Set(value As Decimal)
			Me.m_VATRate = value
		End Set
	End Property


	Public Property LastUpdatedTime() As Date
		Get
			Return Me.m_LastUpdatedTime
		End Get
		Set(value As Date)
			Me.m_LastUpdatedTime = value
		End Set
	End Property


	Public Property LastUpdatedUser() As String
		Get
			Return Me.m_LastUpdatedUser
		End Get
		Set(value As String)
			Me.m_LastUpdatedUser = value
		End Set
	End Property


	Public Property AlternativeID() As String
		Get
			Return Me.m_AlternativeID
		End Get
		Set(value As String)
			Me.m_AlternativeID = value
		End Set
	End Property

	Public Property BarcodeNumber() As String
		Get
			Return m_BarcodeNumber
		End Get
		Set(value As String)
			m_BarcodeNumber = value
		End Set
	End Property

	Public Property Manufacturer() As String
		Get
			Return m_Manufacturer
		End Get
		Set(value As String)
			m_Manufacturer = value
		End Set
	End Property

	Public Property RowState() As Integer
		Get
			Return m_RowState
		End Get
		Set(value As Integer)
			m_RowState = value
		End Set
	End Property

	Public Property ProductSupplierID() As Integer
		Get
			Return m_ProductSupplierID
		End Get
		Set(value As Integer)
			m_ProductSupplierID = value
		End Set
	End Property

	''' <summary>
	''' Returns True only on success; any failure is rethrown rather than reported as False. With a
	''' caller's connection, pSqlTrans must be the transaction pending on that connection, or
	''' Nothing if none is pending, because SqlClient rejects a command whose Transaction does not
	''' match.
	''' </summary>
	Public Function AddUpdate(pSQlConn As SqlConnection, pSqlTrans As SqlTransaction, pUserID As String) As Boolean
		Dim lLocalTrans As Boolean = False

		If pSQlConn Is Nothing Then
			lLocalTrans = True
			' A connection created here is owned by this call and is closed in the Finally block
			' below.
			pSQlConn = New SqlConnection(InsightSettings.gConn)
		End If

		If lLocalTrans Then
			'	Open connection and begin transaction
			pSQlConn.Open()
			' The local transaction makes this save commit or roll back as a single unit.
			pSqlTrans = pSQlConn.BeginTransaction()
		End If

		Dim lSQlComm As SqlCommand = pSQlConn.CreateCommand

		lSQlComm.Transaction = pSqlTrans
		lSQlComm.CommandType = CommandType.StoredProcedure
		lSQlComm.CommandText = "uspUpdateExpenseProduct"

		lSQlComm.Parameters.Add("@ID", SqlDbType.Int).Value = m_ID
		' A zero ExpenseID is mapped to NULL rather than sent as 0.
		If m_ExpenseID = 0 Then
			lSQlComm.Parameters.Add("@ExpenseID", SqlDbType.Int).Value = DBNull.Value
		Else
			lSQlComm.Parameters.Add("@ExpenseID", SqlDbType.Int).Value = m_ExpenseID
		End If

		lSQlComm.Parameters.Add("@ProductCode", SqlDbType.NVarChar, 20).Value = m_ProductCode
		lSQlComm.Parameters.Add("@UnitPrice", SqlDbType.Money).Value = m_UnitPrice
		lSQlComm.Parameters.Add("@Quantity", SqlDbType.Decimal).Value = m_Quantity
		lSQlComm.Parameters.Add("@ValueNET", SqlDbType.Money).Value = m_ValueNET
		lSQlComm.Parameters.Add("@ValueVAT", SqlDbType.Money).Value = m_ValueVAT
		lSQlComm.Parameters.Add("@ValueGross", SqlDbType.Money).Value = m_ValueGross
		lSQlComm.Parameters.Add("@TaxIncludedInSellingPrice", SqlDbType.Bit).Value = m_TaxIncludedInSellingPrice
		lSQlComm.Parameters.Add("@Comments", SqlDbType.NVarChar, 254).Value = m_Comments
		lSQlComm.Parameters.Add("@Location", SqlDbType.NVarChar, 100).Value = m_Location
		lSQlComm.Parameters.Add("@VATRate", SqlDbType.Decimal).Value = m_VATRate
		lSQlComm.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
		' Same zero-to-NULL mapping as @ExpenseID.
		If m_ProductSupplierID = 0 Then
			lSQlComm.Parameters.Add("@ProductSupplierID", SqlDbType.Int).Value = DBNull.Value
		Else
			lSQlComm.Parameters.Add("@ProductSupplierID", SqlDbType.Int).Value = m_ProductSupplierID
		End If

		' The procedure fills this output parameter, and it is read back only after
		' ExecuteNonQuery returns.
		lSQlComm.Parameters.Add("@OutID", SqlDbType.Int).Direction = ParameterDirection.Output

		Try
			lSQlComm.ExecuteNonQuery()
			' ID is set before the commit. If that commit then fails, ID already holds the
			' returned value even though the work is rolled back.
			ID() = lSQlComm.Parameters("@OutID").Value


			' Commits only a transaction this method began; a caller's transaction is left for the
			' caller to commit.
			If lLocalTrans Then pSqlTrans.Commit()
		Catch ex As Exception
			' Rolls back only the local transaction, then rethrows the original exception
			' unchanged.
			If lLocalTrans Then pSqlTrans.Rollback()
			Throw
		Finally
			' Cleans up only the objects this call created, so a caller's connection stays open.
			' Parameters are ByVal, so setting them to Nothing does not affect the caller's
			' variables.
			If lLocalTrans Then
				pSQlConn.Close()
				pSQlConn.Dispose()
				pSQlConn = Nothing
				pSqlTrans.Dispose()
				pSqlTrans = Nothing
			End If
			lSQlComm.Dispose()
			lSQlComm = Nothing
		End Try
		Return True
	End Function

	''' <summary>
	''' Fills the fields from the row whose key is the current ID, so ID must be set before calling.
	''' No transaction is attached to the command, so the connection passed must have no pending
	''' local transaction.
	''' </summary>
	Public Sub Read(pSQlConn As SqlConnection, pUserID As String)
		Dim lLocalTrans As Boolean = False
		If pSQlConn Is Nothing Then
			lLocalTrans = True
			pSQlConn = New SqlConnection(InsightSettings.gConn)
		End If
		If lLocalTrans Then
			'	Open connection
			pSQlConn.Open()
		End If

		Dim lSQlComm As SqlCommand = pSQlConn.CreateCommand
		' The current ID is the only input to the procedure.
		lSQlComm.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID
		lSQlComm.CommandText = "uspGetExpenseProduct"
		lSQlComm.CommandType = CommandType.StoredProcedure
		Try
			Dim lReader As SqlDataReader = lSQlComm.ExecuteReader
			' Columns are read by position, 0 to 14, so their order must match the procedure's
			' result set. If no row comes back, every field keeps its value. If several rows come
			' back, the last one wins. A NULL column keeps the existing value instead of clearing
			' it.
			While lReader.Read()
				If Not lReader.IsDBNull(0) Then Me.m_ID = lReader.GetInt32(0)
				If Not lReader.IsDBNull(1) Then Me.m_ExpenseID = lReader.GetInt32(1)
				If Not lReader.IsDBNull(2) Then Me.m_ProductCode = lReader.GetString(2)
				If Not lReader.IsDBNull(3) Then Me.m_UnitPrice = lReader.GetDecimal(3)
				If Not lReader.IsDBNull(4) Then Me.m_Quantity = lReader.GetDecimal(4)
				If Not lReader.IsDBNull(5) Then Me.m_ValueNET = lReader.GetDecimal(5)
				If Not lReader.IsDBNull(6) Then Me.m_ValueVAT = lReader.GetDecimal(6)
				If Not lReader.IsDBNull(7) Then Me.m_ValueGross = lReader.GetDecimal(7)
				If Not lReader.IsDBNull(8) Then Me.m_TaxIncludedInSellingPrice = lReader.GetBoolean(8)
				If Not lReader.IsDBNull(9) Then Me.m_Comments = lReader.GetString(9)
				If Not lReader.IsDBNull(10) Then Me.m_Location = lReader.GetString(10)
				If Not lReader.IsDBNull(11) Then Me.m_VATRate = lReader.GetDecimal(11)
				If Not lReader.IsDBNull(12) Then Me.m_LastUpdatedTime = lReader.GetDateTime(12)
				If Not lReader.IsDBNull(13) Then Me.m_LastUpdatedUser = lReader.GetString(13)
				If Not lReader.IsDBNull(14) Then Me.m_ProductSupplierID = lReader.GetInt32(14)

			End While
			' Closes the reader before the Finally block closes a local connection.
			lReader.Close()
		Catch ex As Exception
			Throw
		Finally
			'	Dispose of the command object
			If lLocalTrans Then
				' Closes only a connection this call opened itself.
				pSQlConn.Close()
				pSQlConn.Dispose()
				pSQlConn = Nothing
			End If
			lSQlComm.Dispose()
			lSQlComm = Nothing
		End Try
	End Sub

	''' <summary>
	''' Removes the row keyed on the current ID. It uses the same local-or-caller connection and
	''' transaction rules as AddUpdate, and returns True only when no exception was raised.
	''' </summary>
	Public Function Delete(pSQlConn As SqlConnection, pSqlTrans As SqlTransaction) As Boolean
		Dim lLocalTrans As Boolean = False

		If pSQlConn Is Nothing Then
			lLocalTrans = True
			pSQlConn = New SqlConnection(InsightSettings.gConn)
		End If

		If lLocalTrans Then
			'	Open connection and begin transaction
			pSQlConn.Open()
			' A local transaction, as in AddUpdate, so the delete is committed or rolled back on
			' its own.
			pSqlTrans = pSQlConn.BeginTransaction()
		End If

		Try
			Dim lSQlComm As SqlCommand = pSQlConn.CreateCommand

			lSQlComm.Transaction = pSqlTrans
			lSQlComm.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID
			lSQlComm.CommandText = "uspDeleteExpenseProduct"
			lSQlComm.CommandType = CommandType.StoredProcedure
			Try
				lSQlComm.ExecuteNonQuery()

				' A caller-supplied transaction is not committed here.
				If lLocalTrans Then pSqlTrans.Commit()
			Catch ex As Exception
				If lLocalTrans Then pSqlTrans.Rollback()
				Throw
			Finally
				' Cleanup mirrors AddUpdate: only locally created connection and transaction
				' objects are closed and disposed.
				If lLocalTrans Then
					pSQlConn.Close()
					pSQlConn.Dispose()
					pSQlConn = Nothing
					pSqlTrans.Dispose()
					pSqlTrans = Nothing
				End If
				lSQlComm.Dispose()
				lSQlComm = Nothing
			End Try
		Catch ex As Exception
			Throw
		End Try
		Return True
	End Function
End Class
