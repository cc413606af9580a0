' Holds one customer service record as a value type and moves it to and from SQL Server through
' stored procedures, each call opening and closing its own connection from gConn. Read loads the
' fields for the current ID from a first result set and the linked third parties from a second
' one. AddUpdate saves the fields and takes the generated identity when ID is zero, then rewrites
' the third-party links by deleting them all and inserting each one in LinkedThirdParties. Set ID
' before calling Read, AddUpdate or Delete. Because this is a Structure, these methods change only
' the variable they are called on, not copies of it.
Imports System.Data.SqlClient
Imports NorteVo

Public Structure CustomerService
  Public ID As Integer
  Public Type As String
  Public SubType As String
  Public BranchID As Integer
  Public Priority As Integer
  Public Status As String
  ''' <summary>
  ''' A date left at CDate(Nothing), which is Date.MinValue, stands for no date: Read sets it for a
  ''' null column and AddUpdate sends it as a database null.
  ''' </summary>
  Public OpenDate As Date
  Public CloseDate As Date
  Public OrgID As String
  Public OrgContactID As String
  Public RaisedBy As String
  Public AllocatedTo As String
  Public OtherRef As String
  Public Subject As String
  Public Details As String
  Public ClosureDetails As String
  Public LastUpdatedTime As Date
  Public LastUpdatedUser As String
  Public OtherInfo As String
  ''' <summary>
  ''' Read fills this from the second result set and AddUpdate writes it back as link rows; when it
  ''' is Nothing, no links are inserted.
  ''' </summary>
  Public LinkedThirdParties As List(Of ThirdParty)
  Public Images As List(Of EntityImage)
  ''' <summary>
  ''' Returns the fields to their empty values: zero for numbers, Nothing for strings and the link
  ''' list, and Date.MinValue for dates. Images is not assigned here, so it keeps whatever it held.
  ''' </summary>
  Public Sub Initialise()
    ID = 0
    Type = Nothing
    SubType = Nothing
    BranchID = 0
    Priority = 0
    Status = Nothing
    OpenDate = CDate(Nothing)
    CloseDate = CDate(Nothing)
    OrgID = Nothing
    OrgContactID = Nothing
    RaisedBy = Nothing
    AllocatedTo = Nothing
    OtherRef = Nothing
    Subject = Nothing
    Details = Nothing
    ClosureDetails = Nothing
    LinkedThirdParties = Nothing
    LastUpdatedTime = CDate(Nothing)
    LastUpdatedUser = Nothing
    OtherInfo = Nothing
  End Sub

  Public Sub Read(pInsightPathCurrent As String, pInsightStaffPathCurrent As String)
    ' ---------------------------------------------------------------------------------
    ' This procedure retrieves a single customer service from the DB.
    ' ---------------------------------------------------------------------------------

    Dim lConn As New SqlConnection(gConn)
    Dim lCmd As SqlCommand = lConn.CreateCommand

    ' ID is the only input to the retrieval, so it must be set before Read is called; the integer
    ' is passed as text.
    lCmd.Parameters.Add("@ID", SqlDbType.NVarChar, 20).Value = ID
    lCmd.CommandText = "uspRetrieveCustomerService"
    lCmd.CommandType = CommandType.StoredProcedure
    Try
      lConn.Open()
      Dim lReader As SqlDataReader = lCmd.ExecuteReader
      ' Each row overwrites the fields, so if several rows come back the last one wins; with no
      ' rows, the fields keep their earlier values.
      While lReader.Read
        ' Unlike the other columns this has no else branch, so a null ID column leaves the
        ' requested ID in place.
        If Not lReader.IsDBNull(0) Then
          ID = lReader.GetInt32(0)
        End If
        If Not lReader.IsDBNull(1) Then
          Type = lReader.GetString(1)
        Else
          Type = Nothing
        End If
        If Not lReader.IsDBNull(2) Then
          SubType = lReader.GetString(2)
        Else
          SubType = Nothing
        End If
        If Not lReader.IsDBNull(3) Then
          Priority = lReader.GetInt32(3)
        Else
          Priority = 0
        End If
        If Not lReader.IsDBNull(4) Then
          Status = lReader.GetString(4)
        Else
          Status = Nothing
        End If
        If Not lReader.IsDBNull(5) Then
          OpenDate = lReader.GetDateTime(5)
        Else
          OpenDate = CDate(Nothing)
        End If
        If Not lReader.IsDBNull(6) Then
          CloseDate = lReader.GetDateTime(6)
        Else
          CloseDate = CDate(Nothing)
        End If
        If Not lReader.IsDBNull(7) Then
          OrgID = lReader.GetString(7)
        Else
          OrgID = Nothing
        End If
        If Not lReader.IsDBNull(8) Then
          OrgContactID = lReader.GetString(8)
        Else
          OrgContactID = Nothing
        End If
        If Not lReader.IsDBNull(9) Then
          RaisedBy = lReader.GetString(9)
        Else
          RaisedBy = Nothing
        End If
        If Not lReader.IsDBNull(10) Then
          AllocatedTo = lReader.GetString(10)
        Else
          AllocatedTo = Nothing
        End If
        If Not lReader.IsDBNull(11) Then
          OtherRef = lReader.GetString(11)
        Else
          OtherRef = Nothing
        End If
        If Not lReader.IsDBNull(12) Then
          Subject = lReader.GetString(12)
        Else
          Subject = Nothing
        End If
        If Not lReader.IsDBNull(13) Then
          Details = lReader.GetString(13)
        Else
          Details = Nothing
        End If
        If Not lReader.IsDBNull(14) Then
          ClosureDetails = lReader.GetString(14)
        Else
          ClosureDetails = Nothing
        End If
        ' Column 15 holds BranchID, out of step with the field order of the structure, so column
        ' positions follow the procedure's select list rather than this layout.
        If Not lReader.IsDBNull(15) Then
          BranchID = lReader.GetInt32(15)
        Else
          BranchID = 0
        End If
        If Not lReader.IsDBNull(16) Then
          LastUpdatedTime = lReader.GetDateTime(16)
        Else
          LastUpdatedTime = CDate(Nothing)
        End If
        If Not lReader.IsDBNull(17) Then
          LastUpdatedUser = lReader.GetString(17)
        Else
          LastUpdatedUser = Nothing
        End If
        If Not lReader.IsDBNull(18) Then
          OtherInfo = lReader.GetString(18)
        Else
          OtherInfo = Nothing
        End If
      End While

      ' Get the linked third party IDs (if any)
      lReader.NextResult()

      Dim lThirdParty As New ThirdParty
      Dim lThirdPartyList As New List(Of ThirdParty)

      ' Each non-null ID in the second result set is loaded through GetDetails with the two paths
      ' and then added, while null rows are skipped.
      While lReader.Read
        If Not lReader.IsDBNull(0) Then
          lThirdParty.ID = lReader.GetString(0)
          lThirdParty.GetDetails(pInsightPathCurrent, pInsightStaffPathCurrent)
          lThirdPartyList.Add(lThirdParty)
        End If
      End While

      ' Once reading succeeds the list is always replaced, so a record with no links ends with an
      ' empty list rather than Nothing.
      LinkedThirdParties = lThirdPartyList

      lReader.Close()

    Catch ex As Exception
      ' Rethrows with the original stack, while the Finally block still releases the connection
      ' and command.
      Throw
    Finally
      lConn.Close()
      lConn.Dispose()
      lConn = Nothing
      lCmd.Dispose()
      lCmd = Nothing
    End Try
  End Sub
  Public Sub AddUpdate(pUserID As String, pInsightPathCurrent As String)
    ' --------------------------------------------------------------------------------------------------------------------------
    ' This procedure updates a customer service in the database. If the ID is zero this indicates 
    ' that the Customer Service record is new, meaning that it does not have an identifier yet. In this case the insert return 
    ' parameter is populated allowing the generated identifier to be obtained at this point.
    ' --------------------------------------------------------------------------------------------------------------------------

    Dim lConn As New SqlConnection(gConn)
    Dim lCmd As SqlCommand = lConn.CreateCommand

    lCmd.CommandType = CommandType.StoredProcedure
    lCmd.CommandText = "uspUpdateCustomerService"

    lCmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID
    lCmd.Parameters.Add("@Type", SqlDbType.NVarChar, 20).Value = Type
    lCmd.Parameters.Add("@SubType", SqlDbType.NVarChar, 20).Value = SubType
    lCmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = BranchID
    lCmd.Parameters.Add("@Priority", SqlDbType.Int).Value = Priority
    lCmd.Parameters.Add("@Status", SqlDbType.NVarChar, 20).Value = Status
    lCmd.Parameters.Add("@OpenDate", SqlDbType.DateTime).Value = DBNull.Value
    ' A date still at Date.MinValue stays DBNull, matching how Read turns null dates into
    ' Date.MinValue.
    If Not OpenDate = CDate(Nothing) Then
      lCmd.Parameters(lCmd.Parameters.IndexOf("@OpenDate")).Value = OpenDate
    End If

    lCmd.Parameters.Add("@CloseDate", SqlDbType.DateTime).Value = DBNull.Value
    If Not CloseDate = CDate(Nothing) Then
      lCmd.Parameters(lCmd.Parameters.IndexOf("@CloseDate")).Value = CloseDate
    End If

    lCmd.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = OrgID
    ' For these three fields, Nothing, empty and whitespace-only values are stored as null; the
    ' other string fields are passed as they are.
    If OrgContactID Is Nothing OrElse OrgContactID.Trim = "" Then
      lCmd.Parameters.Add("@OrgContactID", SqlDbType.NVarChar, 10).Value = DBNull.Value
    Else
      lCmd.Parameters.Add("@OrgContactID", SqlDbType.NVarChar, 10).Value = OrgContactID
    End If
    If RaisedBy Is Nothing OrElse RaisedBy.Trim = "" Then
      lCmd.Parameters.Add("@RaisedBy", SqlDbType.NVarChar, 10).Value = DBNull.Value
    Else
      lCmd.Parameters.Add("@RaisedBy", SqlDbType.NVarChar, 10).Value = RaisedBy
    End If
    If AllocatedTo Is Nothing OrElse AllocatedTo.Trim = "" Then
      lCmd.Parameters.Add("@AllocatedTo", SqlDbType.NVarChar, 10).Value = DBNull.Value
    Else
      lCmd.Parameters.Add("@AllocatedTo", SqlDbType.NVarChar, 10).Value = AllocatedTo
    End If
    lCmd.Parameters.Add("@OtherRef", SqlDbType.NVarChar, 50).Value = OtherRef
    lCmd.Parameters.Add("@Subject", SqlDbType.NVarChar, 250).Value = Subject
    lCmd.Parameters.Add("@Details", SqlDbType.NVarChar, 2048).Value = Details
    lCmd.Parameters.Add("@ClosureDetails", SqlDbType.NVarChar, 2048).Value = ClosureDetails
    lCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
    lCmd.Parameters.Add("@OtherInfo", SqlDbType.NVarChar, 2048).Value = OtherInfo

    ' Output parameter that the procedure fills with the new key when it inserts.
    lCmd.Parameters.Add("@Identity", SqlDbType.Int).Direction = ParameterDirection.Output

    Try
      lConn.Open()
      lCmd.ExecuteNonQuery()

      ' The identity is taken only for a new record. For example, a new case with ID 0 that the
      ' procedure stores as 57 leaves ID at 57, and the link steps below then use 57.
      If ID = 0 Then ID = CInt(lCmd.Parameters("@Identity").Value)
    Catch ex As Exception
      Throw
    Finally
      lConn.Close()
      lConn.Dispose()
      lConn = Nothing
      lCmd.Dispose()
      lCmd = Nothing
    End Try

    ' Delete all links
    DeleteCustomerServiceThirdParties(ID)

    ' Insert the links
    If Not LinkedThirdParties Is Nothing Then
      ' Links are rebuilt on every save. The earlier call removes every existing link for ID, then
      ' each third party in the list is inserted on its own connection, so the stored links end up
      ' matching LinkedThirdParties. When the list is Nothing, the record is left with no links.
      For Each lThirdParty As ThirdParty In LinkedThirdParties
        UpdateCustomerServiceThirdParty(ID, lThirdParty.ID)
      Next
    End If

  End Sub
  ''' <summary>
  ''' Returns False when the delete procedure fails, after passing the error to ErrorHandler. A
  ''' failure to open the connection is rethrown by the outer handler instead of returning False.
  ''' </summary>
  Public Function Delete() As Boolean
    Try
      Dim lConn As New SqlConnection(gConn)
      lConn.Open()

      Dim lCmd As SqlCommand = lConn.CreateCommand

      lCmd.Parameters.Add("@ID", SqlDbType.NVarChar, 20).Value = ID
      lCmd.CommandText = "uspDeleteCustomerService"
      lCmd.CommandType = CommandType.StoredProcedure
      Try
        lCmd.ExecuteNonQuery()
      Catch ex As Exception
        ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName)
        Return False
      Finally
        lConn.Close()
        lConn.Dispose()
        lConn = Nothing
        lCmd.Dispose()
        lCmd = Nothing
      End Try

    Catch ex As Exception
      Throw
    End Try
    Return True
  End Function
  ''' <summary>
  ''' Removes every third-party link row for the given customer service; AddUpdate calls it before
  ''' reinserting the links.
  ''' </summary>
  Private Sub DeleteCustomerServiceThirdParties(pCustomerServiceID As Integer)
    Dim lConn As New SqlConnection(gConn)
    Dim lCmd As SqlCommand
    lCmd = lConn.CreateCommand
    lCmd.Parameters.Add("@CustomerServiceID", SqlDbType.NVarChar, 10).Value = pCustomerServiceID
    lCmd.CommandText = "uspDeleteCustomerServiceThirdParties"
    lCmd.CommandType = CommandType.StoredProcedure
    Try
      lConn.Open()
      lCmd.ExecuteNonQuery()
    Catch pEx As Exception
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
  ''' Inserts one link between a customer service and a third party ID; AddUpdate calls it once for
  ''' each entry in LinkedThirdParties.
  ''' </summary>
  Private Sub UpdateCustomerServiceThirdParty(pCustomerServiceID As Integer, pThirdPartyId As String)
    Dim lConn As New SqlConnection(gConn)
    Dim lCmd As SqlCommand

    lCmd = lConn.CreateCommand
    lCmd.Parameters.Add("@CustomerServiceID", SqlDbType.Int).Value = pCustomerServiceID
    lCmd.Parameters.Add("@ThirdPartyID", SqlDbType.NVarChar, 10).Value = pThirdPartyId
    lCmd.CommandText = "uspUpdateCustomerServiceThirdParty"
    lCmd.CommandType = CommandType.StoredProcedure
    Try
      lConn.Open()
      lCmd.ExecuteNonQuery()
    Catch pEx As Exception
      Throw
    Finally
      lConn.Close()
      lConn.Dispose()
      lConn = Nothing
      lCmd.Dispose()
      lCmd = Nothing
    End Try
  End Sub
End Structure
