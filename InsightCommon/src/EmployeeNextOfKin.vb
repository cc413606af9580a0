''' <summary>
''' Saves the relationship between an employee and a next-of-kin contact through one stored
''' procedure, opening and closing its own connection for each call.
''' </summary>
Public Structure EmployeeNextOfKin

    Dim EmployeeID As String
    Dim NextOfKinID As String
    Dim Name As String
    Dim Mobile As String
    Dim HomePhone As String
    Dim EmailAddress As String
    Dim RelationShip As String


    Public Sub Update(pUserID As String)
        Dim con As New SqlClient.SqlConnection(gConn)
        Dim cmd As SqlClient.SqlCommand

        cmd = con.CreateCommand
        cmd.CommandText = "uspUpdateEmployeeNextofKin"
        cmd.CommandType = CommandType.StoredProcedure

        ' Update sends only the two IDs, the relationship and the user ID; Name, Mobile, HomePhone
        ' and EmailAddress are not passed.
        cmd.Parameters.Add("@EmployeeID", SqlDbType.NVarChar, 10).Value = EmployeeID
        cmd.Parameters.Add("@NextOfKinID", SqlDbType.NVarChar, 10).Value = NextOfKinID
        cmd.Parameters.Add("@Relationship", SqlDbType.NVarChar, 100).Value = RelationShip
        cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        Try
            con.Open()
            Dim rtn As Integer
            rtn = cmd.ExecuteNonQuery()
            ' A count below 1 shows a message to the user instead of throwing; database errors are
            ' still rethrown by the Catch block.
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


End Structure
