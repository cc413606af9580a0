' Holds one income record and moves it to and from SQL Server through stored procedures, each
' method opening and disposing its own connection built from the global connection string. Add and
' Update send the fields as typed parameters, turning Date.MinValue, a zero PropertyID and an
' empty ReconciledUser into database nulls. Add also stores the new identity in ID before writing
' a client history entry. Read and Populate fill the fields back by column ordinal, so they depend
' on the column order the procedures return. TryLock and UnLock take and release a record lock
' keyed on ID and keep the lock holder in LockUser. Because Income is a structure, these methods
' change only the variable they are called on, so callers must keep working with that same
' variable rather than a copy.
Option Strict Off
Imports System.Text
Imports System.Data.SqlClient
Imports NorteVo

''' <summary>
''' The reads below assign strings to Char fields, and SqlMoney or Object values to numeric fields,
''' without casts. This compiles only because Option Strict is off; a non-empty string assigned to a
''' Char keeps its first character.
''' </summary>
Public Structure Income
    ''' <summary>
    ''' Database key. Add fills it from the procedure's identity output and sets it to 0 after a
    ''' failed insert. Delete, Update, Read, the lock calls, CreateDirectory and Reconcile all use
    ''' it to pick the row.
    ''' </summary>
    Public ID As Integer
    Public BranchID As Integer
    Public TypeOfIncome As Char
    Public IncomeType As String
    Public Ref As String
    Public InvoiceNumber As Integer
    ''' <summary>
    ''' Date.MinValue, the default in a new structure, means no date. Add and Update send it as a
    ''' database null, and Read leaves the field unchanged when the column is null.
    ''' </summary>
    Public InvoiceDate As Date
    Public ClientName As String
    Public ClientRef As String
    Public ClientID As String
    Public Notes As String
    Public VATNumber As String
    Public VATRate As Decimal
    ''' <summary>
    ''' NonVat and ECSupply are stored as the single characters Y and N. On read, Y maps to True,
    ''' and any other character or a null maps to False.
    ''' </summary>
    Public NonVat As Boolean
    Public ECSupply As Boolean
    Public ValueNet As Decimal
    Public ValueVAT As Decimal
    Public ValueGross As Decimal
    ''' <summary>
    ''' Follows the same Date.MinValue convention as InvoiceDate, as do BankedDate and
    ''' ReconciledDate.
    ''' </summary>
    Public PaymentDate As Date
    ''' <summary>
    ''' When the column is null on read, this is set to Nothing, which for a Char is the null
    ''' character, and it is sent back as that value on save.
    ''' </summary>
    Public PaymentStatus As Char
    Public PaymentMethod As Char
    Public PaymentRef As String
    Public DateAdded As Date
    Public UserId As String
    ''' <summary>
    ''' Reads default this to a space when the column is null.
    ''' </summary>
    Public AdjustmentType As Char
    Public Department As String
    ''' <summary>
    ''' Name of the user holding the record lock. Read sets it to the current global user, TryLock
    ''' sets it to the holder the procedure reports, and UnLock clears it.
    ''' </summary>
    Public Flag As Char
    Public ISOCurrencyCode As String
    Public LockUser As String
    ''' <summary>
    ''' Zero means no property and is sent to the database as null.
    ''' </summary>
    Public PropertyID As Integer
    Public BankedDate As Date
    Public Filename As String
    Public Reconciled As Boolean
    Public ReconciledDate As Date
    ''' <summary>
    ''' Add and Update compare this with Nothing using VB string equality, so both Nothing and an
    ''' empty string are sent as null.
    ''' </summary>
    Public ReconciledUser As String
    Public BankAccountID As Integer
    ''' <summary>
    ''' Set only by Read, from the second result set of the read procedure.
    ''' </summary>
    Public PrePaymentAccuralExists As Boolean
    Public ChildExpenses As List(Of ChildExpense)

    ''' <summary>
    ''' Inserts the record through the insert procedure, stores the new identity in ID and returns
    ''' it. pFormMode decides whether the entry is confirmed, and pClientType decides which history
    ''' field receives the client ID. A database error sets ID to 0 and is rethrown. The history
    ''' write happens only after the insert succeeded, so an exception there leaves the row saved
    ''' with ID already set.
    ''' </summary>
    Public Function Add(pUserID As String, pInsightPath As String, pFormMode As String, pBaseISOCurrencyCode As String, pClientType As String) As Integer
        Dim sqlConnection1 As New SqlConnection(gConn)
        Dim cmd As SqlCommand

        cmd = sqlConnection1.CreateCommand
        cmd.CommandType = CommandType.StoredProcedure
        cmd.CommandText = "uspInsertIncome"

        cmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = Me.BranchID
        cmd.Parameters.Add("@TypeOfIncome", SqlDbType.NChar, 1).Value = Me.TypeOfIncome
        cmd.Parameters.Add("@IncomeType", SqlDbType.NVarChar, 50).Value = Me.IncomeType
        cmd.Parameters.Add("@Ref", SqlDbType.NVarChar, 2048).Value = Me.Ref
        cmd.Parameters.Add("@InvoiceNumber", SqlDbType.Int).Value = Me.InvoiceNumber
        ' The parameter is added as null first and overwritten only when a real date is set; every
        ' optional date and ReconciledUser below use the same two-step pattern.
        cmd.Parameters.Add("@InvoiceDate", SqlDbType.DateTime).Value = DBNull.Value
        If Me.InvoiceDate <> Date.MinValue Then
            cmd.Parameters(cmd.Parameters.IndexOf("@InvoiceDate")).Value = Me.InvoiceDate
        End If
        cmd.Parameters.Add("@ClientID", SqlDbType.NVarChar, 10).Value = Me.ClientID
        cmd.Parameters.Add("@ClientName", SqlDbType.NVarChar, 100).Value = Me.ClientName
        cmd.Parameters.Add("@ClientRef", SqlDbType.NVarChar, 50).Value = Me.ClientRef
        cmd.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = Me.Notes
        cmd.Parameters.Add("@VATNumber", SqlDbType.NVarChar, 15).Value = Me.VATNumber
        cmd.Parameters.Add("@VATRate", SqlDbType.Decimal).Value = Me.VATRate
        cmd.Parameters.Add("@NonVAT", SqlDbType.NChar, 1).Value = If(Me.NonVat = True, "Y", "N")
        cmd.Parameters.Add("@ECSupply", SqlDbType.NChar, 1).Value = If(Me.ECSupply = True, "Y", "N")
        cmd.Parameters.Add("@ValueNet", SqlDbType.Money).Value = Me.ValueNet
        cmd.Parameters.Add("@ValueVAT", SqlDbType.Money).Value = Me.ValueVAT
        cmd.Parameters.Add("@ValueGross", SqlDbType.Money).Value = Me.ValueGross
        cmd.Parameters.Add("@PaymentDate", SqlDbType.DateTime).Value = DBNull.Value
        If Me.PaymentDate <> Date.MinValue Then
            cmd.Parameters(cmd.Parameters.IndexOf("@PaymentDate")).Value = Me.PaymentDate
        End If
        cmd.Parameters.Add("@PaymentStatus", SqlDbType.NChar, 1).Value = Me.PaymentStatus
        cmd.Parameters.Add("@PaymentMethod", SqlDbType.NChar, 1).Value = Me.PaymentMethod
        cmd.Parameters.Add("@PaymentRef", SqlDbType.NVarChar, 50).Value = Me.PaymentRef
        cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        ' Entries from the batch or import modes are stored unconfirmed as N. Every other mode,
        ' including an empty or unknown one, stores Y.
        If pFormMode = "Batch" Or pFormMode = "Import" Then
            cmd.Parameters.Add("@ConfirmedEntry", SqlDbType.NChar, 1).Value = "N"
        Else
            cmd.Parameters.Add("@ConfirmedEntry", SqlDbType.NChar, 1).Value = "Y"
        End If
        cmd.Parameters.Add("@AdjustmentType", SqlDbType.NChar, 1).Value = Me.AdjustmentType
        cmd.Parameters.Add("@Department", SqlDbType.NVarChar, 50).Value = Me.Department
        cmd.Parameters.Add("@Flag", SqlDbType.NChar, 1).Value = Me.Flag
        cmd.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = Me.ISOCurrencyCode
        cmd.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = pBaseISOCurrencyCode
        ' A zero PropertyID becomes null rather than 0, so no property is recorded for the row.
        If Me.PropertyID = 0 Then
            cmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = DBNull.Value
        Else
            cmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = Me.PropertyID
        End If
        cmd.Parameters.Add("@BankedDate", SqlDbType.DateTime).Value = DBNull.Value
        If Me.BankedDate <> Date.MinValue Then
            cmd.Parameters(cmd.Parameters.IndexOf("@BankedDate")).Value = Me.BankedDate
        End If
        cmd.Parameters.Add("@Filename", SqlDbType.NVarChar, 250).Value = Me.Filename
        cmd.Parameters.Add("@Reconciled", SqlDbType.Bit).Value = Me.Reconciled
        cmd.Parameters.Add("@ReconciledDate", SqlDbType.DateTime).Value = DBNull.Value
        If Me.ReconciledDate <> Date.MinValue Then
            cmd.Parameters(cmd.Parameters.IndexOf("@ReconciledDate")).Value = Me.ReconciledDate
        End If
        cmd.Parameters.Add("@ReconciledUser", SqlDbType.NVarChar, 10).Value = DBNull.Value
        If Me.ReconciledUser <> Nothing Then
            cmd.Parameters(cmd.Parameters.IndexOf("@ReconciledUser")).Value = Me.ReconciledUser
        End If
        cmd.Parameters.Add("@BankAccountID", SqlDbType.Int).Value = Me.BankAccountID

        ' The procedure returns the new row's key in this output parameter, which is read back
        ' after execution.
        cmd.Parameters.Add("@Identity", SqlDbType.Int).Direction = ParameterDirection.Output

        Try
            sqlConnection1.Open()
            cmd.ExecuteNonQuery()
            ' The Object output converts implicitly to Integer here. A null output would fail the
            ' conversion and go to the Catch, leaving ID at 0.
            Me.ID = cmd.Parameters("@Identity").Value

        Catch ex As Exception
            Me.ID = 0

            Throw
        Finally
            ' Runs on both success and failure, so the connection is released even when the
            ' exception is rethrown.
            sqlConnection1.Close()
            sqlConnection1.Dispose()
            sqlConnection1 = Nothing

            cmd.Dispose()
            cmd = Nothing

        End Try
        ' A client history entry is written only when ClientID is set, is not blank after
        ' trimming, and is not the one fixed ID compared on the next line.
        If Me.ClientID IsNot Nothing Then
            If Me.ClientID.Trim <> "" AndAlso Me.ClientID.Trim <> "SALES  001" Then

                Dim ClientHistory As New SOLMELIN.HistoryEvent
                ' ThirdParty clients get the ID in ThirdPartyID. Any other pClientType value,
                ' including an empty one, puts it in OrgId.
                If pClientType = "ThirdParty" Then
                    ClientHistory.ThirdPartyID = Me.ClientID
                Else
                    ClientHistory.OrgId = Me.ClientID
                End If

                ClientHistory.UserID = pUserID
                ' Example: ID 42, ValueNet 150 and Ref INV1 give "Income Entry Added ID-42 Net
                ' Value: " followed by 150 in the current culture's currency format, then
                ' "Ref-INV1".
                ClientHistory.Narrative = "Income Entry Added ID-" & Me.ID.ToString & " Net Value: " & Me.ValueNet.ToString("C") & " Ref-" & Me.Ref
                ClientHistory.TypeofEntry = "V"c
                ClientHistory.AddHistoryRecord(gConn, Nothing, Nothing, gUser.ID)
                ClientHistory = Nothing
            End If
        End If


        Return Me.ID

    End Function
    ''' <summary>
    ''' Removes the row whose key is ID through the delete procedure and returns 0. Errors raised
    ''' while executing the procedure go to the shared error handler and are not rethrown, so the
    ''' return value is 0 in both cases. Errors before that point, such as failing to open the
    ''' connection, propagate through the outer Catch.
    ''' </summary>
    Public Function Delete() As Integer

        Try
            Dim sqlConnection1 As New SqlConnection(gConn)

            sqlConnection1.Open()

            Dim cmd As SqlCommand = sqlConnection1.CreateCommand

            cmd.Parameters.Add("@ID", SqlDbType.NChar).Value = Me.ID
            cmd.CommandText = "uspDeleteIncome"
            cmd.CommandType = CommandType.StoredProcedure

            Try
                cmd.ExecuteNonQuery()
            Catch ex As Exception
                NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName)
            Finally
                sqlConnection1.Close()
                sqlConnection1.Dispose()
                sqlConnection1 = Nothing

                cmd.Dispose()
                cmd = Nothing

            End Try

        Catch ex As Exception
            Throw
        End Try

        Return 0
    End Function
    ''' <summary>
    ''' Writes every field back to the row keyed by ID and returns ExecuteNonQuery's result,
    ''' normally the count of rows the procedure affected. On any error it reports through the
    ''' shared error handler, passing the mail settings too, and returns -1 instead of throwing.
    ''' Unlike Add, it writes no client history entry and sends no confirmed flag.
    ''' </summary>
    Public Function Update(pUserID As String, pInsightPath As String, pBaseISOCurrencyCode As String) As Integer
        Dim sqlConnection1 As New SqlConnection(gConn)

        Dim cmd As SqlCommand = sqlConnection1.CreateCommand

        cmd.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID
        cmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = Me.BranchID
        cmd.Parameters.Add("@BankAccountID", SqlDbType.Int).Value = Me.BankAccountID
        cmd.Parameters.Add("@TypeOfIncome", SqlDbType.NChar, 1).Value = Me.TypeOfIncome
        cmd.Parameters.Add("@IncomeType", SqlDbType.NVarChar, 50).Value = Me.IncomeType
        cmd.Parameters.Add("@Ref", SqlDbType.NVarChar, 2048).Value = Me.Ref
        cmd.Parameters.Add("@InvoiceNumber", SqlDbType.Int).Value = Me.InvoiceNumber
        cmd.Parameters.Add("@InvoiceDate", SqlDbType.DateTime).Value = DBNull.Value
        If Me.InvoiceDate <> Date.MinValue Then
            cmd.Parameters(cmd.Parameters.IndexOf("@InvoiceDate")).Value = Me.InvoiceDate
        End If
        cmd.Parameters.Add("@ClientID", SqlDbType.NVarChar, 10).Value = Me.ClientID
        cmd.Parameters.Add("@ClientName", SqlDbType.NVarChar, 100).Value = Me.ClientName
        cmd.Parameters.Add("@ClientRef", SqlDbType.NVarChar, 50).Value = Me.ClientRef
        cmd.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = Me.Notes
        cmd.Parameters.Add("@VATNumber", SqlDbType.NVarChar, 15).Value = Me.VATNumber
        cmd.Parameters.Add("@VATRate", SqlDbType.Decimal).Value = Me.VATRate
        cmd.Parameters.Add("@NonVAT", SqlDbType.NChar, 1).Value = If(Me.NonVat = True, "Y", "N")
        cmd.Parameters.Add("@ECSupply", SqlDbType.NChar, 1).Value = If(Me.ECSupply = True, "Y", "N")
        cmd.Parameters.Add("@ValueNet", SqlDbType.Money).Value = Me.ValueNet
        cmd.Parameters.Add("@ValueVAT", SqlDbType.Money).Value = Me.ValueVAT
        cmd.Parameters.Add("@ValueGross", SqlDbType.Money).Value = Me.ValueGross
        cmd.Parameters.Add("@PaymentDate", SqlDbType.DateTime).Value = DBNull.Value
        If Me.PaymentDate <> Date.MinValue Then
            cmd.Parameters(cmd.Parameters.IndexOf("@PaymentDate")).Value = Me.PaymentDate
        End If
        cmd.Parameters.Add("@PaymentStatus", SqlDbType.NChar, 1).Value = Me.PaymentStatus
        cmd.Parameters.Add("@PaymentMethod", SqlDbType.NChar, 1).Value = Me.PaymentMethod
        cmd.Parameters.Add("@PaymentRef", SqlDbType.NVarChar, 50).Value = Me.PaymentRef
        cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        cmd.Parameters.Add("@AdjustmentType", SqlDbType.NChar, 1).Value = Me.AdjustmentType
        cmd.Parameters.Add("@Department", SqlDbType.NVarChar, 50).Value = Me.Department
        cmd.Parameters.Add("@Flag", SqlDbType.NChar, 1).Value = Me.Flag
        cmd.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = Me.ISOCurrencyCode
        cmd.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = pBaseISOCurrencyCode
        If Me.PropertyID = 0 Then
            cmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = DBNull.Value
        Else
            cmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = Me.PropertyID
        End If
        cmd.Parameters.Add("@BankedDate", SqlDbType.DateTime).Value = DBNull.Value
        If Me.BankedDate <> Date.MinValue Then
            cmd.Parameters(cmd.Parameters.IndexOf("@BankedDate")).Value = Me.BankedDate
        End If
        cmd.Parameters.Add("@Filename", SqlDbType.NVarChar, 250).Value = Me.Filename
        cmd.Parameters.Add("@Reconciled", SqlDbType.Bit).Value = Me.Reconciled
        cmd.Parameters.Add("@ReconciledDate", SqlDbType.DateTime).Value = DBNull.Value
        If Me.ReconciledDate <> Date.MinValue Then
            cmd.Parameters(cmd.Parameters.IndexOf("@ReconciledDate")).Value = Me.ReconciledDate
        End If
        cmd.Parameters.Add("@ReconciledUser", SqlDbType.NVarChar, 10).Value = DBNull.Value
        If Me.ReconciledUser <> Nothing Then
            cmd.Parameters(cmd.Parameters.IndexOf("@ReconciledUser")).Value = Me.ReconciledUser
        End If
        Try
            sqlConnection1.Open()
            cmd.CommandText = "uspUpdateIncome"
            cmd.CommandType = CommandType.StoredProcedure
            ' The Finally block still runs after this Return, so the connection is closed before
            ' the row count reaches the caller.
            Return cmd.ExecuteNonQuery()

        Catch ex As Exception
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            Return -1

        Finally
            sqlConnection1.Close()
            sqlConnection1.Dispose()
            sqlConnection1 = Nothing

            cmd.Dispose()
            cmd = Nothing

        End Try

    End Function
    ''' <summary>
    ''' Loads the record keyed by ID from the read procedure, which returns two result sets: the
    ''' record row, then a count that sets PrePaymentAccuralExists. Columns are read by ordinal, so
    ''' any change in the procedure's column order shifts values into the wrong fields or causes
    ''' cast errors. If no row comes back, the fields keep their previous values and LockUser is not
    ''' set. Exceptions are rethrown after the connection is closed.
    ''' </summary>
    Public Sub Read()
        Dim sqlConnection1 As New SqlConnection(gConn)
        Dim reader As SqlDataReader
        Dim cmd As SqlCommand

        cmd = sqlConnection1.CreateCommand
        cmd.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID
        cmd.CommandText = "uspReadIncome"
        cmd.CommandType = CommandType.StoredProcedure

        Try
            sqlConnection1.Open()
            reader = cmd.ExecuteReader()

            ' One row is expected. If more came back, each later row would overwrite the values
            ' from the earlier one.
            While reader.Read()
                ' Ordinal 0, the key, is skipped because ID already holds it. Fields without an
                ' Else branch keep their old value when the column is null; those with one are
                ' reset to a default.
                If Not reader.IsDBNull(1) Then
                    Me.TypeOfIncome = reader.GetString(1)
                End If
                If Not reader.IsDBNull(2) Then
                    Me.IncomeType = reader.GetString(2)
                End If
                If Not reader.IsDBNull(3) Then
                    Me.Ref = reader.GetString(3)
                End If
                If Not reader.IsDBNull(4) Then
                    Me.InvoiceNumber = reader.GetInt32(4)
                End If
                If Not reader.IsDBNull(5) Then
                    Me.InvoiceDate = reader.GetDateTime(5)
                End If
                If Not reader.IsDBNull(6) Then
                    Me.ClientID = reader.GetString(6)
                End If
                If Not reader.IsDBNull(7) Then
                    Me.ClientName = reader.GetString(7)
                End If

                If Not reader.IsDBNull(8) Then
                    Me.ClientRef = reader.GetString(8)
                End If

                If Not reader.IsDBNull(9) Then
                    Me.Notes = reader.GetString(9)
                End If

                If Not reader.IsDBNull(10) Then
                    Me.VATNumber = reader.GetString(10)
                Else
                    Me.VATNumber = ""
                End If
                If Not reader.IsDBNull(11) Then
                    Me.VATRate = reader.GetDecimal(11)
                Else
                    Me.VATRate = 0
                End If
                If Not reader.IsDBNull(12) Then
                    ' The column holds a single character; Y gives True and any other character
                    ' gives False.
                    Me.NonVat = If(CChar(reader.GetString(12)) = "Y", True, False)
                Else
                    Me.NonVat = False
                End If
                If Not reader.IsDBNull(13) Then
                    Me.ECSupply = If(CChar(reader.GetString(13)) = "Y", True, False)
                Else
                    Me.ECSupply = False
                End If
                If Not reader.IsDBNull(14) Then
                    ' GetSqlMoney returns SqlMoney, which is converted implicitly to the Decimal
                    ' field.
                    Me.ValueNet = reader.GetSqlMoney(14)
                Else
                    Me.ValueNet = 0
                End If
                If Not reader.IsDBNull(15) Then
                    Me.ValueVAT = reader.GetSqlMoney(15)
                Else
                    Me.ValueVAT = 0
                End If
                If Not reader.IsDBNull(16) Then
                    Me.ValueGross = reader.GetSqlMoney(16)
                Else
                    Me.ValueGross = 0
                End If
                If Not reader.IsDBNull(17) Then
                    Me.PaymentDate = reader.GetDateTime(17)
                End If
                If Not reader.IsDBNull(18) Then
                    Me.PaymentStatus = reader.GetString(18)
                Else
                    Me.PaymentStatus = Nothing
                End If
                If Not reader.IsDBNull(19) Then
                    Me.PaymentMethod = reader.GetString(19)
                Else
                    Me.PaymentMethod = Nothing
                End If
                If Not reader.IsDBNull(20) Then
                    Me.PaymentRef = reader.GetString(20)
                End If
                If Not reader.IsDBNull(21) Then
                    Me.DateAdded = reader.GetDateTime(21)
                End If
                If Not reader.IsDBNull(22) Then
                    Me.UserId = reader.GetString(22)
                End If
                ' Ordinal 23 is not read, and ordinals 28 to 35 are skipped before BranchID at 36.
                If Not reader.IsDBNull(24) Then
                    Me.AdjustmentType = reader.GetString(24)
                Else
                    Me.AdjustmentType = " "c
                End If
                If Not reader.IsDBNull(25) Then
                    Me.Department = reader.GetString(25)
                End If
                If Not reader.IsDBNull(26) Then
                    Me.Flag = reader.GetString(26)
                End If
                If Not reader.IsDBNull(27) Then
                    Me.ISOCurrencyCode = reader.GetString(27)
                Else
                    Me.ISOCurrencyCode = Nothing
                End If
                If Not reader.IsDBNull(36) Then
                    Me.BranchID = reader.GetInt32(36)
                End If
                If Not reader.IsDBNull(37) Then
                    Me.PropertyID = reader.GetInt32(37)
                End If
                If Not reader.IsDBNull(38) Then
                    Me.BankedDate = reader.GetDateTime(38)
                End If
                If Not reader.IsDBNull(39) Then
                    Me.Filename = reader.GetString(39)
                End If
                If Not reader.IsDBNull(40) Then
                    Me.Reconciled = reader.GetBoolean(40)
                End If
                If Not reader.IsDBNull(41) Then
                    Me.ReconciledDate = reader.GetDateTime(41)
                End If
                If Not reader.IsDBNull(42) Then
                    Me.ReconciledUser = reader.GetString(42)
                End If
                If Not reader.IsDBNull(43) Then
                    Me.BankAccountID = reader.GetInt32(43)
                End If

                ' Marks the loaded record as held by the current global user for each row read.
                ' This happens in memory only and takes no database lock; TryLock does that.
                Me.LockUser = gUser.ID
            End While

            ' Moves to the second result set, whose first column is treated as a count.
            reader.NextResult()

            ' Reset first, so a missing row, a null count or a zero all leave the flag False; any
            ' positive value sets it.
            Me.PrePaymentAccuralExists = False
            While reader.Read()
                If Not reader.IsDBNull(0) Then
                    If reader.GetInt32(0) > 0 Then
                        Me.PrePaymentAccuralExists = True
                    End If
                End If
            End While

            reader.Close()

        Catch ex As Exception

            Throw
        Finally
            sqlConnection1.Close()
            sqlConnection1.Dispose()
            sqlConnection1 = Nothing

            cmd.Dispose()
            cmd = Nothing

        End Try

    End Sub
    ''' <summary>
    ''' Looks up income for the branch, client name, department and invoice day currently set on
    ''' this structure, then copies the match into the same fields through Populate. Every returned
    ''' row overwrites the fields, so with several matches the last row wins. With no match, the
    ''' fields, including ID, keep the values the caller set. Exceptions are rethrown after the
    ''' connection is closed.
    ''' </summary>
    Public Sub GetDeptIncomeByDate()
        Dim sqlConnection1 As New SqlConnection(gConn)
        Dim reader As SqlDataReader
        Dim cmd As SqlCommand

        cmd = sqlConnection1.CreateCommand
        cmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = Me.BranchID
        cmd.Parameters.Add("@ClientName", SqlDbType.NVarChar, 100).Value = Me.ClientName
        ' Only the date part is sent, so the time on InvoiceDate does not affect the match. For
        ' example, 14:30 on a given day is sent as midnight of that day.
        cmd.Parameters.Add("@InvoiceDate", SqlDbType.DateTime).Value = Me.InvoiceDate.Date
        cmd.Parameters.Add("@Department", SqlDbType.NVarChar, 50).Value = Me.Department
        cmd.CommandText = "uspGetDeptIncomeByDate"
        cmd.CommandType = CommandType.StoredProcedure

        Try
            sqlConnection1.Open()
            reader = cmd.ExecuteReader()

            While reader.Read()
                Me.Populate(reader)
            End While


        Catch ex As Exception

            Throw
        Finally
            sqlConnection1.Close()
            sqlConnection1.Dispose()
            sqlConnection1 = Nothing

            cmd.Dispose()
            cmd = Nothing

        End Try

    End Sub
    ''' <summary>
    ''' Copies the current reader row into this structure using the same ordinals as Read, including
    ''' the key at ordinal 0. It stops at BranchID, so the property, banking, file, reconciliation
    ''' and bank account fields are left as they were. The reader must already be positioned on a
    ''' row, and nullable columns follow the same keep-or-reset rules as Read.
    ''' </summary>
    Public Sub Populate(pReader As SqlDataReader)

        If Not pReader.IsDBNull(0) Then
            Me.ID = pReader.GetInt32(0)
        End If
        If Not pReader.IsDBNull(1) Then
            Me.TypeOfIncome = pReader.GetString(1)
        End If
        If Not pReader.IsDBNull(2) Then
            Me.IncomeType = pReader.GetString(2)
        End If
        If Not pReader.IsDBNull(3) Then
            Me.Ref = pReader.GetString(3)
        End If
        If Not pReader.IsDBNull(4) Then
            Me.InvoiceNumber = pReader.GetInt32(4)
        End If
        If Not pReader.IsDBNull(5) Then
            Me.InvoiceDate = pReader.GetDateTime(5)
        End If
        If Not pReader.IsDBNull(6) Then
            Me.ClientID = pReader.GetString(6)
        End If
        If Not pReader.IsDBNull(7) Then
            Me.ClientName = pReader.GetString(7)
        End If

        If Not pReader.IsDBNull(8) Then
            Me.ClientRef = pReader.GetString(8)
        End If

        If Not pReader.IsDBNull(9) Then
            Me.Notes = pReader.GetString(9)
        End If

        If Not pReader.IsDBNull(10) Then
            Me.VATNumber = pReader.GetString(10)
        Else
            Me.VATNumber = ""
        End If
        If Not pReader.IsDBNull(11) Then
            Me.VATRate = pReader.GetDecimal(11)
        Else
            Me.VATRate = 0
        End If
        If Not pReader.IsDBNull(12) Then
            Me.NonVat = If(CChar(pReader.GetString(12)) = "Y", True, False)
        Else
            Me.NonVat = False
        End If
        If Not pReader.IsDBNull(13) Then
            Me.ECSupply = If(CChar(pReader.GetString(13)) = "Y", True, False)
        Else
            Me.ECSupply = False
        End If
        If Not pReader.IsDBNull(14) Then
            Me.ValueNet = pReader.GetSqlMoney(14)
        Else
            Me.ValueNet = 0
        End If
        If Not pReader.IsDBNull(15) Then
            Me.ValueVAT = pReader.GetSqlMoney(15)
        Else
            Me.ValueVAT = 0
        End If
        If Not pReader.IsDBNull(16) Then
            Me.ValueGross = pReader.GetSqlMoney(16)
        Else
            Me.ValueGross = 0
        End If
        If Not pReader.IsDBNull(17) Then
            Me.PaymentDate = pReader.GetDateTime(17)
        End If
        If Not pReader.IsDBNull(18) Then
            Me.PaymentStatus = pReader.GetString(18)
        Else
            Me.PaymentStatus = Nothing
        End If
        If Not pReader.IsDBNull(19) Then
            Me.PaymentMethod = pReader.GetString(19)
        Else
            Me.PaymentMethod = Nothing
        End If
        If Not pReader.IsDBNull(20) Then
            Me.PaymentRef = pReader.GetString(20)
        End If
        If Not pReader.IsDBNull(21) Then
            Me.DateAdded = pReader.GetDateTime(21)
        End If
        If Not pReader.IsDBNull(22) Then
            Me.UserId = pReader.GetString(22)
        End If
        ' As in Read, ordinal 23 and ordinals 28 to 35 are skipped.
        If Not pReader.IsDBNull(24) Then
            Me.AdjustmentType = pReader.GetString(24)
        Else
            Me.AdjustmentType = " "c
        End If
        If Not pReader.IsDBNull(25) Then
            Me.Department = pReader.GetString(25)
        End If
        If Not pReader.IsDBNull(26) Then
            Me.Flag = pReader.GetString(26)
        End If
        If Not pReader.IsDBNull(27) Then
            Me.ISOCurrencyCode = pReader.GetString(27)
        Else
            Me.ISOCurrencyCode = Nothing
        End If
        If Not pReader.IsDBNull(36) Then
            Me.BranchID = pReader.GetInt32(36)
        End If

    End Sub
    ''' <summary>
    ''' Asks the lock procedure to lock this income record for pUserID and returns its return code,
    ''' or -1 if the call fails. The procedure also reports the current lock holder, which is stored
    ''' in LockUser, or set to Nothing when it comes back null. Errors go to the shared error
    ''' handler and are not rethrown.
    ''' </summary>
    Public Function TryLock(ByVal pUserID As String) As Integer

        Dim sqlConnection1 As New SqlConnection(gConn)
        Dim cmd As SqlCommand
        Dim returnValue As Integer

        cmd = sqlConnection1.CreateCommand
        ' StoredProcedure replaces this Text setting before execution, so the later assignment is
        ' the one that takes effect.
        cmd.CommandType = CommandType.Text

        cmd.Parameters.Add("@RecordType", SqlDbType.NVarChar, 10).Value = "Income"
        cmd.Parameters.Add("@RecordID", SqlDbType.Int).Value = Me.ID
        ' No entity name is sent; the record is identified only by the type Income and ID.
        cmd.Parameters.Add("@EntityName", SqlDbType.NVarChar, 50).Value = DBNull.Value
        cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        cmd.Parameters.Add("@Returncode", SqlDbType.Int).Direction = ParameterDirection.Output
        cmd.Parameters.Add("@LockUser", SqlDbType.NVarChar, 10).Direction = ParameterDirection.Output
        cmd.CommandText = "uspLockRecord"
        cmd.CommandType = CommandType.StoredProcedure

        Try
            sqlConnection1.Open()
            cmd.ExecuteNonQuery()
            ' The Object output converts implicitly to Integer; a failure here goes to the Catch
            ' and yields -1.
            returnValue = cmd.Parameters("@ReturnCode").Value
            If cmd.Parameters("@LockUser").Value Is DBNull.Value Then
                LockUser = Nothing
            Else
                LockUser = cmd.Parameters("@LockUser").Value
            End If

        Catch ex As Exception
            returnValue = -1
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            sqlConnection1.Close()
            sqlConnection1.Dispose()
            sqlConnection1 = Nothing

            cmd.Dispose()
            cmd = Nothing

        End Try

        Return returnValue

    End Function
    ''' <summary>
    ''' Releases the lock on this income record through the unlock procedure and returns its return
    ''' code. If the call fails, it reports the error to the shared handler and returns -1.
    ''' </summary>
    Public Function UnLock() As Integer

        Dim sqlConnection1 As New SqlConnection(gConn)
        Dim cmd As SqlCommand
        Dim returnValue As Integer

        cmd = sqlConnection1.CreateCommand
        cmd.CommandType = CommandType.Text

        cmd.Parameters.Add("@RecordType", SqlDbType.NVarChar, 10).Value = "Income"
        cmd.Parameters.Add("@RecordID", SqlDbType.Int).Value = Me.ID
        cmd.Parameters.Add("@EntityName", SqlDbType.NVarChar, 50).Value = DBNull.Value
        cmd.Parameters.Add("@Returncode", SqlDbType.Int).Direction = ParameterDirection.Output

        cmd.CommandText = "uspUnLockRecord"
        cmd.CommandType = CommandType.StoredProcedure

        Try
            sqlConnection1.Open()
            cmd.ExecuteNonQuery()

            returnValue = cmd.Parameters("@ReturnCode").Value

            ' Cleared only when the procedure returns without error; after a failure, LockUser
            ' keeps the last known holder.
            LockUser = Nothing

        Catch ex As Exception

            returnValue = -1
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)

        Finally
            sqlConnection1.Close()
            sqlConnection1.Dispose()
            sqlConnection1 = Nothing

            cmd.Dispose()
            cmd = Nothing

        End Try

        Return returnValue

    End Function
    ''' <summary>
    ''' Makes sure a folder named after ID exists under the given receipts path and returns its full
    ''' path, or Nothing when the path is null or empty. For example, C:\Receipts with ID 42 gives
    ''' C:\Receipts\42, and calling it before Add has set ID gives a folder named 0. Creation
    ''' errors, such as a missing drive or denied permission, propagate to the caller.
    ''' </summary>
    Public Function CreateDirectory(pInsightPathReceipts As String) As String
        If String.IsNullOrEmpty(pInsightPathReceipts) Then
            Return Nothing
        Else
            ' The folder name is the numeric ID as text, so each record gets its own folder.
            Dim folderName As String = pInsightPathReceipts + "\" + ID.ToString
            Dim directory As New System.IO.DirectoryInfo(folderName)
            If Not directory.Exists Then
                directory.Create()
            End If
            Return directory.FullName
        End If
    End Function
    ''' <summary>
    ''' Marks the row keyed by ID as reconciled by pUserID through the reconcile procedure and
    ''' returns True when it completes. Failures propagate as exceptions, so it never returns False.
    ''' It does not change Reconciled, ReconciledDate or ReconciledUser in memory, so call Read
    ''' afterwards to see the stored values.
    ''' </summary>
    Public Function Reconcile(pUserID As String) As Boolean
        Dim sqlConnection1 As New SqlConnection(gConn)

        Dim cmd As SqlCommand = sqlConnection1.CreateCommand

        cmd.CommandText = "uspReconcileIncome"
        cmd.CommandType = CommandType.StoredProcedure
        cmd.Parameters.Add("@ID", SqlDbType.Int).Value = Me.ID
        cmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        Try
            sqlConnection1.Open()
            cmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            sqlConnection1.Close()
            sqlConnection1.Dispose()
            sqlConnection1 = Nothing

            cmd.Dispose()
            cmd = Nothing

        End Try


        Return True
    End Function
End Structure
