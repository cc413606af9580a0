' Reads and writes property tenancy data through SQL Server stored procedures, opening a fresh
' connection from the shared gConn connection string for each call and closing it in a Finally
' block. TenancyRequirements loads and saves one property's letting requirements, keyed by
' PropertyID. TenancyDetails loads, saves and deletes one tenancy, keyed by ID. It also links
' tenants to the tenancy and copies the property's room folders and files into a per-tenancy
' folder on disk. PropertyID and ID must be set before the calls that use them. The tenancy folder
' path is kept in Dir and is only set when GetDetails or AddUpdate is given a non-empty root path.
Imports System.Data.SqlClient
Imports System.IO

''' <summary>
''' Because this is a Structure, the methods change the fields of the variable they are called on.
''' Calling them on a copy, such as an element read from a List(Of TenancyRequirements) indexer,
''' loses the loaded values.
''' </summary>
Public Structure TenancyRequirements
    Public PropertyID As Integer
    Public FurnishedStatus As String
    Public Rent As Decimal
    Public RentRecurrenceInfo As String
    Public Deposit As Decimal
    Public DepositNotes As String
    Public PetsAllowed As Boolean
    Public PetsAllowedNotes As String
    Public BenefitsAllowed As Boolean
    Public SmokingAllowed As Boolean
    Public AvailableFrom As Date
    Public Notes As String
    Public PurchaseNotes As String
    Public LastUpdatedTime As Date
    Public LastUpdatedUser As String


    ''' <summary>
    ''' Clears every loaded field to its default before reading, so a property with no stored row
    ''' ends with empty strings, zero amounts, False flags and Nothing dates rather than stale
    ''' values. PropertyID must be set first.
    ''' </summary>
    Public Sub GetDetails()
        FurnishedStatus = ""
        Rent = 0
        RentRecurrenceInfo = ""
        Deposit = 0
        DepositNotes = ""
        PetsAllowed = False
        PetsAllowedNotes = ""
        BenefitsAllowed = False
        SmokingAllowed = False
        ' A Date set to Nothing is Date.MinValue. It serves as the "no date" marker, which
        ' AddUpdate turns back into a database NULL.
        AvailableFrom = Nothing
        Notes = ""
        LastUpdatedTime = Nothing
        LastUpdatedUser = ""

        ' Each call opens and disposes its own connection, so nothing is held open between calls.
        ' The Catch blocks only rethrow, and every error reaches the caller after the Finally
        ' cleanup.
        Dim lConn As New SqlConnection(gConn)
        Dim lCmd As SqlCommand = lConn.CreateCommand
        lCmd.CommandType = CommandType.StoredProcedure
        lCmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = PropertyID


        Try

            lConn.Open()

            'Get the tenancy requirements record.
            lCmd.CommandText = "uspReadTenancyRequirements"

            ' Column 0 is not read. Each row overwrites the fields, so if the procedure returns
            ' several rows the last one wins, and if it returns none the cleared defaults stay. A
            ' NULL column keeps its cleared default.
            Dim lReader As SqlDataReader = lCmd.ExecuteReader
            While lReader.Read
                If Not lReader.IsDBNull(1) Then FurnishedStatus = lReader.GetString(1)
                If Not lReader.IsDBNull(2) Then Rent = lReader.GetDecimal(2)
                If Not lReader.IsDBNull(3) Then RentRecurrenceInfo = lReader.GetString(3)
                If Not lReader.IsDBNull(4) Then Deposit = lReader.GetDecimal(4)
                If Not lReader.IsDBNull(5) Then DepositNotes = lReader.GetString(5)
                If Not lReader.IsDBNull(6) Then PetsAllowed = lReader.GetBoolean(6)
                If Not lReader.IsDBNull(7) Then PetsAllowedNotes = lReader.GetString(7)
                If Not lReader.IsDBNull(8) Then BenefitsAllowed = lReader.GetBoolean(8)
                If Not lReader.IsDBNull(9) Then SmokingAllowed = lReader.GetBoolean(9)
                If Not lReader.IsDBNull(10) Then AvailableFrom = lReader.GetDateTime(10)
                If Not lReader.IsDBNull(11) Then Notes = lReader.GetString(11)
                If Not lReader.IsDBNull(12) Then LastUpdatedTime = lReader.GetDateTime(12)
                If Not lReader.IsDBNull(13) Then LastUpdatedUser = lReader.GetString(13)
            End While
            lReader.Close()
        Catch ex As Exception
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCmd.Dispose()
            lCmd = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Sends the current field values to the update procedure under the given user ID. It returns
    ''' True only when the call succeeds; any database error is rethrown.
    ''' </summary>
    Public Function AddUpdate(PUserID As String) As Boolean
        Dim lConn As New SqlConnection(gConn)
        Dim lCmd As SqlCommand = lConn.CreateCommand
        lCmd.CommandType = CommandType.StoredProcedure
        lCmd.CommandText = "uspUpdateTenancyRequirements"
        lCmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = PropertyID
        ' SqlClient cuts string values longer than the declared size to that size. For example, a
        ' FurnishedStatus of 40 characters is sent as its first 30.
        lCmd.Parameters.Add("@FurnishedStatus", SqlDbType.NVarChar, 30).Value = FurnishedStatus
        lCmd.Parameters.Add("@Rent", SqlDbType.Money).Value = Rent
        lCmd.Parameters.Add("@RentRecurrenceInfo", SqlDbType.NVarChar, 1024).Value = RentRecurrenceInfo
        lCmd.Parameters.Add("@Deposit", SqlDbType.Money).Value = Deposit
        lCmd.Parameters.Add("@DepositNotes", SqlDbType.NVarChar, 2048).Value = DepositNotes
        lCmd.Parameters.Add("@PetsAllowed", SqlDbType.Bit).Value = PetsAllowed
        lCmd.Parameters.Add("@PetsAllowedNotes", SqlDbType.NVarChar, 2048).Value = PetsAllowedNotes
        lCmd.Parameters.Add("@BenefitsAllowed", SqlDbType.Bit).Value = BenefitsAllowed
        lCmd.Parameters.Add("@SmokingAllowed", SqlDbType.Bit).Value = SmokingAllowed
        ' A Nothing date is Date.MinValue, which is outside the range of SQL datetime (from year
        ' 1753), so it is sent as DBNull. An unset AvailableFrom is therefore stored as NULL, and
        ' GetDetails leaves it as Nothing when it reads it back.
        If AvailableFrom = Nothing Then
            lCmd.Parameters.Add("@AvailableFrom", SqlDbType.DateTime).Value = System.DBNull.Value
        Else
            lCmd.Parameters.Add("@AvailableFrom", SqlDbType.DateTime).Value = AvailableFrom
        End If
        lCmd.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = Notes
        lCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = PUserID
        Try
            lConn.Open()
            lCmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCmd.Dispose()
            lCmd = Nothing
        End Try

        Return True
    End Function


End Structure

''' <summary>
''' Holds one tenancy, read and written by ID, plus the tenant list, the inventory list and the
''' folder path that the loader methods fill on demand. The same copy caveat as for any Structure
''' applies: ID set by AddUpdate is only kept on the variable the call was made on.
''' </summary>
Public Structure TenancyDetails
    Public ID As Integer
    Public PropertyID As Integer
    Public Status As String
    Public TenancyType As String
    Public StartDate As Date
    Public EndDate As Date
    Public Rent As Decimal
    Public RentRecurrenceInfo As String
    Public TenancyRent As Decimal
    Public TenancyRentRecurrenceInfo As String
    Public DepositReceived As Decimal
    Public DepositReturned As Decimal
    Public DepositNotes As String
    Public DateDepositProtected As Date
    Public PaymentReference As String
    Public Notes As String
    Public LastUpdatedTime As Date
    Public LastPaymentRecordDate As Date
    Public LastUpdatedUser As String
    ''' <summary>
    ''' Full path of this tenancy's folder, set by CreateDirectory. DeleteDirectory depends on it,
    ''' so Delete removes files only if this instance was loaded or saved with a non-empty root
    ''' path.
    ''' </summary>
    Public Dir As String
    Public TenancyRooms As List(Of PropertyRoom)
    Public InventoryList As List(Of PropertyInventory)
    Public Tenants As List(Of BasicOrgDetails)


    ''' <summary>
    ''' Resets the record fields except ID, then reads the row for ID. When pInsightPathCurrent is
    ''' non-empty it also ensures that the tenancy folder exists and sets Dir.
    ''' </summary>
    Public Sub GetDetails(pInsightPathCurrent As String)
        PropertyID = 0
        Status = ""
        TenancyType = ""
        StartDate = Nothing
        EndDate = Nothing
        Rent = 0
        RentRecurrenceInfo = ""
        TenancyRent = 0
        TenancyRentRecurrenceInfo = ""
        DepositReceived = 0
        DepositReturned = 0
        DepositNotes = ""
        DateDepositProtected = Nothing
        PaymentReference = ""
        Notes = ""
        LastPaymentRecordDate = Nothing
        LastUpdatedTime = Nothing
        LastUpdatedUser = ""

        Dim lConn As New SqlConnection(gConn)
        Dim lCmd As SqlCommand = lConn.CreateCommand
        lCmd.CommandType = CommandType.StoredProcedure
        lCmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID


        Try

            lConn.Open()

            'Get the tenancy record.
            lCmd.CommandText = "uspReadTenancy"

            Dim lReader As SqlDataReader = lCmd.ExecuteReader
            ' Columns 0 and 4 are skipped. The deposit and tenancy rent values come from
            ' non-adjacent columns (9, 12, 18), so adding a column to the procedure means checking
            ' every index here.
            While lReader.Read
                If Not lReader.IsDBNull(1) Then PropertyID = lReader.GetInt32(1)
                If Not lReader.IsDBNull(2) Then Status = lReader.GetString(2)
                If Not lReader.IsDBNull(3) Then TenancyType = lReader.GetString(3)
                If Not lReader.IsDBNull(5) Then StartDate = lReader.GetDateTime(5)
                If Not lReader.IsDBNull(6) Then EndDate = lReader.GetDateTime(6)
                If Not lReader.IsDBNull(7) Then Rent = lReader.GetDecimal(7)
                If Not lReader.IsDBNull(8) Then RentRecurrenceInfo = lReader.GetString(8)
                If Not lReader.IsDBNull(9) Then DepositReceived = lReader.GetDecimal(9)
                If Not lReader.IsDBNull(10) Then DepositNotes = lReader.GetString(10)
                If Not lReader.IsDBNull(11) Then DateDepositProtected = lReader.GetDateTime(11)
                If Not lReader.IsDBNull(12) Then DepositReturned = lReader.GetDecimal(12)
                If Not lReader.IsDBNull(13) Then PaymentReference = lReader.GetString(13)
                If Not lReader.IsDBNull(14) Then Notes = lReader.GetString(14)
                If Not lReader.IsDBNull(15) Then LastPaymentRecordDate = lReader.GetDateTime(15)
                If Not lReader.IsDBNull(16) Then LastUpdatedTime = lReader.GetDateTime(16)
                If Not lReader.IsDBNull(17) Then LastUpdatedUser = lReader.GetString(17)
                If Not lReader.IsDBNull(18) Then TenancyRent = lReader.GetDecimal(18)
                If Not lReader.IsDBNull(19) Then TenancyRentRecurrenceInfo = lReader.GetString(19)
            End While
            lReader.Close()
            ' The folder is created after the read so that it uses the PropertyID just loaded.
            ' Example: root C:\Data, PropertyID 12 and ID 5 give C:\Data\Property 12\Tenancy 5. A
            ' failure here is rethrown like a database error.
            If Not String.IsNullOrEmpty(pInsightPathCurrent) Then CreateDirectory(pInsightPathCurrent)
        Catch ex As Exception
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCmd.Dispose()
            lCmd = Nothing
        End Try
    End Sub
    Public Function AddUpdate(PUserID As String, pInsightPathCurrent As String) As Boolean
        Dim lConn As New SqlConnection(gConn)
        Dim lCmd As SqlCommand = lConn.CreateCommand
        lCmd.CommandType = CommandType.StoredProcedure
        lCmd.CommandText = "uspUpdateTenancyDetails"
        lCmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        lCmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = PropertyID
        lCmd.Parameters.Add("@Status", SqlDbType.NVarChar, 30).Value = Status
        lCmd.Parameters.Add("@TenancyType", SqlDbType.NVarChar, 30).Value = TenancyType
        ' Each optional date left as Nothing (Date.MinValue) is sent as NULL, because SQL datetime
        ' cannot hold that value. GetDetails maps NULL back to Nothing, so unset dates keep their
        ' value over a save and reload.
        If StartDate = Nothing Then
            lCmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = System.DBNull.Value
        Else
            lCmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = StartDate
        End If
        If EndDate = Nothing Then
            lCmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = System.DBNull.Value
        Else
            lCmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = EndDate
        End If

        lCmd.Parameters.Add("@Rent", SqlDbType.Money).Value = Rent
        lCmd.Parameters.Add("@RentRecurrenceInfo", SqlDbType.NVarChar, 1024).Value = RentRecurrenceInfo
        lCmd.Parameters.Add("@DepositReceived", SqlDbType.Money).Value = DepositReceived
        lCmd.Parameters.Add("@DepositNotes", SqlDbType.NVarChar, 2048).Value = DepositNotes
        lCmd.Parameters.Add("@DepositReturned", SqlDbType.Money).Value = DepositReturned
        If DateDepositProtected = Nothing Then
            lCmd.Parameters.Add("@DateDepositProtected", SqlDbType.DateTime).Value = System.DBNull.Value
        Else
            lCmd.Parameters.Add("@DateDepositProtected", SqlDbType.DateTime).Value = DateDepositProtected
        End If

        lCmd.Parameters.Add("@PaymentReference", SqlDbType.NVarChar, 50).Value = PaymentReference
        lCmd.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = Notes
        If LastPaymentRecordDate = Nothing Then
            lCmd.Parameters.Add("@LastPaymentRecordDate", SqlDbType.DateTime).Value = System.DBNull.Value
        Else
            lCmd.Parameters.Add("@LastPaymentRecordDate", SqlDbType.DateTime).Value = LastPaymentRecordDate
        End If
        lCmd.Parameters.Add("@TenancyRent", SqlDbType.Money).Value = TenancyRent
        ' The parameter name is @TenancyRecurrenceInfo, not the field name. It has to match the
        ' stored procedure's parameter, not this field.
        lCmd.Parameters.Add("@TenancyRecurrenceInfo", SqlDbType.NVarChar, 1024).Value = TenancyRentRecurrenceInfo

        lCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = PUserID
        ' Output parameter through which the procedure reports the tenancy ID after the save.
        lCmd.Parameters.Add("@OutID", SqlDbType.Int).Direction = ParameterDirection.Output
        Dim lSaved As Boolean = False
        Try
            lConn.Open()
            lCmd.ExecuteNonQuery()
            ' CInt throws if @OutID comes back as DBNull. In that case lSaved is still False and
            ' the Catch resets ID to 0.
            ID = CInt(lCmd.Parameters("@OutID").Value)
            lSaved = True
            ' This runs after ID is replaced, so a new tenancy's folder is named from the ID the
            ' database reported, not from the ID sent in.
            If Not String.IsNullOrEmpty(pInsightPathCurrent) Then CreateDirectory(pInsightPathCurrent)
        Catch ex As Exception
            ' If the save itself failed, ID goes back to 0 before the rethrow, so the caller is
            ' never left holding an ID that may not have been saved.
            If Not lSaved Then ID = 0
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCmd.Dispose()
            lCmd = Nothing
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Deletes the tenancy record for ID and PropertyID, then removes its folder. The folder step
    ''' uses Dir, so it does nothing unless Dir was set earlier on this same instance.
    ''' </summary>
    Public Function Delete() As Boolean
        Dim lConn As New SqlConnection(gConn)
        Dim lCmd As SqlCommand = lConn.CreateCommand
        lCmd.CommandType = CommandType.StoredProcedure
        lCmd.CommandText = "uspDeleteTenancy"
        lCmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        lCmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = PropertyID
        Try
            lConn.Open()
            lCmd.ExecuteNonQuery()
            ' The folder is removed only after the database delete succeeds. If ExecuteNonQuery
            ' throws, the files stay.
            DeleteDirectory()
        Catch ex As Exception
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCmd.Dispose()
            lCmd = Nothing
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Links the tenant pTenantID to this tenancy by ID. The tenancy must have been saved first so
    ''' that ID holds the database's value.
    ''' </summary>
    Public Function AddUpdateTenancyTenants(PUserID As String, pTenantID As String) As Boolean
        Dim lConn As New SqlConnection(gConn)
        Dim lCmd As SqlCommand = lConn.CreateCommand
        lCmd.CommandType = CommandType.StoredProcedure
        lCmd.CommandText = "uspUpdateTenancyTenants"
        lCmd.Parameters.Add("@TenancyDetailsID", SqlDbType.Int).Value = ID
        lCmd.Parameters.Add("@TenantID", SqlDbType.NVarChar, 10).Value = pTenantID
        lCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = PUserID
        Try
            lConn.Open()
            lCmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCmd.Dispose()
            lCmd = Nothing
        End Try
        Return True

    End Function
    ''' <summary>
    ''' Removes the link between pTenantID and this tenancy. The tenancy record and the tenant
    ''' themselves are not touched here.
    ''' </summary>
    Public Function DeleteTenancyTenant(pTenantID As String) As Boolean
        Dim lConn As New SqlConnection(gConn)
        Dim lCmd As SqlCommand = lConn.CreateCommand
        lCmd.CommandType = CommandType.StoredProcedure
        lCmd.CommandText = "uspDeleteTenancyTenants"
        lCmd.Parameters.Add("@TenancyDetailsID", SqlDbType.Int).Value = ID
        lCmd.Parameters.Add("@TenantID", SqlDbType.NVarChar, 10).Value = pTenantID
        Try
            lConn.Open()
            lCmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCmd.Dispose()
            lCmd = Nothing
        End Try
        Return True

    End Function
    ''' <summary>
    ''' Replaces Tenants with a new list on every call, so it never keeps entries from an earlier
    ''' load. If the tenancy has no tenants, the list is empty rather than Nothing.
    ''' </summary>
    Public Sub GetTenancyTenants()
        Tenants = New List(Of BasicOrgDetails)
        Dim lConn As New SqlConnection(gConn)
        Dim lCmd As SqlCommand = lConn.CreateCommand
        lCmd.CommandType = CommandType.StoredProcedure
        lCmd.Parameters.Add("@TenancyID", SqlDbType.Int).Value = ID
        Try
            lConn.Open()
            lCmd.CommandText = "uspGetTenancyTenants"
            Dim lReader As SqlDataReader = lCmd.ExecuteReader()
            While lReader.Read()
                Dim lTenant As New BasicOrgDetails
                If Not lReader.IsDBNull(0) Then lTenant.ID = lReader.GetString(0)
                If Not lReader.IsDBNull(1) Then lTenant.Status = lReader.GetString(1)
                If Not lReader.IsDBNull(2) Then lTenant.Name = lReader.GetString(2)
                Tenants.Add(lTenant)
            End While
            lReader.Close()
        Catch ex As Exception
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCmd.Dispose()
            lCmd = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Runs the database copy of room images for PropertyID and ID, then mirrors each Room folder
    ''' and its files under the tenancy folder, overwriting files that already exist. Errors from
    ''' the file copying are caught and ignored; only database errors are rethrown.
    ''' </summary>
    Public Function CopyBaseRoomImagesToTenancy(pUserID As String, pInsightPathCurrent As String) As Boolean
        Dim lConn As New SqlConnection(gConn)
        Dim lCmd As SqlCommand = lConn.CreateCommand
        lCmd.CommandType = CommandType.StoredProcedure
        lCmd.CommandText = "uspCopyBaseRoomImagesToTenancy"
        lCmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = PropertyID
        lCmd.Parameters.Add("@TenancyID", SqlDbType.Int).Value = ID
        lCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        Try
            lConn.Open()
            lCmd.ExecuteNonQuery()
            Try
                ' Example: with a root of C:\Data, PropertyID 12 and ID 5, the folder
                ' C:\Data\Property 12\Room 1 is created as C:\Data\Property 12\Tenancy 5\Room 1.
                Dim lPropDir As String = gInsightPathCurrent & "\Property " & PropertyID.ToString
                Dim lTenDir As String = gInsightPathCurrent & "\Property " & PropertyID.ToString & "\Tenancy " & ID.ToString
                Dim lDirs As String() = System.IO.Directory.GetDirectories(lPropDir, "Room*", System.IO.SearchOption.TopDirectoryOnly)
                For Each lDir As String In lDirs
                    If lDir.Contains("Room") Then
                        System.IO.Directory.CreateDirectory(lDir.Replace(lPropDir, lTenDir))
                    End If
                Next
                ' AllDirectories also lists the files already under the property's Tenancy
                ' folders. The StartsWith test, which ignores case, keeps those files from being
                ' copied again into the new tenancy. GetFiles returns its full list before copying
                ' starts, so files copied in this loop are not revisited.
                Dim lFiles As String() = System.IO.Directory.GetFiles(lPropDir, "*.*", System.IO.SearchOption.AllDirectories)
                For Each lFile As String In lFiles
                    If lFile.Contains("Room") AndAlso Not lFile.StartsWith(lPropDir & "\Tenancy ", StringComparison.OrdinalIgnoreCase) Then
                        System.IO.File.Copy(lFile, lFile.Replace(lPropDir, lTenDir), True)
                    End If
                Next
            Catch lex As Exception

            End Try

        Catch ex As Exception
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lCmd.Dispose()
            lCmd = Nothing
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Builds root\Property {PropertyID}\Tenancy {ID}, creates it with any missing parent folders,
    ''' and stores its full path in Dir. An empty root leaves Dir unchanged.
    ''' </summary>
    Private Sub CreateDirectory(pInsightPathCurrent As String)
        If Not String.IsNullOrEmpty(pInsightPathCurrent) Then
            Dim lDir As String = pInsightPathCurrent & "\Property " & PropertyID.ToString & "\Tenancy " & ID.ToString()
            Dim lDirInfo As New System.IO.DirectoryInfo(lDir)
            If Not lDirInfo.Exists Then
                lDirInfo.Create()
            End If
            Dir = lDirInfo.FullName
        End If
    End Sub

    Private Sub DeleteDirectory()
        'Delete any photos etc associated with the current tenancy.
        Try
            ' In Visual Basic, comparing a String with = Nothing is also true for an empty string,
            ' so both an unset Dir and an empty Dir skip the delete.
            If Dir = Nothing Then Exit Sub
            Try
                Dim lDirInfo As New DirectoryInfo(Dir)
                If lDirInfo.Exists Then
                    Try
                        ' Delete with the recursive flag removes the folder and its contents. Any
                        ' failure is ignored and the database delete already done is not undone.
                        lDirInfo.Delete(True)
                    Catch
                    End Try
                End If
            Catch ex As Exception
                Throw
            End Try
        Catch ex As Exception
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Replaces InventoryList with whatever the shared helper returns for this tenancy's PropertyID
    ''' and ID.
    ''' </summary>
    Public Sub GetInventoryList()
        InventoryList = CommonFormsubs.GetPropertyInventoryList("T", PropertyID, ID, 0)
    End Sub

    ''' <summary>
    ''' Reads none of the structure's fields, so it gives the same result on any instance.
    ''' pActiveOnly and pTenancies are passed to the procedure as bit flags.
    ''' </summary>
    Public Function GetTenancyList(pBranchID As Integer, pActiveOnly As Boolean, pTenancies As Boolean) As DataTable
        'Returns a datatable containing the tenancies for the given branch.
        Dim lTable As New DataTable
        Dim lConn As New SqlConnection(gConn)
        Dim lCmd As SqlCommand = lConn.CreateCommand
        lCmd.CommandText = "UspGetTenancyList"
        lCmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        lCmd.Parameters.Add("@ActiveOnly", SqlDbType.Bit).Value = pActiveOnly
        lCmd.Parameters.Add("@Tenancies", SqlDbType.Bit).Value = pTenancies
        lCmd.CommandType = CommandType.StoredProcedure
        Dim lAdp As New SqlDataAdapter(lCmd)
        Try
            lConn.Open()
            ' The table gets its columns from the procedure's result set. If no rows match, the
            ' caller receives an empty table, not Nothing.
            lAdp.Fill(lTable)
        Catch ex As Exception
            Throw
        Finally
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lAdp.Dispose()
            lAdp = Nothing
            lCmd.Dispose()
            lCmd = Nothing
        End Try
        Return lTable
    End Function


End Structure
