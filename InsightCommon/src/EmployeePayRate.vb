''' <summary>
''' Saves and deletes one pay-rate period for an employee through stored procedures, opening and
''' closing a connection for each call. Neither method reads back a row count or a new identity. As
''' a result, ID is not updated after an insert, and the outcome is known only from whether an
''' exception is thrown.
''' </summary>
Public Structure EmployeePayRate

    Dim ID As Integer
    Dim EmployeeID As String
    Dim EffectiveStartDate As Date
    Dim EffectiveEndDate As Date
    Dim AnnualSalary As Decimal
    Dim HourlyRateStd As Decimal
    Dim HourlyRateOT1 As Decimal
    Dim HourlyRateOT2 As Decimal
    Dim HourlyRateOT3 As Decimal
    Dim HourlyRateOT4 As Decimal
    Dim Narrative As String
    Dim ApprovedDate As Date
    Dim ApprovedBy As String
    Dim LastUpdatedTime As Date
    Dim LastUpdatedUser As String

    Public Sub Update(pUserID As String)
        Dim con As New SqlClient.SqlConnection(gConn)
        Dim cmd As SqlClient.SqlCommand

        cmd = con.CreateCommand
        cmd.CommandText = "uspUpdateEmployeePayRate"
        cmd.CommandType = CommandType.StoredProcedure

        cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        cmd.Parameters.Add("@EmployeeID", SqlDbType.NVarChar, 10).Value = EmployeeID
        ' Only the start date is sent; Update does not pass EffectiveEndDate, ApprovedDate or the
        ' last-updated fields.
        cmd.Parameters.Add("@EffectiveStartDate", SqlDbType.DateTime).Value = EffectiveStartDate
        cmd.Parameters.Add("@AnnualSalary", SqlDbType.Money).Value = AnnualSalary
        cmd.Parameters.Add("@HourlyRateStd", SqlDbType.Money).Value = HourlyRateStd
        cmd.Parameters.Add("@HourlyRateOT1", SqlDbType.Money).Value = HourlyRateOT1
        cmd.Parameters.Add("@HourlyRateOT2", SqlDbType.Money).Value = HourlyRateOT2
        cmd.Parameters.Add("@HourlyRateOT3", SqlDbType.Money).Value = HourlyRateOT3
        cmd.Parameters.Add("@HourlyRateOT4", SqlDbType.Money).Value = HourlyRateOT4
        cmd.Parameters.Add("@Narrative", SqlDbType.NVarChar, 1024).Value = Narrative
        ' ApprovedBy is taken from the caller's user ID rather than from the ApprovedBy field, so
        ' the approver sent is the user saving the rate.
        cmd.Parameters.Add("@ApprovedBy", SqlDbType.NVarChar, 10).Value = pUserID
        cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        Try
            con.Open()
            ' The affected-row count is discarded, so success means only that no exception was
            ' raised.
            cmd.ExecuteNonQuery()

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

    Public Sub Delete(pUserID As String)
        Dim con As New SqlClient.SqlConnection(gConn)
        Dim cmd As SqlClient.SqlCommand

        cmd = con.CreateCommand
        cmd.CommandText = "uspDeleteEmployeePayRate"
        cmd.CommandType = CommandType.StoredProcedure

        ' Both ID and EmployeeID are passed to identify the row to delete.
        cmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        cmd.Parameters.Add("@EmployeeID", SqlDbType.NVarChar, 10).Value = EmployeeID
        cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        Try
            con.Open()
            ' As in Update, zero affected rows raises nothing.
            cmd.ExecuteNonQuery()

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


End Structure
