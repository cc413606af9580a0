' Represents one memo entry row and moves it to and from SQL Server through three stored
' procedures, each call opening and closing its own connection built from gConn. GetDetails fills
' the fields either by ID or, when ID is not positive, by branch, entry type and calendar date.
' Update sends the current field values together with a caller-supplied user and base currency.
' Delete removes the row by ID and reports the procedure's return code. Because MemoEntry is a
' Structure, the fields GetDetails fills belong to the variable the call is made on, and a copy
' taken beforehand keeps its old values.
Imports System.Data.SqlClient

Public Structure MemoEntry
    Public ID As Integer
    Public BranchID As Integer
    Public TypeOfEntry As String
    Public EntryDate As DateTime
    Public NetAmount As Decimal
    Public VATAmount As Decimal
    Public GrossAmount As Decimal
    Public Description As String
    Public LastUpdated As DateTime
    Public UserID As String
    Public ISOCurrencyCode As String
    Public OrgID As String
    Public DebitTransaction As Boolean

    ''' <summary>
    ''' Returns True when the procedure yields at least one row. With no rows, every field keeps the
    ''' value it had before the call and the result is False. If several rows come back, the loop
    ''' overwrites the fields for each one, so the last row wins.
    ''' </summary>
    Public Function GetDetails() As Boolean
        GetDetails = False

        Dim Conn As New SqlConnection(gConn)
        Dim SQLComm As SqlCommand = Conn.CreateCommand
        Dim SQLReader As SqlDataReader

        ' An ID of 0 or below selects the date lookup, so a caller searching by date must leave ID
        ' at 0 and set BranchID, TypeOfEntry and EntryDate first.
        If Me.ID > 0 Then
            SQLComm.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID
            SQLComm.CommandType = CommandType.StoredProcedure
            SQLComm.CommandText = "uspGetMemoEntry"
        Else
            SQLComm.Parameters.Add("@BranchID", SqlDbType.Int).Value = Me.BranchID
            SQLComm.Parameters.Add("@TypeOfEntry", SqlDbType.NVarChar, 10).Value = Me.TypeOfEntry
            ' Only the date part is sent, so an EntryDate of 14:30 on a day matches the same row
            ' as midnight on that day.
            SQLComm.Parameters.Add("@EntryDate", SqlDbType.DateTime).Value = Me.EntryDate.Date
            SQLComm.CommandType = CommandType.StoredProcedure
            SQLComm.CommandText = "uspGetMemoEntryByDate"
        End If


        Try
            Conn.Open()

            SQLReader = SQLComm.ExecuteReader

            'Load values into variables
            While SQLReader.Read
                'New row so we have returned a record
                GetDetails = True

                'ID
                Me.ID = SQLReader.GetInt32(0)

                'BranchID
                Me.BranchID = SQLReader.GetInt32(1)

                'TypeOfEntry
                If Not SQLReader.IsDBNull(2) Then
                    Me.TypeOfEntry = SQLReader.GetString(2)
                Else
                    Me.TypeOfEntry = Nothing
                End If

                'EntryDate
                If Not SQLReader.IsDBNull(3) Then
                    Me.EntryDate = SQLReader.GetDateTime(3)
                Else
                    ' Assigning Nothing stores DateTime.MinValue in a DateTime field and 0 in a
                    ' Decimal field, so afterwards a null column cannot be told apart from those
                    ' values.
                    Me.EntryDate = Nothing
                End If

                'NetAmount
                If Not SQLReader.IsDBNull(4) Then
                    Me.NetAmount = SQLReader.GetSqlMoney(4)
                Else
                    Me.NetAmount = Nothing
                End If

                'VATAmount
                If Not SQLReader.IsDBNull(5) Then
                    Me.VATAmount = SQLReader.GetSqlMoney(5)
                Else
                    Me.VATAmount = Nothing
                End If

                'GrossAmount
                If Not SQLReader.IsDBNull(6) Then
                    Me.GrossAmount = SQLReader.GetSqlMoney(6)
                Else
                    Me.GrossAmount = Nothing
                End If

                'Description
                If Not SQLReader.IsDBNull(7) Then
                    Me.Description = SQLReader.GetString(7)
                Else
                    Me.Description = Nothing
                End If

                'LastUpdated
                If Not SQLReader.IsDBNull(8) Then
                    Me.LastUpdated = SQLReader.GetDateTime(8)
                Else
                    Me.LastUpdated = Nothing
                End If

                'UserID
                If Not SQLReader.IsDBNull(9) Then
                    Me.UserID = SQLReader.GetString(9)
                Else
                    Me.UserID = Nothing
                End If

                'ISOCurrencyCode
                If Not SQLReader.IsDBNull(10) Then
                    Me.ISOCurrencyCode = SQLReader.GetString(10)
                Else
                    ' A null currency column still yields a code, taken from
                    ' gDefault_ISOCurrencyCode rather than left as Nothing.
                    Me.ISOCurrencyCode = gDefault_ISOCurrencyCode
                End If

                'OrgID
                If Not SQLReader.IsDBNull(15) Then
                    ' OrgID and DebitTransaction come from ordinals 15 and 16, and columns 11 to
                    ' 14 are not read here, so these ordinals rely on the procedure's column
                    ' order.
                    Me.OrgID = SQLReader.GetString(15)
                Else
                    Me.OrgID = Nothing
                End If

                'DebitTransaction
                If Not SQLReader.IsDBNull(16) Then
                    Me.DebitTransaction = SQLReader.GetBoolean(16)
                Else
                    Me.DebitTransaction = False
                End If

            End While

            ' The reader moves past the first result set before closing, and only the first set's
            ' rows are loaded into the fields.
            SQLReader.NextResult()
            SQLReader.Close()
            SQLReader = Nothing

        Catch ex As Exception
            ' Rethrows the original exception unchanged, and the Finally block still closes the
            ' connection and disposes the command.
            Throw
        Finally
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing
            SQLComm.Dispose()
            SQLComm = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Sends every field to uspUpdateMemoEntry, with pUserID in place of the UserID field and
    ''' pBaseISOCurrencyCode added. Returns 1 whenever ExecuteNonQuery completes; a database error
    ''' arrives as an exception instead.
    ''' </summary>
    Public Function Update(ByVal pUserID As String, ByVal pBaseISOCurrencyCode As String) As Integer
        Dim Conn As New SqlConnection(gConn)
        Dim SQLComm As SqlCommand = Conn.CreateCommand

        SQLComm.CommandText = "uspUpdateMemoEntry"
        SQLComm.CommandType = CommandType.StoredProcedure

        SQLComm.Parameters.Add("@BranchID", SqlDbType.Int).Value = Me.BranchID
        SQLComm.Parameters.Add("@TypeOfEntry", SqlDbType.NVarChar, 10).Value = Me.TypeOfEntry
        SQLComm.Parameters.Add("@EntryDate", SqlDbType.DateTime).Value = Me.EntryDate.Date
        SQLComm.Parameters.Add("@NetAmount", SqlDbType.Money).Value = Me.NetAmount
        SQLComm.Parameters.Add("@VATAmount", SqlDbType.Money).Value = Me.VATAmount
        SQLComm.Parameters.Add("@GrossAmount", SqlDbType.Money).Value = Me.GrossAmount
        SQLComm.Parameters.Add("@Description", SqlDbType.NVarChar, 255).Value = Me.Description
        SQLComm.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        SQLComm.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = Me.ISOCurrencyCode
        SQLComm.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = pBaseISOCurrencyCode
        ' Both Nothing and "" are sent as database null.
        If String.IsNullOrEmpty(Me.OrgID) Then
            SQLComm.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            SQLComm.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = Me.OrgID
        End If

        ' An ID of 0 goes to the procedure as null; any other value, including a negative one, is
        ' sent as is.
        If Me.ID = 0 Then
            SQLComm.Parameters.Add("@ID", SqlDbType.Int).Value = DBNull.Value
        Else
            SQLComm.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID
        End If
        SQLComm.Parameters.Add("@DebitTransaction", SqlDbType.Bit).Value = Me.DebitTransaction

        Try
            Conn.Open()
            SQLComm.ExecuteNonQuery()

        Catch ex As Exception
            Throw
        Finally
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing
            SQLComm.Dispose()
            SQLComm = Nothing
        End Try

        Return 1
    End Function

    Public Function Delete() As Boolean
        Dim Conn As New SqlConnection(gConn)
        Dim SQLComm As SqlCommand = Conn.CreateCommand

        SQLComm.CommandText = "uspDeleteMemoEntry"
        SQLComm.CommandType = CommandType.StoredProcedure

        SQLComm.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID
        SQLComm.Parameters.Add("@ReturnCode", SqlDbType.Int).Direction = ParameterDirection.Output

        Try
            Conn.Open()

            SQLComm.ExecuteNonQuery()
            If CInt(SQLComm.Parameters.Item("@ReturnCode").Value) = 1 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Delete = False
            Throw
        Finally
            Conn.Close()
            Conn.Dispose()
            Conn = Nothing
            SQLComm.Dispose()
            SQLComm = Nothing
        End Try

    End Function

End Structure
