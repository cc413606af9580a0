''' <summary>
''' Loads, saves and deletes one employee's payroll tax and bank details, all keyed by EmployeeID,
''' each through its own stored procedure and connection. GetDetails fills the structure's fields
''' from the reader, so EmployeeID must be set before it is called. Update sends those fields back
''' together with the caller's user ID. Delete reports whether any row was removed.
''' </summary>
Public Structure EmployeePAYEDetails

    Dim EmployeeID As String
    Dim NICode As Char
    Dim TaxCode As String
    Dim WeekMonthOne As Boolean
    Dim PaidasDirector As Boolean
    Dim AggregatedEarnings As Boolean
    Dim P11DRequired As Boolean
    Dim PaymentMethod As Char
    Dim AccountName As String
    Dim AccountNumber As String
    Dim SortCode As String
    Dim BankName As String
    Dim BankAddress As String


    Public Sub GetDetails()
        Dim con As New SqlClient.SqlConnection(gConn)
        Dim cmd As SqlClient.SqlCommand
        Dim dr As SqlClient.SqlDataReader
        cmd = con.CreateCommand
        cmd.CommandText = "uspGetEmployeePAYEDetails"
        cmd.CommandType = CommandType.StoredProcedure
        ' EmployeeID is the only input; every other field is filled from the reader.
        cmd.Parameters.Add("@EmployeeID", SqlDbType.NVarChar, 10).Value = EmployeeID

        Try
            con.Open()
            dr = cmd.ExecuteReader
            ' Column 0 is skipped and columns 1 to 12 are read by position, so the procedure's
            ' column order must match. If several rows come back, the last one wins; if none come
            ' back, every field keeps its previous value.
            While dr.Read
                ' A NULL column leaves the field as it was rather than clearing it, so values from
                ' an earlier load can remain.
                If Not dr.IsDBNull(1) Then TaxCode = dr.GetString(1)
                ' VB conversion narrows the string to the Char field by keeping its first
                ' character, so "AB" becomes "A".
                If Not dr.IsDBNull(2) Then NICode = dr.GetString(2)
                If Not dr.IsDBNull(3) Then WeekMonthOne = dr.GetBoolean(3)
                If Not dr.IsDBNull(4) Then PaidasDirector = dr.GetBoolean(4)
                If Not dr.IsDBNull(5) Then AggregatedEarnings = dr.GetBoolean(5)
                If Not dr.IsDBNull(6) Then P11DRequired = dr.GetBoolean(6)
                If Not dr.IsDBNull(7) Then PaymentMethod = dr.GetString(7)
                If Not dr.IsDBNull(8) Then AccountName = dr.GetString(8)
                If Not dr.IsDBNull(9) Then AccountNumber = dr.GetString(9)
                If Not dr.IsDBNull(10) Then SortCode = dr.GetString(10)
                If Not dr.IsDBNull(11) Then BankName = dr.GetString(11)
                If Not dr.IsDBNull(12) Then BankAddress = dr.GetString(12)

            End While
            dr.Close()
        Catch ex As Exception
            Throw
        Finally
            con.Close()
            con.Dispose()
            con = Nothing
            cmd.Dispose()
            cmd = Nothing
        End Try
    End Sub

    Public Sub Update(pUserID As String)
        Dim con As New SqlClient.SqlConnection(gConn)
        Dim cmd As SqlClient.SqlCommand

        cmd = con.CreateCommand
        cmd.CommandText = "uspUpdateEmployeePAYEDetails"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@EmployeeID", SqlDbType.NVarChar, 10).Value = EmployeeID
        ' NICode and PaymentMethod are sent as one-character codes, matching the Char fields they
        ' come from.
        cmd.Parameters.Add("@NICode", SqlDbType.NChar, 1).Value = NICode
        cmd.Parameters.Add("@TaxCode", SqlDbType.NVarChar, 9).Value = TaxCode
        cmd.Parameters.Add("@WeekMonthOne", SqlDbType.Bit).Value = WeekMonthOne
        cmd.Parameters.Add("@PaidasDirector", SqlDbType.Bit).Value = PaidasDirector
        cmd.Parameters.Add("@AggregatedEarnings", SqlDbType.Bit).Value = AggregatedEarnings
        cmd.Parameters.Add("@P11DRequired", SqlDbType.Bit).Value = P11DRequired
        ' PaymentMethod is sent as non-Unicode Char, while NICode above uses NChar.
        cmd.Parameters.Add("@PaymentMethod", SqlDbType.Char, 1).Value = PaymentMethod
        cmd.Parameters.Add("@AccountName", SqlDbType.NVarChar, 100).Value = AccountName
        cmd.Parameters.Add("@AccountNumber", SqlDbType.NVarChar, 20).Value = AccountNumber
        cmd.Parameters.Add("@SortCode", SqlDbType.NVarChar, 10).Value = SortCode
        cmd.Parameters.Add("@BankName", SqlDbType.NVarChar, 100).Value = BankName
        cmd.Parameters.Add("@BankAddress", SqlDbType.NVarChar, 250).Value = BankAddress
        cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        Try
            con.Open()
            Dim rtn As Integer
            rtn = cmd.ExecuteNonQuery()
            ' A count below 1 shows a message, worded the same as in other update routines,
            ' instead of throwing.
            If rtn < 1 Then
                DevExpress.XtraEditors.XtraMessageBox.Show("Routine:ThirdParty Record Not Updated - Response Code " & rtn.ToString)
            End If

        Catch ex As Exception
            Throw
        Finally
            con.Close()
            con.Dispose()
            con = Nothing
            cmd.Dispose()
            cmd = Nothing
        End Try
    End Sub

    Function Delete(PUserID As String) As Boolean
        Dim con As New SqlClient.SqlConnection(gConn)
        Dim cmd As SqlClient.SqlCommand

        cmd = con.CreateCommand

        cmd.Parameters.Add("@EmployeeID", SqlDbType.NVarChar, 10).Value = EmployeeID
        cmd.CommandText = "uspDeleteEmployeePAYEDetails"
        cmd.CommandType = CommandType.StoredProcedure

        Try
            con.Open()
            Dim rtn As Integer
            rtn = cmd.ExecuteNonQuery()
            ' Returns True only when at least one row was deleted for this EmployeeID.
            If rtn < 1 Then
                Delete = False
            Else
                Delete = True
            End If
        Catch ex As Exception
            Throw
        Finally
            con.Close()
            con.Dispose()
            con = Nothing
            cmd.Dispose()
            cmd = Nothing
        End Try
    End Function

End Structure
