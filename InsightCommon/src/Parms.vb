' Holds one parameter record, keyed by Code, ID and SubID, and wraps the stored procedures that
' retrieve, insert or update, delete and list these records. A caller sets the key fields, usually
' after Initialise, and then calls a method. Key fields left unset act as wildcards. Reads come
' either from the database or from the in-memory list gParameters. Update and delete can keep
' gParameters in step afterwards, using the private search fields and
' FindParameterByCodeIDAndSubID. Every database call opens and closes its own connection, except
' GetDynamicLookupList, which can use one passed in by the caller.
Imports System.Data.SqlClient
Public Structure Parms
    ''' <summary>
    ''' Every method here compares this with Nothing, which for an Integer means 0, so a Code of 0
    ''' always counts as unset and goes to the database as NULL.
    ''' </summary>
    Dim Code As Integer
    ''' <summary>
    ''' In the database calls, ID and SubID are compared with "=", and VB treats Nothing and "" as
    ''' equal, so both go as NULL. The cache filters use "Is Nothing", so there an empty string is a
    ''' real key value.
    ''' </summary>
    Dim ID As String
    Dim SubID As String
    Dim CharValue As String
    Dim TextValue As String
    Dim IntValue As Integer
    Dim RealValue As Single
    ''' <summary>
    ''' No method here reads or writes these two fields to the database; only Initialise sets them.
    ''' </summary>
    Dim LastUpdatedTime As Date
    Dim LastUpdatedUser As String

    ''' <summary>
    ''' Search keys for FindParameterByCodeIDAndSubID. They are fields because the List predicate takes
    ''' only the element.
    ''' </summary>
    Private CodeToFind As Integer
    Private IDToFind As String
    Private SubIDToFind As String

    ''' <summary>
    ''' Resets every public field to its default so that unset keys act as wildcards. CodeToFind,
    ''' IDToFind and SubIDToFind are left as they are.
    ''' </summary>
    Public Sub Initialise()

        'Purpose:   To Initialise the Parms structure ready for reading or writing a Parms Record

        Code = Nothing
        ID = Nothing
        SubID = Nothing
        CharValue = Nothing
        TextValue = Nothing
        ' Zero Integer and Single values are later sent as NULL by UpdateParmRecord, so resetting
        ' these also marks them as "no value" for a write.
        IntValue = Nothing
        RealValue = Nothing
        LastUpdatedTime = CDate(Nothing)
        LastUpdatedUser = Nothing

    End Sub

    ''' <summary>
    ''' Returns every record matching the key fields that are set, leaving the instance itself
    ''' unchanged. With pReadFromDatabase False the result comes from gParameters instead of the
    ''' stored procedure, and the two sources filter differently when Code is 0 (see below).
    ''' </summary>
    Public Function GetParameters(ByVal pReadFromDatabase As Boolean) As List(Of Parms)

        ' Purpose:  To read a range of Parms records from the Parms tables.
        ' Receive:  Any field can be set to nothing. All records fulfilling
        '           the selection and in the correct order will be retrieved
        '           Order of fields specified in the Parms structure
        '           = Code, ID, SubID.
        ' Return:   The list of Parms records found.


        Dim lSqlConn As SqlConnection
        Dim lSQLCommand As SqlCommand
        Dim lSqlReader As SqlDataReader

        Dim lParm As Parms
        Dim lParmList As List(Of Parms)
        Dim lExcpt As Exception


        lParmList = New List(Of Parms)

        If pReadFromDatabase Then

            lSqlConn = New SqlClient.SqlConnection(InsightSettings.gConn)
            lSqlConn.Open()

            lSQLCommand = lSqlConn.CreateCommand
            lSQLCommand.CommandText = "uspRetrieveParameters"
            lSQLCommand.CommandType = CommandType.StoredProcedure

            ' A zero Code is sent as NULL, which the procedure receives as "any code". The same
            ' holds for ID and SubID when they are Nothing or "".
            If Code = Nothing Then
                lSQLCommand.Parameters.Add("@ParameterCode", SqlDbType.Int).Value = DBNull.Value
            Else
                lSQLCommand.Parameters.Add("@ParameterCode", SqlDbType.Int).Value = Me.Code
            End If

            If ID = Nothing Then
                lSQLCommand.Parameters.Add("@ParameterID", SqlDbType.NVarChar, 50).Value = DBNull.Value
            Else
                lSQLCommand.Parameters.Add("@ParameterID", SqlDbType.NVarChar, 50).Value = Me.ID
            End If

            If SubID = Nothing Then
                lSQLCommand.Parameters.Add("@ParameterSubID", SqlDbType.NVarChar, 50).Value = DBNull.Value
            Else
                lSQLCommand.Parameters.Add("@ParameterSubID", SqlDbType.NVarChar, 50).Value = Me.SubID
            End If

            Try
                lSqlReader = lSQLCommand.ExecuteReader

                ' Populate with Parameters which have been found.
                Do While lSqlReader.Read
                    lParm = New Parms
                    With lParm
                        ' Code starts from the search value and is replaced only when column 0 is
                        ' not NULL. ID, SubID and the values keep their defaults when their
                        ' columns are NULL.
                        .Code = Me.Code
                        If Not lSqlReader.IsDBNull(0) Then .Code = lSqlReader.GetInt32(0)
                        If Not lSqlReader.IsDBNull(1) Then .ID = lSqlReader.GetString(1)
                        If Not lSqlReader.IsDBNull(2) Then .SubID = lSqlReader.GetString(2)
                        If Not lSqlReader.IsDBNull(3) Then .CharValue = lSqlReader.GetString(3)
                        If Not lSqlReader.IsDBNull(4) Then .IntValue = lSqlReader.GetInt32(4)
                        If Not lSqlReader.IsDBNull(5) Then .RealValue = lSqlReader.GetFloat(5)
                        ' Column 8 holds the text value; columns 6 and 7 are not read, so the
                        ' LastUpdated fields stay at their defaults.
                        If Not lSqlReader.IsDBNull(8) Then .TextValue = lSqlReader.GetString(8)
                        lParmList.Add(lParm)
                    End With
                Loop
                lSqlReader.Close()


            Catch lExcpt
                ' Any errors, re-throw an exception.
                Throw

            Finally
                ' Runs on success and on error alike, so the connection is closed even when
                ' ExecuteReader or a Get call throws.
                lSqlConn.Close()
                lSqlConn.Dispose()
                lSqlConn = Nothing
                lSQLCommand.Dispose()
                lSQLCommand = Nothing

            End Try

        Else

            ' With Code 0 the cache is returned unfiltered, whatever ID and SubID hold. For
            ' example, Code 0 with ID "A" returns every cached record, whereas the database branch
            ' would filter on ID "A".
            If Me.Code = Nothing Then
                lParmList = gParameters

            ElseIf Me.ID Is Nothing Then
                If Me.SubID Is Nothing Then
                    ' The key is copied to locals because a lambda in a structure may not use Me
                    ' or its members. The Where clause uses these copies instead.
                    Dim lCode As Integer = Me.Code
                    lParmList = (From p In gParameters Where p.Code = lCode).ToList
                Else
                    Dim lCode As Integer = Me.Code
                    Dim lSubID As String = Me.SubID
                    lParmList = (From p In gParameters Where p.Code = lCode And p.SubID = lSubID).ToList
                End If

            Else
                If Me.SubID Is Nothing Then
                    Dim lCode As Integer = Me.Code
                    Dim lID As String = Me.ID
                    lParmList = (From p In gParameters Where p.Code = lCode And p.ID = lID).ToList
                Else
                    Dim lCode As Integer = Me.Code
                    Dim lID As String = Me.ID
                    Dim lSubID As String = Me.SubID
                    lParmList = (From p In gParameters Where p.Code = lCode And p.ID = lID And p.SubID = lSubID).ToList
                End If
            End If

        End If

        Return lParmList

    End Function

    ''' <summary>
    ''' Loads one record into this instance, using the key fields as the search. If nothing matches,
    ''' every field is left as it was.
    ''' </summary>
    Public Sub GetParmRecord(ByVal pReadFromDatabase As Boolean)

        ' Purpose:  This routine will return the main Parms record, based on
        '           the key specified.
        ' Receive:  The record key.  Application must
        '           initialize the record key portion of the structure.

        '           Code; ID; SubID

        Dim lSqlConn As SqlConnection
        Dim lSQLCommand As SqlCommand
        Dim lSqlReader As SqlDataReader

        Dim lParmList As List(Of Parms)
        Dim lExcpt As Exception


        If pReadFromDatabase Then

            lSqlConn = New SqlClient.SqlConnection(InsightSettings.gConn)
            lSqlConn.Open()

            lSQLCommand = lSqlConn.CreateCommand
            lSQLCommand.CommandText = "uspRetrieveParameters"
            lSQLCommand.CommandType = CommandType.StoredProcedure

            If Code = Nothing Then
                lSQLCommand.Parameters.Add("@ParameterCode", SqlDbType.Int).Value = DBNull.Value
            Else
                lSQLCommand.Parameters.Add("@ParameterCode", SqlDbType.Int).Value = Me.Code
            End If

            If ID = Nothing Then
                lSQLCommand.Parameters.Add("@ParameterID", SqlDbType.NVarChar, 50).Value = DBNull.Value
            Else
                lSQLCommand.Parameters.Add("@ParameterID", SqlDbType.NVarChar, 50).Value = Me.ID
            End If

            If SubID = Nothing Then
                lSQLCommand.Parameters.Add("@ParameterSubID", SqlDbType.NVarChar, 50).Value = DBNull.Value
            Else
                lSQLCommand.Parameters.Add("@ParameterSubID", SqlDbType.NVarChar, 50).Value = Me.SubID
            End If


            Try
                lSqlReader = lSQLCommand.ExecuteReader

                ' Each row overwrites the instance, so with several matches the last row's values
                ' remain. A NULL column in a later row keeps the value from an earlier row.
                Do While lSqlReader.Read
                    If Not lSqlReader.IsDBNull(0) Then Me.Code = lSqlReader.GetInt32(0)
                    If Not lSqlReader.IsDBNull(1) Then Me.ID = lSqlReader.GetString(1)
                    If Not lSqlReader.IsDBNull(2) Then Me.SubID = lSqlReader.GetString(2)
                    If Not lSqlReader.IsDBNull(3) Then Me.CharValue = lSqlReader.GetString(3)
                    If Not lSqlReader.IsDBNull(4) Then Me.IntValue = lSqlReader.GetInt32(4)
                    If Not lSqlReader.IsDBNull(5) Then Me.RealValue = lSqlReader.GetFloat(5)
                    If Not lSqlReader.IsDBNull(8) Then Me.TextValue = lSqlReader.GetString(8)
                Loop
                lSqlReader.Close()


            Catch lExcpt
                ' Any errors, re-throw an exception.
                Throw

            Finally
                lSqlConn.Close()
                lSqlConn.Dispose()
                lSqlConn = Nothing
                lSQLCommand.Dispose()
                lSQLCommand = Nothing
            End Try

        Else
            lParmList = New List(Of Parms)
            ' Same filtering as the cache branch of GetParameters, including the unfiltered result
            ' when Code is 0.
            If Me.Code = Nothing Then
                lParmList = gParameters
            ElseIf Me.ID Is Nothing Then
                If Me.SubID Is Nothing Then
                    Dim lCode As Integer = Me.Code
                    lParmList = (From p In gParameters Where p.Code = lCode).ToList
                Else
                    Dim lCode As Integer = Me.Code
                    Dim lSubID As String = Me.SubID
                    lParmList = (From p In gParameters Where p.Code = lCode And p.SubID = lSubID).ToList
                End If
            Else
                If Me.SubID Is Nothing Then
                    Dim lCode As Integer = Me.Code
                    Dim lID As String = Me.ID
                    lParmList = (From p In gParameters Where p.Code = lCode And p.ID = lID).ToList
                Else
                    Dim lCode As Integer = Me.Code
                    Dim lID As String = Me.ID
                    Dim lSubID As String = Me.SubID
                    lParmList = (From p In gParameters Where p.Code = lCode And p.ID = lID And p.SubID = lSubID).ToList
                End If
            End If

            ' There may be a list of Parameters found. If any are found,
            ' the first one is used.
            If lParmList.Count > 0 Then

                ' Unlike the database branch, the first match wins here. For example, with cached
                ' records (5,"A","x") then (5,"A","y") and a search on Code 5, ID "A" and no
                ' SubID, SubID becomes "x". Any unset key field is filled from that record.
                Me.Code = lParmList(0).Code
                Me.ID = lParmList(0).ID
                Me.SubID = lParmList(0).SubID
                Me.CharValue = lParmList(0).CharValue
                Me.IntValue = lParmList(0).IntValue
                Me.RealValue = lParmList(0).RealValue
                Me.TextValue = lParmList(0).TextValue

            End If

        End If

    End Sub

    ''' <summary>
    ''' Sends the whole record to uspUpdateParameter to insert or update it, then takes the ID the
    ''' procedure returns into Me.ID. With pUpdateCache True, gParameters is updated under the
    ''' resulting key.
    ''' </summary>
    Public Sub UpdateParmRecord(ByVal pUserId As String, ByVal pUpdateCache As Boolean)

        ' Purpose:  To Update or Insert a Parameter Record.
        ' Receive:  Record key which comprises the Code, ID
        '           and SubID fields.


        Dim lSqlConn As SqlConnection
        Dim lSQLCommand As SqlCommand

        Dim lExcpt As Exception

        lSqlConn = New SqlClient.SqlConnection(InsightSettings.gConn)
        lSQLCommand = lSqlConn.CreateCommand

        lSQLCommand.CommandText = "uspUpdateParameter"
        lSQLCommand.CommandType = CommandType.StoredProcedure

        If Code = Nothing Then
            lSQLCommand.Parameters.Add("@Code", SqlDbType.Int).Value = DBNull.Value
        Else
            lSQLCommand.Parameters.Add("@Code", SqlDbType.Int).Value = Me.Code
        End If

        If ID = Nothing Then
            lSQLCommand.Parameters.Add("@ID", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            lSQLCommand.Parameters.Add("@ID", SqlDbType.NVarChar, 50).Value = Me.ID
        End If

        If SubID = Nothing Then
            lSQLCommand.Parameters.Add("@SubID", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            lSQLCommand.Parameters.Add("@SubID", SqlDbType.NVarChar, 50).Value = Me.SubID
        End If

        If CharValue = Nothing Then
            lSQLCommand.Parameters.Add("@Char", SqlDbType.NVarChar, 255).Value = DBNull.Value
        Else
            lSQLCommand.Parameters.Add("@Char", SqlDbType.NVarChar, 255).Value = Me.CharValue
        End If

        ' An IntValue of 0 or a RealValue of 0 is sent as NULL, so a zero cannot be stored through
        ' this method. An empty CharValue or TextValue likewise becomes NULL.
        If Me.IntValue = Nothing Then
            lSQLCommand.Parameters.Add("@Int", SqlDbType.Int).Value = DBNull.Value
        Else
            lSQLCommand.Parameters.Add("@Int", SqlDbType.Int).Value = Me.IntValue
        End If

        If Me.RealValue = Nothing Then
            lSQLCommand.Parameters.Add("@Real", SqlDbType.Float).Value = DBNull.Value
        Else
            lSQLCommand.Parameters.Add("@Real", SqlDbType.Float).Value = Me.RealValue
        End If

        If TextValue = Nothing Then
            lSQLCommand.Parameters.Add("@Text", SqlDbType.NVarChar, 2048).Value = DBNull.Value
        Else
            lSQLCommand.Parameters.Add("@Text", SqlDbType.NVarChar, 2048).Value = Me.TextValue
        End If

        If pUserId = Nothing Then
            lSQLCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            lSQLCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserId
        End If


        ' The ID is passed back by the stored procedure
        lSQLCommand.Parameters.Add("@OutID", SqlDbType.NVarChar, 50).Direction = ParameterDirection.Output

        Try
            lSqlConn.Open()
            ' The ID read back from @OutID replaces the one sent. The cache lookup below therefore
            ' uses the key as stored by the procedure.
            lSQLCommand.ExecuteNonQuery()
            ' Retrieve the returned ID
            Me.ID = CStr(lSQLCommand.Parameters.Item("@OutID").Value)

        Catch lExcpt
            ' Any errors, re-throw an exception.
            Throw

        Finally
            lSqlConn.Close()
            lSqlConn.Dispose()
            lSqlConn = Nothing
            lSQLCommand.Dispose()
            lSQLCommand = Nothing
        End Try

        If pUpdateCache Then
            ' The search fields must be set before AddressOf, because a delegate to a structure
            ' method works on a copy of Me made when the delegate is created.
            Me.CodeToFind = Me.Code
            Me.IDToFind = Me.ID
            Me.SubIDToFind = Me.SubID

            Dim lIndex As Integer
            lIndex = gParameters.FindIndex(AddressOf FindParameterByCodeIDAndSubID)
            If lIndex = (-1) Then
                ' Me is a structure, so the list gets a copy of this record. Later changes to this
                ' instance do not reach the cache unless this method is called again.
                gParameters.Add(Me)
            Else
                gParameters(lIndex) = Me
            End If
        End If

    End Sub

    ''' <summary>
    ''' Exact match on all three key fields against the values copied into the search fields. For
    ''' the strings, "=" treats Nothing and "" as equal.
    ''' </summary>
    Private Function FindParameterByCodeIDAndSubID(ByVal pParm As Parms) As Boolean

        If (pParm.Code = Me.CodeToFind) And (pParm.ID = Me.IDToFind) And (pParm.SubID = Me.SubIDToFind) Then
            Return True
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Deletes through uspDeleteParameter using the key fields, with unset keys sent as NULL. With
    ''' pUpdateCache True, the matching cached entry is also removed.
    ''' </summary>
    Public Sub DeleteParmRecord(ByVal pUserId As String, ByVal pUpdateCache As Boolean)

        ' Purpose:  To Delete a Parameters Record from the database specified.
        '           N.B. Description fields etc in other records in the database,
        '           which relate to the parameters record being deleted, are NOT deleted.
        ' Receive:  Record key which comprises the Code, ID
        '           and SubID fields.

        '           Code; ID; SubID

        Dim lSqlConn As SqlConnection
        Dim lSQLCommand As SqlCommand

        Dim lIndex As Integer
        Dim lExcpt As Exception

        lSqlConn = New SqlClient.SqlConnection(InsightSettings.gConn)

        lSQLCommand = lSqlConn.CreateCommand
        lSQLCommand.CommandText = "uspDeleteParameter"
        lSQLCommand.CommandType = CommandType.StoredProcedure

        If Code = Nothing Then
            lSQLCommand.Parameters.Add("@Code", SqlDbType.Int).Value = DBNull.Value
        Else
            lSQLCommand.Parameters.Add("@Code", SqlDbType.Int).Value = Me.Code
        End If

        If ID = Nothing Then
            lSQLCommand.Parameters.Add("@ID", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            lSQLCommand.Parameters.Add("@ID", SqlDbType.NVarChar, 50).Value = Me.ID
        End If

        If SubID = Nothing Then
            lSQLCommand.Parameters.Add("@SubID", SqlDbType.NVarChar, 50).Value = DBNull.Value
        Else
            lSQLCommand.Parameters.Add("@SubID", SqlDbType.NVarChar, 50).Value = Me.SubID
        End If


        Try
            lSqlConn.Open()

            Call lSQLCommand.ExecuteNonQuery()

        Catch lExcpt
            ' Any errors, re-throw an exception.
            Throw

        Finally
            lSqlConn.Close()
            lSqlConn.Dispose()
            lSqlConn = Nothing
            lSQLCommand.Dispose()
            lSQLCommand = Nothing
        End Try

        If pUpdateCache Then

            Me.CodeToFind = Me.Code
            Me.IDToFind = Me.ID
            Me.SubIDToFind = Me.SubID

            lIndex = gParameters.FindIndex(AddressOf FindParameterByCodeIDAndSubID)
            ' FindIndex returns only the first match, so at most one cached entry is removed. A
            ' result of -1 means the record was not cached, and nothing is removed.
            If lIndex <> (-1) Then
                gParameters.RemoveAt(lIndex)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Returns an ArrayList of boxed Parms for Code, so callers must cast each item back to Parms.
    ''' If pSqlConn is Nothing, a connection is opened here and closed again at the end. Otherwise
    ''' the caller's connection is used and left open.
    ''' </summary>
    Public Function GetDynamicLookupList(ByVal pSqlConn As SqlConnection) As ArrayList

        ' Purpose:  To read a qualified range of Parms records from the Parms tables for the given code.
        ' Receive:  The Code field must be set. All records fulfilling
        '           the selection and in the correct order will be retrieved
        ' Return:   The list of Parms records found.

        Dim lSqlCommand As SqlCommand
        Dim lSqlReader As SqlDataReader

        Dim lOpenConnection As Boolean
        Dim lParms As Parms

        Dim lReturnAL As ArrayList

        Dim lExcpt As Exception


        lReturnAL = New ArrayList


        If pSqlConn Is Nothing Then
            lOpenConnection = True
            pSqlConn = New SqlClient.SqlConnection(InsightSettings.gConn)
        End If

        ' A connection passed in is never opened here, so it must already be open when passed.
        If lOpenConnection Then pSqlConn.Open()

        lSqlCommand = pSqlConn.CreateCommand
        lSqlCommand.CommandText = "uspGetDynamicLookupList"
        lSqlCommand.CommandType = CommandType.StoredProcedure
        ' Code is always sent as a value, never as NULL, so a Code of 0 is passed to the procedure
        ' as 0.
        lSqlCommand.Parameters.Add("@ParameterCode", SqlDbType.Int).Value = Me.Code

        Try
            lSqlReader = lSqlCommand.ExecuteReader

            ' Populate with all the Parameters which have matched the selection criteria.
            Do While lSqlReader.Read
                ' Setting a structure to Nothing resets all its fields, so no value from the
                ' previous row carries over into this one.
                lParms = Nothing
                With lParms
                    .Code = Me.Code
                    ' Column 0 is not read; each item takes its Code from this instance.
                    If Not lSqlReader.IsDBNull(1) Then .ID = lSqlReader.GetString(1)
                    If Not lSqlReader.IsDBNull(2) Then .SubID = lSqlReader.GetString(2)
                    If Not lSqlReader.IsDBNull(3) Then .CharValue = lSqlReader.GetString(3)
                    If Not lSqlReader.IsDBNull(4) Then .IntValue = lSqlReader.GetInt32(4)
                    If Not lSqlReader.IsDBNull(5) Then .RealValue = lSqlReader.GetFloat(5)
                    If Not lSqlReader.IsDBNull(8) Then .TextValue = lSqlReader.GetString(8)
                End With
                lReturnAL.Add(lParms)
            Loop
            lSqlReader.Close()

        Catch lExcpt
            ' Any errors, re-throw an exception.
            Throw

        Finally
            ' Only a connection created here is closed and disposed. Setting pSqlConn to Nothing
            ' affects only this method's copy of the reference.
            If lOpenConnection Then
                pSqlConn.Close()
                pSqlConn.Dispose()
                pSqlConn = Nothing
            End If
            lSqlCommand.Dispose()
            lSqlCommand = Nothing
        End Try

        Return lReturnAL


    End Function

End Structure
