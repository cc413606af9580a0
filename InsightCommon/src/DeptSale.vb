''' <summary>
''' Holds one department's sales totals for a branch on one day and inserts them with
''' uspInsertDeptSale. Add opens its own connection from gConn, runs the procedure once and closes
''' it, so each call adds one row independently of the others.
''' </summary>
Public Structure DeptSale
    Public BranchID As Integer
    Public SaleDate As Date
    Public DeptName As String
    Public ValueNet As Decimal
    Public ValueVAT As Decimal
    Public ValueGross As Decimal
    Public Adjustment As Decimal
    Public ISOCurrencyCode As String


    Public Sub Add()

        Dim lConnection As New SqlClient.SqlConnection(gConn)
        Dim lCommand As SqlClient.SqlCommand

        lCommand = lConnection.CreateCommand
        lCommand.CommandType = CommandType.StoredProcedure
        lCommand.CommandText = "uspInsertDeptSale"
        lCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = BranchID
        ' Time of day is stripped, so a SaleDate of 09:00 or of 17:00 on one day both go as that
        ' day's midnight. The Net, VAT, Gross and Adjustment amounts are sent as given, and Add
        ' computes nothing from them.
        lCommand.Parameters.Add("@SaleDate", SqlDbType.DateTime).Value = Me.SaleDate.Date
        lCommand.Parameters.Add("@DeptName", SqlDbType.NVarChar, 50).Value = Me.DeptName
        lCommand.Parameters.Add("@ValueNet", SqlDbType.Money).Value = Me.ValueNet
        lCommand.Parameters.Add("@ValueVAT", SqlDbType.Money).Value = Me.ValueVAT
        lCommand.Parameters.Add("@ValueGross", SqlDbType.Money).Value = Me.ValueGross
        lCommand.Parameters.Add("@Adjustment", SqlDbType.Money).Value = Me.Adjustment
        lCommand.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = Me.ISOCurrencyCode

        Try

            lConnection.Open()
            lCommand.ExecuteNonQuery()

        Catch ex As Exception
            ' Errors are rethrown after Finally has closed and disposed the connection and
            ' command.
            Throw
        Finally

            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lCommand.Dispose()
            lCommand = Nothing

        End Try

    End Sub

End Structure
