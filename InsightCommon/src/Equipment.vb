' Holds one equipment record in memory and moves it to and from SQL Server through stored
' procedures. Read loads the fields for the current ID, AddUpdate writes them back, and Delete
' removes the row. Read and AddUpdate both end by making sure a per-item folder exists under the
' given base path, and they store its full path in Dir. Read also looks up a linked Appointment of
' type "Equipment" and keeps it only when one is found. Because Equipment is a structure, these
' methods change the variable they are called on, so set ID first and keep using that variable; a
' copy taken beforehand keeps the old values.
Imports System.Data.SqlClient
Imports System.Drawing
Imports NorteVo

Public Structure Equipment

    Public ID As String
    Public Status As String
    Public BranchID As Integer
    Public EquipmentType As String
    Public Make As String
    Public Model As String
    Public Quantity As Integer
    Public Condition As String
    Public Description As String
    Public Notes As String
    Public PurchaseType As String
    Public PurchasePrice As Decimal
    Public PurchaseDate As Date
    Public PurchaseNotes As String
    Public SalePrice As Decimal
    Public SaleDate As Date
    Public SaleNotes As String
    Public CurrentValue As Decimal
    Public ValuationDate As Date
    Public SerialNumber As String
    Public DateTested As Date
    Public DateTestDue As Date
    Public TestingNotes As String
    Public Photo As Image
    Public LastUpdatedTime As Date
    Public LastUpdatedUser As String
    ''' <summary>
    ''' Full path of the item's folder. CreateDirectory sets it after Read or AddUpdate when a base
    ''' path is given; otherwise it keeps its previous value.
    ''' </summary>
    Public Dir As String
    ''' <summary>
    ''' A single character, sent as a Char(1) parameter; Read keeps only the first character of the
    ''' stored string.
    ''' </summary>
    Public DepreciationType As Char
    Public DepreciationRate As Decimal
    ''' <summary>
    ''' Read fills this from the Appointment linked to this ID, and sets it to Nothing when the
    ''' lookup returns UniqueID 0.
    ''' </summary>
    Public ActiveAppointment As Appointment

    ''' <summary>
    ''' Resets every field to its default so a reused variable carries nothing over. This includes
    ''' ID, so assign ID again before calling Read. Dates return to the Date default, which
    ''' AddUpdate sends as database NULL.
    ''' </summary>
    Public Sub Initialise()

        ID = Nothing
        Status = Nothing
        BranchID = 0
        EquipmentType = Nothing
        Make = Nothing
        Model = Nothing
        Quantity = 0
        Condition = Nothing
        Description = Nothing
        Notes = Nothing
        PurchaseType = Nothing
        PurchasePrice = 0
        PurchaseDate = Nothing
        PurchaseNotes = Nothing
        SalePrice = 0
        SaleDate = Nothing
        SaleNotes = Nothing
        CurrentValue = 0
        ValuationDate = Nothing
        SerialNumber = Nothing
        DateTested = Nothing
        DateTestDue = Nothing
        TestingNotes = Nothing
        Photo = Nothing
        LastUpdatedTime = Nothing
        LastUpdatedUser = Nothing
        Dir = Nothing
        ActiveAppointment = Nothing
        DepreciationRate = 0
        DepreciationType = Nothing

    End Sub

    ''' <summary>
    ''' Loads the record whose key is the current ID. A field is overwritten only when its column is
    ''' not NULL, so NULL columns leave the previous value in place (call Initialise first for a
    ''' clean load); SalePrice and CurrentValue are the exceptions and fall back to 0. If no row
    ''' comes back, every field stays as it was, but the appointment lookup and folder step still
    ''' run. If several rows come back, the last one wins.
    ''' </summary>
    Public Sub Read(ByVal pInsightPathCurrent As String)

        Dim lConnection As New SqlConnection(InsightSettings.gConn)
        Dim lCommand As SqlCommand = lConnection.CreateCommand
        Dim lReader As SqlDataReader

        lCommand.Parameters.Add("@ID", SqlDbType.NVarChar, 20).Value = ID

        lCommand.CommandText = "uspRetrieveEquipment"
        lCommand.CommandType = CommandType.StoredProcedure

        Try

            lConnection.Open()

            lReader = lCommand.ExecuteReader

            While lReader.Read()
                If Not lReader.IsDBNull(0) Then
                    ID = lReader.GetString(0)
                End If
                If Not lReader.IsDBNull(1) Then
                    Status = lReader.GetString(1)
                End If
                ' Ordinals follow the procedure's result set, not the field order. BranchID comes
                ' from column 21, and columns from 22 onward hold the audit, depreciation,
                ' quantity and condition values.
                If Not lReader.IsDBNull(21) Then
                    BranchID = lReader.GetInt32(21)
                End If
                If Not lReader.IsDBNull(2) Then
                    EquipmentType = lReader.GetString(2)
                End If
                If Not lReader.IsDBNull(3) Then
                    Make = lReader.GetString(3)
                End If
                If Not lReader.IsDBNull(4) Then
                    Model = lReader.GetString(4)
                End If
                If Not lReader.IsDBNull(5) Then
                    Description = lReader.GetString(5)
                End If
                If Not lReader.IsDBNull(6) Then
                    Notes = lReader.GetString(6)
                End If
                If Not lReader.IsDBNull(7) Then
                    PurchaseType = lReader.GetString(7)
                End If
                If Not lReader.IsDBNull(8) Then
                    PurchasePrice = lReader.GetSqlMoney(8)
                End If
                If Not lReader.IsDBNull(9) Then
                    PurchaseDate = lReader.GetDateTime(9)
                End If
                If Not lReader.IsDBNull(10) Then
                    PurchaseNotes = lReader.GetString(10)
                End If
                If Not lReader.IsDBNull(11) Then
                    SalePrice = lReader.GetSqlMoney(11)
                Else
                    SalePrice = 0
                End If
                If Not lReader.IsDBNull(12) Then
                    SaleDate = lReader.GetDateTime(12)
                End If
                If Not lReader.IsDBNull(13) Then
                    SaleNotes = lReader.GetString(13)
                End If
                If Not lReader.IsDBNull(14) Then
                    CurrentValue = lReader.GetSqlMoney(14)
                Else
                    CurrentValue = 0
                End If
                If Not lReader.IsDBNull(15) Then
                    ValuationDate = lReader.GetDateTime(15)
                End If
                If Not lReader.IsDBNull(16) Then
                    SerialNumber = lReader.GetString(16)
                End If
                If Not lReader.IsDBNull(17) Then
                    DateTested = lReader.GetDateTime(17)
                End If
                If Not lReader.IsDBNull(18) Then
                    DateTestDue = lReader.GetDateTime(18)
                End If
                If Not lReader.IsDBNull(19) Then
                    TestingNotes = lReader.GetString(19)
                End If
                If Not lReader.IsDBNull(22) Then
                    LastUpdatedTime = lReader.GetDateTime(22)
                End If
                If Not lReader.IsDBNull(23) Then
                    LastUpdatedUser = lReader.GetString(23)
                End If
                If Not lReader.IsDBNull(24) Then
                    ' CChar keeps only the first character of the returned string.
                    DepreciationType = CChar(lReader.GetString(24))
                End If
                If Not lReader.IsDBNull(25) Then
                    DepreciationRate = lReader.GetDecimal(25)
                End If
                If Not lReader.IsDBNull(26) Then
                    Quantity = lReader.GetInt32(26)
                End If
                If Not lReader.IsDBNull(27) Then
                    Condition = lReader.GetString(27)
                End If
            End While

            ' The reader is closed before the appointment lookup and the folder step, which work
            ' from the ID loaded above rather than from the result set.
            lReader.Close()

            Dim lAppointment As New Appointment With {.Custom_LinkedID = ID,
                .Custom_AppointmentType = "Equipment",
                .Custom_SubType = Nothing
                }

            lAppointment.Read(InsightSettings.gConn)

            ' A UniqueID of 0 is taken to mean no matching appointment, so ActiveAppointment is
            ' cleared rather than left holding an empty object.
            If lAppointment.UniqueID = 0 Then
                ActiveAppointment = Nothing
            Else
                ActiveAppointment = lAppointment
            End If

            ' This runs inside the Try, so a failure creating the folder surfaces as an exception
            ' from Read after the fields have already been loaded.
            CreateDirectory(pInsightPathCurrent)


        Catch ex As Exception

            ' Throw without an argument rethrows with the original stack trace, and Finally still
            ' closes the connection.
            Throw

        Finally

            lConnection.Close()
            lConnection.Dispose() : lConnection = Nothing
            lCommand.Dispose() : lCommand = Nothing

        End Try

    End Sub

    Public Sub AddUpdate(ByVal pUserID As String, ByVal pInsightPathCurrent As String)

        Dim lConnection As New SqlConnection(InsightSettings.gConn)
        Dim lCommand As SqlCommand = lConnection.CreateCommand
        lCommand.CommandType = CommandType.StoredProcedure
        lCommand.CommandText = "uspUpdateEquipment"
        lCommand.Parameters.Add("@ID", SqlDbType.NVarChar, 20).Value = ID
        lCommand.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = Status
        lCommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = BranchID
        lCommand.Parameters.Add("@EquipmentType", SqlDbType.NVarChar, 25).Value = EquipmentType
        lCommand.Parameters.Add("@Make", SqlDbType.NVarChar, 50).Value = Make
        lCommand.Parameters.Add("@Model", SqlDbType.NVarChar, 50).Value = Model
        lCommand.Parameters.Add("@Description", SqlDbType.NVarChar, 250).Value = Description
        lCommand.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = Notes
        lCommand.Parameters.Add("@PurchaseType", SqlDbType.NVarChar, 20).Value = PurchaseType
        lCommand.Parameters.Add("@PurchasePrice", SqlDbType.Money).Value = PurchasePrice
        ' Each date parameter starts as DBNull and is replaced only when the field differs from
        ' Nothing, which for Date is the minimum date value. A date left at its Initialise default
        ' is therefore stored as NULL rather than as that minimum date.
        lCommand.Parameters.Add("@PurchaseDate", SqlDbType.DateTime).Value = DBNull.Value
        If PurchaseDate <> Nothing Then lCommand.Parameters(lCommand.Parameters.IndexOf("@PurchaseDate")).Value = PurchaseDate
        lCommand.Parameters.Add("@PurchaseNotes", SqlDbType.NVarChar, 2048).Value = PurchaseNotes
        lCommand.Parameters.Add("@SalePrice", SqlDbType.Money).Value = SalePrice
        lCommand.Parameters.Add("@SaleDate", SqlDbType.DateTime).Value = DBNull.Value
        If SaleDate <> Nothing Then lCommand.Parameters(lCommand.Parameters.IndexOf("@SaleDate")).Value = SaleDate
        lCommand.Parameters.Add("@SaleNotes", SqlDbType.NVarChar, 2048).Value = SaleNotes
        lCommand.Parameters.Add("@CurrentValue", SqlDbType.Money).Value = CurrentValue
        lCommand.Parameters.Add("@ValuationDate", SqlDbType.DateTime).Value = DBNull.Value
        If ValuationDate <> Nothing Then lCommand.Parameters(lCommand.Parameters.IndexOf("@ValuationDate")).Value = ValuationDate
        lCommand.Parameters.Add("@SerialNumber", SqlDbType.NVarChar, 50).Value = SerialNumber
        lCommand.Parameters.Add("@DateTested", SqlDbType.DateTime).Value = DBNull.Value
        If DateTested <> Nothing Then lCommand.Parameters(lCommand.Parameters.IndexOf("@DateTested")).Value = DateTested
        lCommand.Parameters.Add("@DateTestDue", SqlDbType.DateTime).Value = DBNull.Value
        If DateTestDue <> Nothing Then lCommand.Parameters(lCommand.Parameters.IndexOf("@DateTestDue")).Value = DateTestDue
        lCommand.Parameters.Add("@TestingNotes", SqlDbType.NVarChar, 2048).Value = TestingNotes
        lCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        lCommand.Parameters.Add("@DepreciationType", SqlDbType.Char, 1).Value = DepreciationType
        lCommand.Parameters.Add("@DepreciationRate", SqlDbType.Decimal).Value = DepreciationRate
        lCommand.Parameters.Add("@Quantity", SqlDbType.Int).Value = Quantity
        lCommand.Parameters.Add("@Condition", SqlDbType.NVarChar, 250).Value = Condition

        Try
            lConnection.Open()

            lCommand.ExecuteNonQuery()

            ' The folder is created only after the stored procedure succeeds. If ExecuteNonQuery
            ' throws, no folder is created and Dir is unchanged.
            CreateDirectory(pInsightPathCurrent)

        Catch ex As Exception
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose() : lConnection = Nothing
            lCommand.Dispose() : lCommand = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Builds pInsightPathCurrent &amp; "\Equipment " &amp; ID; for example, base Root and ID EQ42
    ''' give Root\Equipment EQ42. It creates the folder if missing and stores the full path in Dir.
    ''' A null or empty base path skips everything and leaves Dir as it was. ID must not be Nothing
    ''' here, since ID.ToString is called on it.
    ''' </summary>
    Private Sub CreateDirectory(ByVal pInsightPathCurrent As String)

        If Not String.IsNullOrEmpty(pInsightPathCurrent) Then
            Dim lEquipmentDir As String = pInsightPathCurrent & "\Equipment " & ID.ToString
            Dim lDirInfo As IO.DirectoryInfo = New IO.DirectoryInfo(lEquipmentDir)
            If Not lDirInfo.Exists Then lDirInfo.Create()
            Dir = lDirInfo.FullName
        End If

    End Sub

    ''' <summary>
    ''' Calls uspDeleteEquipment for the current ID and returns what ExecuteNonQuery reports:
    ''' normally the number of rows affected, or -1 if the procedure suppresses row counts.
    ''' </summary>
    Public Function Delete() As Integer

        Dim lReturn As Integer
        Try
            Dim lConnection As New SqlConnection(InsightSettings.gConn)
            lConnection.Open()
            Dim lCommand As SqlCommand = lConnection.CreateCommand

            lCommand.Parameters.Add("@ID", SqlDbType.NVarChar, 20).Value = ID

            lCommand.CommandText = "uspDeleteEquipment"
            lCommand.CommandType = CommandType.StoredProcedure

            ' A failure while executing is passed to ErrorHandler.UnhandledExceptionHandler rather
            ' than rethrown here, and lReturn keeps its default 0. The outer Catch rethrows only
            ' errors from opening the connection or building the command.
            Try
                lReturn = lCommand.ExecuteNonQuery()
            Catch ex As Exception
                ErrorHandler.UnhandledExceptionHandler(ex, "", InsightSettings.gDebug, True, InsightSettings.gUser.ID, InsightSettings.gAppName)
            Finally
                lConnection.Close()
                lConnection.Dispose() : lConnection = Nothing
                lCommand.Dispose() : lCommand = Nothing
            End Try

        Catch ex As Exception
            Throw
        End Try

        Return lReturn

    End Function

End Structure
