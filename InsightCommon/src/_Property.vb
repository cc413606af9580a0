' Holds one property record as a value-type structure whose public fields are read from and
' written to the database, mostly through stored procedures, with most methods opening their own
' connection from gConn and closing it in a Finally block. ID is the key the record methods use:
' GetDetails fills the scalar fields, the Get... methods fill the child lists, and AddUpdate
' writes the fields back and adopts the ID the procedure returns. AddUpdate and Delete keep the
' shared gProperties list in step with the database. GetDetails, AddUpdate and Copy also create a
' per-property folder under a base path the caller passes in. TryLock and UnLock set and clear the
' LockUser column that marks a record as being edited.
Imports NorteVo

''' <summary>
''' Being a Structure, an instance is copied on assignment, so methods that change fields
''' (GetDetails, AddUpdate, TryLock) only affect the variable they are called on, while the List
''' fields of any copies still point to the same lists.
''' </summary>
Public Structure _Property
  Public ID As Integer
  Public ParentID As Integer
  Public Status As String
  Public BranchID As Integer
  Public BuildingType As String
  Public NickName As String
  Public Description As String
  Public MarketingDescription As String
  Public Size As String
  Public AddressLine1 As String
  Public AddressLine2 As String
  Public AddressLine3 As String
  Public AddressLine4 As String
  Public AddressLine5 As String
  Public Postcode As String
  Public Latitude As Decimal
  Public Longtitude As Decimal
  Public Notes As String
  Public AccessInformation As String
  Public YearBuilt As Integer
  Public Garages As Integer
  Public ParkingSpaces As Integer
  Public SmokeAlarms As Integer
  Public HouseAlarm As Boolean
  Public LandlordID As String
  Public CurrentValue As Decimal
  Public ValuationDate As Date
  Public ValuationNotes As String
  Public PurchaseType As String
  Public PurchasePrice As Decimal
  Public PurchaseDate As Date
  Public PurchaseNotes As String
  Public SalePrice As Decimal
  Public SaleDate As Date
  Public SaleNotes As String
  Public LeaseStart As Date
  Public LeaseEnd As Date
  Public LeaseNotes As String
  Public LastUpdatedTime As Date
  Public LastUpdatedUser As String
  ''' <summary>
  ''' Single character sent as NChar(1); GetDetails resets it to a space before reading.
  ''' </summary>
  Public TemplateType As Char
  Public LockUser As String
  ''' <summary>
  ''' Full folder path, set only by CreateDirectory when a non-empty base path is given.
  ''' </summary>
  Public Dir As String
  Public LinkedPropertyCount As Integer
  Public LinkedProperties As List(Of PropertyInfo)
  Public Tenancies As List(Of TenancyInfo)
  Public Images As List(Of PropertyImage)
  Public Rooms As List(Of PropertyRoom)
  Public InventoryList As List(Of PropertyInventory)
  ''' <summary>
  ''' GetDetails does not load this field, but AddUpdate copies whatever it holds into the
  ''' gProperties entry.
  ''' </summary>
  Public ParentNickName As String

  ''' <summary>
  ''' Loads every scalar field for the current ID; ID itself and the list fields are not touched, so
  ''' set ID before calling.
  ''' </summary>
  Public Sub GetDetails(ByVal pInsightPathCurrent As String)
    ' Reset first so a column that comes back NULL, or a missing row, leaves a default rather than
    ' a value from a previously loaded property.
    ParentID = 0
    Status = ""
    BranchID = 0
    BuildingType = ""
    NickName = ""
    Description = ""
    MarketingDescription = ""
    Size = ""
    AddressLine1 = ""
    AddressLine2 = ""
    AddressLine3 = ""
    AddressLine4 = ""
    AddressLine5 = ""
    Postcode = ""
    Latitude = 0
    Longtitude = 0
    Notes = ""
    AccessInformation = ""
    YearBuilt = 0
    Garages = 0
    ParkingSpaces = 0
    SmokeAlarms = 0
    HouseAlarm = False
    LandlordID = ""
    CurrentValue = 0
    ValuationDate = Nothing
    ValuationNotes = ""
    PurchaseType = ""
    PurchasePrice = 0
    PurchaseDate = Nothing
    PurchaseNotes = ""
    SalePrice = 0
    SaleDate = Nothing
    SaleNotes = ""
    LeaseStart = Nothing
    LeaseEnd = Nothing
    LeaseNotes = ""
    LastUpdatedTime = Nothing
    LastUpdatedUser = ""
    TemplateType = " "
    Dir = ""
    LockUser = ""

    Dim lConn As New SqlClient.SqlConnection(gConn)
    Dim lCmd As SqlClient.SqlCommand = lConn.CreateCommand
    lCmd.CommandType = CommandType.StoredProcedure
    lCmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID

    Try
      lConn.Open()
      lCmd.CommandText = "uspReadProperty"
      Dim lDR As SqlClient.SqlDataReader = lCmd.ExecuteReader
      ' Columns are read by ordinal, so their order must match the result of uspReadProperty; if
      ' several rows come back, each non-null column of the last row wins, and no rows leaves
      ' every field at its default.
      Do While lDR.Read
        If Not lDR.IsDBNull(0) Then Status = lDR.GetString(0)
        If Not lDR.IsDBNull(1) Then BranchID = lDR.GetInt32(1)
        If Not lDR.IsDBNull(2) Then BuildingType = lDR.GetString(2)
        If Not lDR.IsDBNull(3) Then NickName = lDR.GetString(3)
        If Not lDR.IsDBNull(4) Then Description = lDR.GetString(4)
        If Not lDR.IsDBNull(5) Then MarketingDescription = lDR.GetString(5)
        If Not lDR.IsDBNull(6) Then Size = lDR.GetString(6)
        If Not lDR.IsDBNull(7) Then AddressLine1 = lDR.GetString(7)
        If Not lDR.IsDBNull(8) Then AddressLine2 = lDR.GetString(8)
        If Not lDR.IsDBNull(9) Then AddressLine3 = lDR.GetString(9)
        If Not lDR.IsDBNull(10) Then AddressLine4 = lDR.GetString(10)
        If Not lDR.IsDBNull(11) Then AddressLine5 = lDR.GetString(11)
        If Not lDR.IsDBNull(12) Then Postcode = lDR.GetString(12)
        If Not lDR.IsDBNull(13) Then Latitude = lDR.GetDecimal(13)
        If Not lDR.IsDBNull(14) Then Longtitude = lDR.GetDecimal(14)
        If Not lDR.IsDBNull(15) Then Notes = lDR.GetString(15)
        If Not lDR.IsDBNull(16) Then AccessInformation = lDR.GetString(16)
        If Not lDR.IsDBNull(17) Then YearBuilt = lDR.GetInt32(17)
        ' These columns are read as Int16 (smallint) and widen into Integer fields; AddUpdate
        ' sends them back as SmallInt.
        If Not lDR.IsDBNull(18) Then Garages = lDR.GetInt16(18)
        If Not lDR.IsDBNull(19) Then ParkingSpaces = lDR.GetInt16(19)
        If Not lDR.IsDBNull(20) Then SmokeAlarms = lDR.GetInt16(20)
        If Not lDR.IsDBNull(21) Then HouseAlarm = lDR.GetBoolean(21)
        If Not lDR.IsDBNull(22) Then LandlordID = lDR.GetString(22)
        If Not lDR.IsDBNull(23) Then CurrentValue = lDR.GetDecimal(23)
        If Not lDR.IsDBNull(24) Then ValuationDate = lDR.GetDateTime(24)
        If Not lDR.IsDBNull(25) Then ValuationNotes = lDR.GetString(25)
        If Not lDR.IsDBNull(26) Then PurchaseType = lDR.GetString(26)
        If Not lDR.IsDBNull(27) Then PurchasePrice = lDR.GetDecimal(27)
        If Not lDR.IsDBNull(28) Then PurchaseDate = lDR.GetDateTime(28)
        If Not lDR.IsDBNull(29) Then PurchaseNotes = lDR.GetString(29)
        If Not lDR.IsDBNull(30) Then SalePrice = lDR.GetDecimal(30)
        If Not lDR.IsDBNull(31) Then SaleDate = lDR.GetDateTime(31)
        If Not lDR.IsDBNull(32) Then SaleNotes = lDR.GetString(32)
        If Not lDR.IsDBNull(33) Then LeaseStart = lDR.GetDateTime(33)
        If Not lDR.IsDBNull(34) Then LeaseEnd = lDR.GetDateTime(34)
        If Not lDR.IsDBNull(35) Then LeaseNotes = lDR.GetString(35)
        ' CChar keeps only the first character of the returned string.
        If Not lDR.IsDBNull(36) Then TemplateType = CChar(lDR.GetString(36))
        If Not lDR.IsDBNull(37) Then LastUpdatedTime = lDR.GetDateTime(37)
        If Not lDR.IsDBNull(38) Then LastUpdatedUser = lDR.GetString(38)
        If Not lDR.IsDBNull(39) Then ParentID = lDR.GetInt32(39)
      Loop
      lDR.Close()
      ' Without a base path no folder is made and Dir stays empty from the reset above.
      If Not String.IsNullOrEmpty(pInsightPathCurrent) Then
        CreateDirectory(pInsightPathCurrent)
      End If
    Catch ex As Exception
      ' Throw rethrows with the original stack trace; the Finally block still closes the
      ' connection.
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
  ''' Replaces any earlier list, so a property with no tenancies ends up with an empty list rather
  ''' than Nothing.
  ''' </summary>
  Public Sub GetPropertyTenancies()
    Tenancies = New List(Of TenancyInfo)
    Dim lTenancy As TenancyInfo
    Dim lConn As New SqlClient.SqlConnection(gConn)
    Dim lCmd As SqlClient.SqlCommand = lConn.CreateCommand
    lCmd.CommandType = CommandType.StoredProcedure
    lCmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = ID

    Try
      lConn.Open()
      lCmd.CommandText = "uspGetPropertyTenancies"
      Dim lDR As SqlClient.SqlDataReader = lCmd.ExecuteReader
      Do While lDR.Read
        ' A fresh instance for each row, so a NULL column keeps its default instead of the
        ' previous row's value.
        lTenancy = New TenancyInfo
        If Not lDR.IsDBNull(0) Then lTenancy.ID = lDR.GetInt32(0)
        If Not lDR.IsDBNull(1) Then lTenancy.Status = lDR.GetString(1)
        If Not lDR.IsDBNull(2) Then lTenancy.TenancyType = lDR.GetString(2)
        If Not lDR.IsDBNull(3) Then lTenancy.TenantNames = lDR.GetString(3)
        If Not lDR.IsDBNull(4) Then lTenancy.StartDate = lDR.GetDateTime(4)
        If Not lDR.IsDBNull(5) Then lTenancy.EndDate = lDR.GetDateTime(5)
        Tenancies.Add(lTenancy)
      Loop
      lDR.Close()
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
  ''' Saves all fields through uspUpdateProperty, then adopts the ID it returns, creates the folder
  ''' and refreshes the cached entry in gProperties.
  ''' </summary>
  Public Function AddUpdate(PUserID As String, pInsightPathCurrent As String) As Boolean

    Dim lConn As New SqlClient.SqlConnection(gConn)
    Dim lCmd As SqlClient.SqlCommand = lConn.CreateCommand
    lCmd.CommandType = CommandType.StoredProcedure
    lCmd.CommandText = "uspUpdateProperty"

    lCmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID
    ' A ParentID of 0 means no parent and is stored as NULL.
    If ParentID = 0 Then
      lCmd.Parameters.Add("@ParentID", SqlDbType.Int).Value = DBNull.Value
    Else
      lCmd.Parameters.Add("@ParentID", SqlDbType.Int).Value = ParentID
    End If
    lCmd.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = Status
    lCmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = BranchID
    lCmd.Parameters.Add("@BuildingType", SqlDbType.NVarChar, 25).Value = BuildingType
    lCmd.Parameters.Add("@NickName", SqlDbType.NVarChar, 250).Value = NickName
    lCmd.Parameters.Add("@Description", SqlDbType.NVarChar, 2048).Value = Description
    lCmd.Parameters.Add("@MarketingDescription", SqlDbType.NVarChar, 2048).Value = MarketingDescription
    lCmd.Parameters.Add("@Size", SqlDbType.NVarChar, 250).Value = Size
    lCmd.Parameters.Add("@AddressLine1", SqlDbType.NVarChar, 30).Value = AddressLine1
    lCmd.Parameters.Add("@AddressLine2", SqlDbType.NVarChar, 30).Value = AddressLine2
    lCmd.Parameters.Add("@AddressLine3", SqlDbType.NVarChar, 30).Value = AddressLine3
    lCmd.Parameters.Add("@AddressLine4", SqlDbType.NVarChar, 30).Value = AddressLine4
    lCmd.Parameters.Add("@AddressLine5", SqlDbType.NVarChar, 30).Value = AddressLine5
    lCmd.Parameters.Add("@Postcode", SqlDbType.NVarChar, 8).Value = Postcode
    ' Sent as decimal(9,6): six places after the point and up to three before, e.g. 51.507351
    ' fits, so values must lie within ±999.999999.
    Dim LatPara As SqlClient.SqlParameter = lCmd.Parameters.Add("@Latitude", SqlDbType.Decimal)
    LatPara.Direction = ParameterDirection.Input
    LatPara.Precision = 9
    LatPara.Scale = 6
    LatPara.Value = Latitude
    Dim LongPara As SqlClient.SqlParameter = lCmd.Parameters.Add("@Longtitude", SqlDbType.Decimal)
    LongPara.Direction = ParameterDirection.Input
    LongPara.Precision = 9
    LongPara.Scale = 6
    LongPara.Value = Longtitude
    lCmd.Parameters.Add("@AccessInformation", SqlDbType.NVarChar, 2048).Value = AccessInformation
    lCmd.Parameters.Add("@YearBuilt", SqlDbType.Int).Value = YearBuilt
    lCmd.Parameters.Add("@Garages", SqlDbType.SmallInt).Value = Garages
    lCmd.Parameters.Add("@ParkingSpaces", SqlDbType.SmallInt).Value = ParkingSpaces
    lCmd.Parameters.Add("@SmokeAlarms", SqlDbType.SmallInt).Value = SmokeAlarms
    lCmd.Parameters.Add("@HouseAlarm", SqlDbType.Bit).Value = HouseAlarm
    lCmd.Parameters.Add("@LandlordID", SqlDbType.NVarChar, 10).Value = System.DBNull.Value
    ' In VB a string compared with Nothing is treated as "", so both Nothing and an empty
    ' LandlordID are sent as NULL.
    If LandlordID <> Nothing Then
      lCmd.Parameters(lCmd.Parameters.IndexOf("@LandlordID")).Value = LandlordID
    End If
    lCmd.Parameters.Add("@CurrentValue", SqlDbType.Money).Value = CurrentValue
    lCmd.Parameters.Add("@ValuationDate", SqlDbType.DateTime).Value = System.DBNull.Value
    ' A Date set to Nothing equals DateTime.MinValue, so unset dates go as NULL; GetDetails leaves
    ' NULL columns at Nothing, so they round-trip as NULL.
    If ValuationDate <> Nothing Then
      lCmd.Parameters(lCmd.Parameters.IndexOf("@ValuationDate")).Value = ValuationDate
    End If
    lCmd.Parameters.Add("@ValuationNotes", SqlDbType.NVarChar, 2048).Value = ValuationNotes
    lCmd.Parameters.Add("@PurchaseType", SqlDbType.NVarChar, 20).Value = PurchaseType
    lCmd.Parameters.Add("@PurchasePrice", SqlDbType.Money).Value = PurchasePrice
    lCmd.Parameters.Add("@PurchaseDate", SqlDbType.DateTime).Value = System.DBNull.Value
    If PurchaseDate <> Nothing Then
      lCmd.Parameters(lCmd.Parameters.IndexOf("@PurchaseDate")).Value = PurchaseDate
    End If
    lCmd.Parameters.Add("@PurchaseNotes", SqlDbType.NVarChar, 2048).Value = PurchaseNotes
    lCmd.Parameters.Add("@SalePrice", SqlDbType.Money).Value = SalePrice
    lCmd.Parameters.Add("@SaleDate", SqlDbType.DateTime).Value = System.DBNull.Value
    If SaleDate <> Nothing Then
      lCmd.Parameters(lCmd.Parameters.IndexOf("@SaleDate")).Value = SaleDate
    End If
    lCmd.Parameters.Add("@SaleNotes", SqlDbType.NVarChar, 2048).Value = SaleNotes
    lCmd.Parameters.Add("@LeaseStart", SqlDbType.DateTime).Value = System.DBNull.Value
    If LeaseStart <> Nothing Then
      lCmd.Parameters(lCmd.Parameters.IndexOf("@LeaseStart")).Value = LeaseStart
    End If
    lCmd.Parameters.Add("@LeaseEnd", SqlDbType.DateTime).Value = System.DBNull.Value
    If LeaseEnd <> Nothing Then
      lCmd.Parameters(lCmd.Parameters.IndexOf("@LeaseEnd")).Value = LeaseEnd
    End If
    lCmd.Parameters.Add("@LeaseNotes", SqlDbType.NVarChar, 2048).Value = LeaseNotes
    lCmd.Parameters.Add("@TemplateType", SqlDbType.NChar, 1).Value = TemplateType
    lCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = PUserID
    lCmd.Parameters.Add("@OutID", SqlDbType.Int).Direction = ParameterDirection.Output
    Try
      lConn.Open()
      lCmd.ExecuteNonQuery()
      ' ID is overwritten with the procedure's output, so a structure used to add a record carries
      ' the stored key from here on.
      ID = CInt(lCmd.Parameters("@OutID").Value)

      ' Called after ID is updated so the folder is named after the stored key; CreateDirectory
      ' itself skips an empty path.
      CreateDirectory(pInsightPathCurrent)

      'updte gProperties
      Dim lProp As New PropertyInfo
      ' Only the summary fields held in gProperties are copied; the remaining fields stay only in
      ' this structure.
      lProp.PropertyID = ID
      lProp.ParentID = ParentID
      lProp.ParentNickName = ParentNickName
      lProp.Status = Status
      lProp.BranchID = BranchID
      lProp.NickName = NickName
      lProp.BuildingType = BuildingType
      lProp.AddressLine1 = AddressLine1
      lProp.AddressLine2 = AddressLine2
      lProp.AddressLine3 = AddressLine3
      lProp.AddressLine4 = AddressLine4
      lProp.AddressLine5 = AddressLine5
      lProp.PostCode = Postcode
      Dim PropIndex As Integer = -1
      ' The lambda uses lProp.PropertyID instead of ID because a lambda inside a Structure cannot
      ' refer to Me or its instance members. Example: FindIndex returns -1 for a new ID, so the
      ' entry is appended; otherwise the existing entry is replaced.
      PropIndex = gProperties.FindIndex(Function(l) l.PropertyID = lProp.PropertyID)
      If PropIndex = -1 Then
        gProperties.Add(lProp)
      Else
        gProperties(PropIndex) = lProp
      End If

    Catch ex As Exception
      Throw
    Finally
      lConn.Close()
      lConn.Dispose()
      lConn = Nothing
      lCmd.Dispose()
      lCmd = Nothing
    End Try
    ' True is returned only after the save; any failure is rethrown instead of giving False.
    Return True

  End Function
  ''' <summary>
  ''' Builds the folder as base plus "\Property " plus ID, e.g. "C:\Data" and ID 42 give
  ''' "C:\Data\Property 42", creates it if absent and stores its full path in Dir.
  ''' </summary>
  Private Sub CreateDirectory(ByVal pInsightPathCurrent As String)
    If Not String.IsNullOrEmpty(pInsightPathCurrent) Then
      Dim lPropertyPath As String = pInsightPathCurrent + "\Property " + ID.ToString
      ' CHECK THAT THE PROPERTY DIRECTORY EXISTS IF NOT THEN CREATE IT
      Dim lDir As New System.IO.DirectoryInfo(lPropertyPath)
      If Not lDir.Exists Then
        lDir.Create()
      End If
      Me.Dir = lDir.FullName
    End If
  End Sub

  Public Function Copy(pUserID As String, pInsightPathCurrent As String, pSameLandlord As Boolean, pSameTenant As Boolean) As Integer

    Dim lConn As New SqlClient.SqlConnection(gConn)
    lConn.Open()
    Dim lCmd As SqlClient.SqlCommand = lConn.CreateCommand
    lCmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = ID
    lCmd.Parameters.Add("@UserID", SqlDbType.VarChar, 50).Value = pUserID
    lCmd.Parameters.Add("@SameLandlord", SqlDbType.Bit).Value = pSameLandlord
    lCmd.Parameters.Add("@SameTenant", SqlDbType.Bit).Value = pSameTenant
    lCmd.Parameters.Add("@NextPropertyID", SqlDbType.Int).Direction = ParameterDirection.Output
    lCmd.CommandText = "uspCopyProperty"
    lCmd.CommandType = CommandType.StoredProcedure
    Try
      lCmd.ExecuteNonQuery()
      ' Assigning to the function name sets the value that the final Return passes back.
      Copy = CInt(lCmd.Parameters("@NextPropertyID").Value)
    Catch SQLex As SqlClient.SqlException
      Throw
    Catch ex As Exception
      Throw
    Finally
      lConn.Close()
      lConn.Dispose()
      lConn = Nothing
      lCmd.Dispose()
      lCmd = Nothing
    End Try
    ' Only a positive new ID gets a folder; any other result is returned as it stands.
    If Copy > 0 Then
      ' The assignment copies the structure, so changing ID and Dir on lNewProperty leaves this
      ' instance still describing the source property.
      Dim lNewProperty As _Property = Me
      lNewProperty.ID = Copy
      lNewProperty.CreateDirectory(pInsightPathCurrent)
    End If
    Return Copy
  End Function
  ''' <summary>
  ''' Returns False when uspDeleteProperty fails, after logging the error; in that case gProperties
  ''' is left unchanged.
  ''' </summary>
  Public Function Delete(ByVal pDeleteComments As String, pUserID As String) As Boolean
    Try
      Dim lConn As New SqlClient.SqlConnection(gConn)
      lConn.Open()
      Dim lCmd As SqlClient.SqlCommand = lConn.CreateCommand
      lCmd.Parameters.Add("@ID", SqlDbType.NVarChar, 20).Value = ID
      lCmd.Parameters.Add("@DeleteComments", SqlDbType.NVarChar, -1).Value = pDeleteComments
      lCmd.Parameters.Add("@UserID", SqlDbType.Char).Value = pUserID
      lCmd.CommandText = "uspDeleteProperty"
      lCmd.CommandType = CommandType.StoredProcedure
      Try
        lCmd.ExecuteNonQuery()
      Catch ex As Exception
        ' The failure is passed to the shared handler with the current user and application name.
        ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName)
        Return False
      Finally
        lConn.Close()
        lConn.Dispose()
        lConn = Nothing
        lCmd.Dispose()
        lCmd = Nothing
      End Try
      ' Remove the property from the global list
      Dim lID As Integer = ID
      ' Removes every cached entry with this ID; lID is a local copy because a lambda inside a
      ' Structure cannot read instance members.
      gProperties.RemoveAll(Function(l) l.PropertyID = lID)
    Catch ex As Exception
      ' Failures outside the inner block, such as opening the connection, are rethrown rather than
      ' turned into False.
      Throw
    End Try
    Return True
  End Function ' Delete()

  ''' <summary>
  ''' Returns -1 when no row has this ID, -9 when LockUser is already set (even to pUserID, since
  ''' the holder is not compared), otherwise the rows changed by the UPDATE, normally 1.
  ''' </summary>
  Public Function TryLock(pUserID As String) As Integer

    Dim lConn As New SqlClient.SqlConnection(gConn)
    Dim lCmd As SqlClient.SqlCommand = lConn.CreateCommand
    Dim lRecordNotFound As Boolean = True
    lCmd.CommandType = CommandType.Text
    lCmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = ID
    lCmd.Parameters.Add("@UserID", SqlDbType.VarChar).Value = pUserID
    Try
      lConn.Open()
      ' Cleared so the field shows only what the query finds; after a -9 result it holds the
      ' current lock holder.
      LockUser = Nothing
      lCmd.CommandText = "Select LockUser FROM dbo.[tblProperty] WHERE ID = @PropertyID"
      Dim lDR As SqlClient.SqlDataReader = lCmd.ExecuteReader
      Do While lDR.Read
        ' Any row read proves the record exists, even when its LockUser is NULL.
        lRecordNotFound = False
        If Not lDR.IsDBNull(0) Then LockUser = lDR.GetString(0)
      Loop
      lDR.Close()
      ' An empty-string LockUser counts as unlocked, because VB treats Nothing and "" as equal
      ' here.
      If lRecordNotFound Then
        Return -1
      ElseIf LockUser = Nothing Then
        'Need SET ARITHABORT ON to reserve a resource else a group of update statements in same commandtext will be executed in parallel
        Dim lCmd2 As New SqlClient.SqlCommand("Set ARITHABORT On", lConn)
        lCmd2.ExecuteNonQuery()
        lCmd.CommandText = "UPDATE dbo.[tblProperty] Set LockUser  =  @UserID WHERE ID = @PropertyID "
        ' The LockUser field is not set to pUserID on success; it stays Nothing.
        Return lCmd.ExecuteNonQuery
      Else
        Return -9
      End If
    Catch ex As Exception
      Throw
    Finally
      lConn.Close()
      lConn.Dispose()
      lConn = Nothing
      lCmd.Dispose()
      lConn = Nothing
      lCmd = Nothing
    End Try
  End Function
  ''' <summary>
  ''' Clears the lock whoever holds it and returns the rows changed, 0 when no row has this ID; the
  ''' LockUser field is not updated.
  ''' </summary>
  Public Function UnLock() As Integer

    Dim lConn As New SqlClient.SqlConnection(gConn)
    Dim lCmd As SqlClient.SqlCommand = lConn.CreateCommand
    lCmd.CommandType = CommandType.Text
    lCmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = ID
    Try
      lConn.Open()
      Dim lCmd2 As New SqlClient.SqlCommand("Set ARITHABORT On", lConn)
      lCmd2.ExecuteNonQuery()
      lCmd.CommandText = "UPDATE dbo.[tblProperty] Set LockUser =  NULL WHERE ID = @PropertyID"
      Return lCmd.ExecuteNonQuery
    Catch ex As Exception
      Throw
    Finally
      lConn.Close()
      lConn.Dispose()
      lConn = Nothing
      lCmd.Dispose()
      lCmd = Nothing
    End Try
  End Function
  ''' <summary>
  ''' Returns the first column of the last row with a non-null value, or "" when there are no rows
  ''' or all values are NULL.
  ''' </summary>
  Public Function GetPropertyNotes() As String
    GetPropertyNotes = ""
    Dim lConn As New SqlClient.SqlConnection(gConn)
    Dim lCmd As SqlClient.SqlCommand = lConn.CreateCommand
    lCmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID
    lCmd.CommandText = "uspGetPropertyNotes"
    lCmd.CommandType = CommandType.StoredProcedure
    Try
      lConn.Open()
      Dim lDR As SqlClient.SqlDataReader = lCmd.ExecuteReader
      Do While lDR.Read
        If Not lDR.IsDBNull(0) Then GetPropertyNotes = lDR.GetString(0)
      Loop
      lDR.Close()
    Catch ex As Exception
      Throw
    Finally
      lConn.Close()
      lConn.Dispose()
      lConn = Nothing
      lCmd.Dispose()
      lCmd = Nothing
    End Try
    Return GetPropertyNotes
  End Function

  Public Sub AppendPropertyNotes(pNewNote As String)

    Dim lConn As New SqlClient.SqlConnection(gConn)
    Dim lCmd As SqlClient.SqlCommand = lConn.CreateCommand
    lCmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = ID
    ' The new note is sent as NVarChar(1024); joining it to the existing notes is left to
    ' uspAppendPropertyNotes.
    lCmd.Parameters.Add("@NewNote", SqlDbType.NVarChar, 1024).Value = pNewNote
    lCmd.CommandText = "uspAppendPropertyNotes"
    lCmd.CommandType = CommandType.StoredProcedure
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
  End Sub
  Public Sub GetImages()
    ' Replaces Images with the list the shared helper builds for this ID.
    Images = CommonFormsubs.GetPropertyImages("P", ID, 0, 0, 0)
  End Sub
  Public Sub GetInventoryList()
    ' Replaces InventoryList with the list the shared helper builds for this ID.
    InventoryList = CommonFormsubs.GetPropertyInventoryList("P", ID, 0, 0)
  End Sub
  Public Sub GetPropertyRoomList()
    ' Starts a new list, so a property without rooms ends up with an empty list.
    Rooms = New List(Of PropertyRoom)
    Dim lConn As New SqlClient.SqlConnection(gConn)
    Dim lCmd As SqlClient.SqlCommand = lConn.CreateCommand
    lCmd.CommandType = CommandType.StoredProcedure
    lCmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = ID
    Try
      lConn.Open()
      lCmd.CommandText = "uspGetPropertyRoomList"
      Dim lDR As SqlClient.SqlDataReader = lCmd.ExecuteReader
      Do While lDR.Read
        Dim lRoom As New PropertyRoom
        ' PropertyID comes from this structure because the result set does not carry it.
        lRoom.PropertyID = ID
        If Not lDR.IsDBNull(0) Then lRoom.ID = lDR.GetInt32(0)
        If Not lDR.IsDBNull(1) Then lRoom.Sequence = lDR.GetInt32(1)
        If Not lDR.IsDBNull(2) Then lRoom.Title = lDR.GetString(2)
        Rooms.Add(lRoom)
      Loop
      lDR.Close()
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
  Public Function GetPropertiesCheckDataTable(pStoreProcedure As String, pBranchID As Integer) As DataTable
    GetPropertiesCheckDataTable = New DataTable
    Dim lConn As New SqlClient.SqlConnection(gConn)
    Dim lCmd As SqlClient.SqlCommand = lConn.CreateCommand
    lCmd.CommandText = pStoreProcedure
    lCmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
    lCmd.CommandType = CommandType.StoredProcedure
    Dim lAdapter As New SqlClient.SqlDataAdapter(lCmd)
    Try
      lConn.Open()
      ' Fill takes the columns and rows from the result; a procedure with no rows gives an empty
      ' table with the columns still defined.
      lAdapter.Fill(GetPropertiesCheckDataTable)
    Catch ex As Exception
      Throw
    Finally
      lConn.Close()
      lConn.Dispose()
      lConn = Nothing
      lAdapter.Dispose()
      lAdapter = Nothing
      lCmd.Dispose()
      lCmd = Nothing
    End Try
  End Function
End Structure
