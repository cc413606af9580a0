Imports System.Data.SqlClient

''' <summary>
''' One stock movement entry. It is saved on its own connection with no transaction, so it cannot
''' join a caller's transaction.
''' </summary>
Public Structure ProductAudit

    ''' <summary>
    ''' ID goes to the procedure as it stands, including 0, unlike JobID and ExpenseID. Nothing is
    ''' read back, so the structure's ID keeps whatever value the caller set.
    ''' </summary>
    Public ID As Integer
    Public ProductCode As String
    Public BranchID As Integer
    Public MovementType As String
    Public StockLevelAdjustment As Decimal
    Public OldStockLevel As Decimal
    Public NewStockLevel As Decimal
    Public Comments As String
    Public UserID As String
    Public TimeStamp As Date
    Public ValueNET As Decimal
    Public ValueVAT As Decimal
    Public ValueGross As Decimal
    Public Quantity As Decimal
    Public Location As String
    Public JobID As Integer
    Public ExpenseID As Integer
    Public UnitPrice As Decimal
    Public VATRate As Decimal

    ''' <summary>
    ''' Every parameter is built before the connection opens, so a failure while building them never
    ''' opens a connection. pReturnNotRestocked goes to the procedure as a bit, next to the movement
    ''' fields.
    ''' </summary>
    Public Sub AddUpdate(ByVal pUserID As String, ByVal pReturnNotRestocked As Boolean)

        Dim lConnection As New SqlConnection(InsightSettings.gConn)
        Dim lCommand As SqlCommand = lConnection.CreateCommand
        lCommand.CommandType = CommandType.StoredProcedure
        lCommand.CommandText = "uspUpdateProductAudit"
        lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        lCommand.Parameters.Add("@ProductCode", SqlDbType.NVarChar, 20).Value = ProductCode
        lCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = BranchID
        lCommand.Parameters.Add("@MovementType", SqlDbType.NVarChar, 10).Value = MovementType
        ' The adjustment is sent as supplied and is not worked out here from the old and new
        ' levels.
        lCommand.Parameters.Add("@StockLevelAdjustment", SqlDbType.Decimal).Value = StockLevelAdjustment
        ' Both levels are sent as NULL only when both are 0. Old 0 with New 5 sends 0 and 5.
        If OldStockLevel = 0 And NewStockLevel = 0 Then
            lCommand.Parameters.Add("@OldStockLevel", SqlDbType.Decimal).Value = DBNull.Value
            lCommand.Parameters.Add("@NewStockLevel", SqlDbType.Decimal).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@OldStockLevel", SqlDbType.Decimal).Value = OldStockLevel
            lCommand.Parameters.Add("@NewStockLevel", SqlDbType.Decimal).Value = NewStockLevel
        End If
        lCommand.Parameters.Add("@Comments", SqlDbType.NVarChar, 254).Value = Comments
        ' The net, VAT and gross values are sent as three separate inputs. None of them is derived
        ' from UnitPrice, VATRate or Quantity in this method.
        lCommand.Parameters.Add("@ValueNET", SqlDbType.Money).Value = ValueNET
        lCommand.Parameters.Add("@ValueVAT", SqlDbType.Money).Value = ValueVAT
        lCommand.Parameters.Add("@ValueGross", SqlDbType.Money).Value = ValueGross
        ' Quantity is sent as given, so 0 is stored as 0 rather than as NULL.
        lCommand.Parameters.Add("@Quantity", SqlDbType.Decimal).Value = Quantity
        ' VB string equality treats Nothing and "" alike, so an empty Location is also stored as
        ' NULL.
        If Location = Nothing Then
            lCommand.Parameters.Add("@Location", SqlDbType.NVarChar, 100).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@Location", SqlDbType.NVarChar, 100).Value = Location
        End If
        ' 0 stands for no linked job or expense and is sent as NULL rather than 0.
        If JobID = 0 Then
            lCommand.Parameters.Add("@JobID", SqlDbType.Int).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@JobID", SqlDbType.Int).Value = JobID
        End If
        If ExpenseID = 0 Then
            lCommand.Parameters.Add("@ExpenseID", SqlDbType.Int).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@ExpenseID", SqlDbType.Int).Value = ExpenseID
        End If
        lCommand.Parameters.Add("@UnitPrice", SqlDbType.Money).Value = UnitPrice
        lCommand.Parameters.Add("@VATRate", SqlDbType.Decimal).Value = VATRate
        ' The user recorded for the save is pUserID. The structure's UserID field is not sent.
        lCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        lCommand.Parameters.Add("@ReturnNotReStocked", SqlDbType.Bit).Value = pReturnNotRestocked

        Try
            ' The open happens inside Try, so the Finally block still cleans up if the open fails.
            lConnection.Open()

            lCommand.ExecuteNonQuery()

        Catch ex As Exception
            ' The error is rethrown unchanged, so the caller sees the original exception and
            ' stack.
            Throw
        Finally
            ' This cleanup runs after both success and failure. The connection is closed and
            ' disposed before the command is disposed.
            lConnection.Close()
            lConnection.Dispose() : lConnection = Nothing
            lCommand.Dispose() : lCommand = Nothing
        End Try

    End Sub

End Structure
