' Loads and saves configurable entities and their field values through stored procedures.
' DynamicEntities.Read fills DynamicEntityList with one DynamicEntity per row from
' uspGetDynamicEntities. ReadEntityFields returns the field definitions, with current values, for
' one entity. A new Org ("O") or person ("T") entity has no DynamicOrgID or DynamicPersonID until
' UpdateFixedData has stored the key its procedure returns, and UpdateDynamicData takes those keys
' as arguments, so on save the fixed row is written before the field values. Every call opens its
' own connection from gConn and closes it before returning, and integer or string arguments equal
' to Nothing are sent as database NULL.
Imports System.Data.SqlClient

Public Structure DynamicEntity
#Region "DynamicEntity Properties"
    Public ID As Integer
    ''' <summary>
    ''' Selects the branch in each method: "O" uses the org columns and procedures, "T" the person
    ''' ones, and "D" has no fixed row, so UpdateFixedData and Delete return before opening a
    ''' connection.
    ''' </summary>
    Public EntityType As Char
    Public EntityName As String
    Public EntityLabel As String
    Public Parent As String ' Code of Parent Entity
    Public MultiplePerCase As Boolean
    Public LetterFolder As String
    ''' <summary>
    ''' Zero counts as no parent and UpdateFixedData sends it as NULL; for "D" entities Read copies
    ''' the caller's pFKID here instead of reading a column.
    ''' </summary>
    Public FKID As Integer  ' PK of the Parent
    Public Ref As String

    'Organisation related Entity or Address within an organisation
    Public DynamicOrgID As Integer 'PK from Table "DynOrg" - also used as FK on Child Entities
    Public OrgID As String        ' Org ID of Partner
    Public OrgContactID As String   'OrgContactID (contact at partner)

    'Entity representing an Org in Third Party
    Public CachedOrg As Org

    'Person Entity
    Public DynamicPersonID As Integer 'PK from Table "DynamicPerson" - also used as FK on Child Entities
    Public ThirdPartyID As String ' Person ID of ThirdParty

    'Entity representing a Third Party person
    Public CachedThirdParty As ThirdParty

    Public EntityUpdated As Boolean
    Public EntityDeleted As Boolean
#End Region

#Region "DynamicEntityFields Properties"
    
    ''' <summary>
    ''' Read leaves this Nothing, and UpdateDynamicData loops over it without a null check, so it
    ''' must be assigned first, for example from the list ReadEntityFields returns.
    ''' </summary>
    Public DynamicFieldList As List(Of DynamicField)
#End Region
#Region "DynamicEntity Methods"
    Public Sub UpdateFixedData(ByRef pCaseDynamicOrgID As Integer, ByRef pCaseDynamicPersonID As Integer)

        'Update the data in DynOrg or DynamicPerson for the entity
        Dim lConnection As New SqlConnection(gConn)
        Dim lCommand As SqlCommand = lConnection.CreateCommand
        lCommand.CommandType = CommandType.StoredProcedure

        If EntityType = "O"c Then
            lCommand.CommandText = "uspUpdateDynamicOrg"
            If DynamicOrgID = Nothing Then
                lCommand.Parameters.Add("@DynamicOrgID", SqlDbType.Int).Value = DBNull.Value 'New Entity
            Else
                lCommand.Parameters.Add("@DynamicOrgID", SqlDbType.Int).Value = DynamicOrgID 'Existing Record
            End If
            If FKID = Nothing Then
                lCommand.Parameters.Add("@FKID", SqlDbType.Int).Value = DBNull.Value 'New Entity
            Else
                lCommand.Parameters.Add("@FKID", SqlDbType.Int).Value = FKID
            End If
            ' Trim makes whitespace-only IDs count as absent; in VB a String equal to Nothing also
            ' matches "", so empty strings go as NULL too.
            If OrgID = Nothing OrElse OrgID.Trim = "" Then
                lCommand.Parameters.Add("@OrgID", SqlDbType.VarChar, 10).Value = DBNull.Value
            Else
                lCommand.Parameters.Add("@OrgID", SqlDbType.VarChar, 10).Value = OrgID
            End If
            If OrgContactID = Nothing OrElse OrgContactID.Trim = "" Then
                lCommand.Parameters.Add("@OrgContactID", SqlDbType.VarChar, 10).Value = DBNull.Value
            Else
                lCommand.Parameters.Add("@OrgContactID", SqlDbType.VarChar, 10).Value = OrgContactID
            End If
            If Ref = Nothing OrElse Ref.Trim = "" Then
                lCommand.Parameters.Add("@Ref", SqlDbType.VarChar, 100).Value = DBNull.Value
            Else
                lCommand.Parameters.Add("@Ref", SqlDbType.VarChar, 100).Value = Ref
            End If
            ' The output value is read back after ExecuteNonQuery for new and existing rows alike,
            ' so whatever the procedure returns replaces DynamicOrgID.
            lCommand.Parameters.Add("@NewDynamicOrgID", SqlDbType.Int).Direction = ParameterDirection.Output
        ElseIf EntityType = "T"c Then
            lCommand.CommandText = "uspUpdateDynamicPerson"
            If DynamicPersonID = Nothing Then
                lCommand.Parameters.Add("@DynamicPersonID", SqlDbType.Int).Value = DBNull.Value 'New Entity
            Else
                lCommand.Parameters.Add("@DynamicPersonID", SqlDbType.Int).Value = DynamicPersonID 'Existing Record
            End If
            If FKID = Nothing Then
                lCommand.Parameters.Add("@FKID", SqlDbType.Int).Value = DBNull.Value 'New Entity
            Else
                lCommand.Parameters.Add("@FKID", SqlDbType.Int).Value = FKID
            End If
            If ThirdPartyID = Nothing OrElse ThirdPartyID.Trim = "" Then
                lCommand.Parameters.Add("@ThirdPartyID", SqlDbType.VarChar, 10).Value = DBNull.Value
            Else
                lCommand.Parameters.Add("@ThirdPartyID", SqlDbType.VarChar, 10).Value = ThirdPartyID
            End If
            
            If Ref = Nothing OrElse Ref.Trim = "" Then
                lCommand.Parameters.Add("@Ref", SqlDbType.VarChar, 100).Value = DBNull.Value
            Else
                lCommand.Parameters.Add("@Ref", SqlDbType.VarChar, 100).Value = Ref
            End If
            ' Same pattern as the org branch: the person key returned in @NewDynamicPersonID
            ' becomes DynamicPersonID after the call.
            lCommand.Parameters.Add("@NewDynamicPersonID", SqlDbType.Int).Direction = ParameterDirection.Output
        ElseIf EntityType = "D"c Then
            'Do nothing - There is no fixed data for a Data Field Item
            Exit Sub
        End If
        ' The connection opens only here, after the parameters are built, so the "D" early exit
        ' never opens one.
        Try
            lConnection.Open()
            lCommand.ExecuteNonQuery()
            If EntityType = "O"c Then
                'Set Entity ID for new entity
                DynamicOrgID = lCommand.Parameters("@NewDynamicOrgID").Value
            ElseIf EntityType = "T"c Then
                'Set Entity ID for new entity
                DynamicPersonID = lCommand.Parameters("@NewDynamicPersonID").Value

            End If
        Catch ex As Exception
            ' Rethrowing keeps the original stack trace, while Finally still closes and disposes
            ' both the connection and the command.
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lCommand.Dispose()
            lCommand = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Makes one uspUpdateDynamicData call for each field whose FieldUpdated flag is set, all on a
    ''' single connection opened before the loop; unflagged fields are skipped, and a list with none
    ''' flagged makes no calls. Zero for the org, person or parent key is sent as NULL, so an org
    ''' entity passes its DynamicOrgID with 0 for pDynamicPersonID. FieldUpdated is not cleared
    ''' here, so a second call writes the same values again.
    ''' </summary>
    Public Sub UpdateDynamicData(pDynamicEntityID As Integer, pDynamicOrgID As Integer, pDynamicPersonID As Integer, pFKID As Integer)
        Dim lConnection As New SqlConnection(gConn)
        Try
            lConnection.Open()
            'Loop through all the dynamic fields, updating the FieldValue in the DynamicData table
            For Each lDynamicField As DynamicField In DynamicFieldList
                If lDynamicField.FieldUpdated Then
                    Dim lCommand As SqlCommand = lConnection.CreateCommand
                    'This parameter is a no-op.  It is set the value in DynamicData in all cases
                    If lDynamicField.FieldValueID = Nothing Then
                        ' A FieldValueID of 0 means no value row is known yet and is sent as NULL.
                        lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = DBNull.Value
                    Else
                        lCommand.Parameters.Add("@ID", SqlDbType.Int).Value = lDynamicField.FieldValueID
                    End If
                    'One of these next tow parameters will be set for ALL Dynamic Fields
                    'Org Fields will have a DynamicOrgID
                    'Third Party Fiedls will have a Dynamic Person ID
                    If pDynamicOrgID = Nothing Then
                        lCommand.Parameters.Add("@DynamicOrgID", SqlDbType.Int).Value = DBNull.Value
                    Else
                        lCommand.Parameters.Add("@DynamicOrgID", SqlDbType.Int).Value = pDynamicOrgID
                    End If
                    If pDynamicPersonID = Nothing Then
                        lCommand.Parameters.Add("@DynamicPersonID", SqlDbType.Int).Value = DBNull.Value
                    Else
                        lCommand.Parameters.Add("@DynamicPersonID", SqlDbType.Int).Value = pDynamicPersonID
                    End If
                    'FKID may be populated if may be a line item within a case - e.g. a Case Defendant or similar
                    If pFKID = Nothing Then
                        lCommand.Parameters.Add("FKID", SqlDbType.Int).Value = DBNull.Value
                    Else
                        lCommand.Parameters.Add("@FKID", SqlDbType.Int).Value = pFKID
                    End If
                    ' FieldID identifies the field definition, while pDynamicEntityID below ties
                    ' the value to the entity definition.
                    lCommand.Parameters.Add("@FieldID", SqlDbType.Int).Value = lDynamicField.ID
                    ' Size -1 sends the value as VarChar(max), so field values are not cut to a
                    ' fixed length.
                    lCommand.Parameters.Add("@FieldValue", SqlDbType.VarChar, -1).Value = lDynamicField.FieldValue
                    lCommand.Parameters.Add("@EntityID", SqlDbType.Int).Value = pDynamicEntityID
                    lCommand.CommandText = "uspUpdateDynamicData"
                    lCommand.CommandType = CommandType.StoredProcedure
                    ' The calls are not wrapped in a transaction, so a failure stops the loop:
                    ' fields already written stay written and later ones are not sent.
                    lCommand.ExecuteNonQuery()
                    lCommand.Dispose()
                    lCommand = Nothing
                End If
            Next
        Catch ex As Exception
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Deletes the fixed row by its key. Unlike UpdateFixedData, the key is sent as it is, so an
    ''' entity that was never saved sends 0 rather than NULL.
    ''' </summary>
    Public Sub Delete()
        Dim lConnection As New SqlConnection(gConn)
        Dim lCommand As SqlCommand = lConnection.CreateCommand
        lCommand.CommandType = CommandType.StoredProcedure
        If EntityType = "O"c Then
            lCommand.CommandText = "uspDeleteDynamicOrg"
            lCommand.Parameters.Add("@DynamicOrgID", SqlDbType.Int).Value = DynamicOrgID
        ElseIf EntityType = "T"c Then
            lCommand.CommandText = "uspDeleteDynamicPerson"
            lCommand.Parameters.Add("@DynamicPersonID", SqlDbType.Int).Value = DynamicPersonID
        ElseIf EntityType = "D"c Then
            'Do nothing - There is no Entity in the database
            Exit Sub
        End If
        ' As in UpdateFixedData, the connection is opened only after the "D" check, and it is
        ' closed and disposed in Finally even when the procedure fails.
        Try
            lConnection.Open()
            lCommand.ExecuteNonQuery()
        Catch ex As Exception
            Throw
        Finally
            lConnection.Close()
            lConnection.Dispose()
            lConnection = Nothing
            lCommand.Dispose()
            lCommand = Nothing
        End Try

    End Sub
#End Region
End Structure


''' <summary>
''' Holds the entities returned by the last Read. Read replaces DynamicEntityList with a new list,
''' so references to the old list keep their old contents.
''' </summary>
Public Class DynamicEntities
    Public DynamicEntityList As New List(Of DynamicEntity)
    ''' <summary>
    ''' Builds one DynamicEntity per row of uspGetDynamicEntities for the given type, subtype and
    ''' parent key, sending Nothing or 0 arguments as NULL. Columns 0 to 5 hold the definition, 6 to
    ''' 10 the org values, 11 to 14 the person values and 18 LetterFolder, and only the set matching
    ''' EntityType is read.
    ''' </summary>
    Sub Read(pType As String, pSubType As String, pFKID As Integer)
        DynamicEntityList = New List(Of DynamicEntity)
        Dim lConnection As New SqlConnection(gConn)
        Dim lcommand As SqlCommand = lConnection.CreateCommand
        lcommand.CommandText = "uspGetDynamicEntities"
        lcommand.CommandType = CommandType.StoredProcedure
        If pType = Nothing Then
            lcommand.Parameters.Add("@Type", SqlDbType.Char, 1).Value = DBNull.Value
        Else
            lcommand.Parameters.Add("@Type", SqlDbType.Char, 1).Value = pType
        End If
        If pSubType = Nothing Then
            lcommand.Parameters.Add("@SubType", SqlDbType.VarChar, 2).Value = DBNull.Value
        Else
            lcommand.Parameters.Add("@SubType", SqlDbType.VarChar, 2).Value = pSubType
        End If
        If pFKID = Nothing Then
            lcommand.Parameters.Add("@FKID", SqlDbType.Int).Value = DBNull.Value
        Else
            lcommand.Parameters.Add("@FKID", SqlDbType.Int).Value = pFKID
        End If
        Try
            lConnection.Open()
            Dim lReader As SqlDataReader = lcommand.ExecuteReader
            While lReader.Read
                ' Columns that are NULL leave the Structure defaults, 0 for keys and Nothing for
                ' strings, which UpdateFixedData then treats as a new or empty value.
                Dim lDynamicEntity As New DynamicEntity
                If Not lReader.IsDBNull(0) Then lDynamicEntity.ID = lReader.GetInt32(0)
                ' The string is converted to Char, keeping its first character, which is what the
                ' "O", "T" and "D" comparisons below test.
                If Not lReader.IsDBNull(1) Then lDynamicEntity.EntityType = lReader.GetString(1)
                If Not lReader.IsDBNull(2) Then lDynamicEntity.EntityName = lReader.GetString(2)
                If Not lReader.IsDBNull(3) Then lDynamicEntity.EntityLabel = lReader.GetString(3)
                If Not lReader.IsDBNull(4) Then lDynamicEntity.Parent = lReader.GetString(4)
                ' A NULL flag gives False explicitly rather than relying on the default.
                If Not lReader.IsDBNull(5) Then lDynamicEntity.MultiplePerCase = lReader.GetBoolean(5) Else lDynamicEntity.MultiplePerCase = False
                If lDynamicEntity.EntityType = "O"c Then
                    'Read in Org Types
                    If Not lReader.IsDBNull(6) Then lDynamicEntity.DynamicOrgID = lReader.GetInt32(6)
                    If Not lReader.IsDBNull(7) Then lDynamicEntity.FKID = lReader.GetInt32(7)
                    If Not lReader.IsDBNull(8) Then lDynamicEntity.OrgID = lReader.GetString(8)
                    If Not lReader.IsDBNull(9) Then lDynamicEntity.OrgContactID = lReader.GetString(9)
                    If Not lReader.IsDBNull(10) Then lDynamicEntity.Ref = lReader.GetString(10)

                ElseIf lDynamicEntity.EntityType = "T"c Then
                    'Read in Person Types
                    If Not lReader.IsDBNull(11) Then lDynamicEntity.DynamicPersonID = lReader.GetInt32(11)
                    If Not lReader.IsDBNull(12) Then lDynamicEntity.FKID = lReader.GetInt32(12)
                    If Not lReader.IsDBNull(13) Then lDynamicEntity.ThirdPartyID = lReader.GetString(13)
                    If Not lReader.IsDBNull(14) Then lDynamicEntity.Ref = lReader.GetString(14)
                ElseIf lDynamicEntity.EntityType = "D"c Then
                    ' Data-field items have no stored row, so their parent key comes from the
                    ' pFKID the caller passed in.
                    lDynamicEntity.FKID = pFKID
                End If
                ' LetterFolder is read for every entity type, after the type-specific columns.
                If Not lReader.IsDBNull(18) Then lDynamicEntity.LetterFolder = lReader.GetString(18)
                lDynamicEntity.DynamicFieldList = Nothing
                DynamicEntityList.Add(lDynamicEntity)
            End While
            lReader.Close()
        Catch ex As Exception
            Throw
        Finally
            ' The connection is closed here but not disposed, unlike in the update methods; the
            ' command is disposed.
            lConnection.Close()
            lcommand.Dispose()
            lcommand = Nothing
        End Try
    End Sub
    'Function used by "Org Entity Viewer - user control
    Function ReadEntityFields(pType As String, pSubType As String, pEntityID As Integer, pEntityName As String, pFKID As Integer, pOrgID As String, pPersonID As String) As List(Of DynamicField)
        Dim lFieldList As New List(Of DynamicField)
        Dim lConnection As New SqlConnection(gConn)
        Dim lCommand As SqlCommand = lConnection.CreateCommand
        lCommand.CommandText = "uspGetDynamicEntityFields"
        lCommand.CommandType = CommandType.StoredProcedure
        If pType = Nothing Then
            lCommand.Parameters.Add("@Type", SqlDbType.Char, 1).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@Type", SqlDbType.Char, 1).Value = pType
        End If
        If pSubType = Nothing Then
            lCommand.Parameters.Add("@SubType", SqlDbType.VarChar, 2).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@SubType", SqlDbType.VarChar, 2).Value = pSubType
        End If
        lCommand.Parameters.Add("@EntityID", SqlDbType.Int).Value = pEntityID
        lCommand.Parameters.Add("@EntityName", SqlDbType.VarChar, 10).Value = pEntityName
        If pFKID = Nothing Then
            lCommand.Parameters.Add("@FKID", SqlDbType.Int).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@FKID", SqlDbType.Int).Value = pFKID
        End If
        If pOrgID = Nothing Then
            lCommand.Parameters.Add("@OrgID", SqlDbType.VarChar, 10).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@OrgID", SqlDbType.VarChar, 10).Value = pOrgID
        End If
        If pPersonID Is Nothing Then
            lCommand.Parameters.Add("@PersonID", SqlDbType.VarChar, 10).Value = DBNull.Value
        Else
            lCommand.Parameters.Add("@PersonID", SqlDbType.VarChar, 10).Value = pPersonID
        End If
        Try
            lConnection.Open()
            Dim lReader As SqlDataReader = lCommand.ExecuteReader
            While lReader.Read
                ' Null columns keep the defaults of a new DynamicField, so a missing width, height
                ' or length stays 0.
                Dim lCaseField As New DynamicField
                If Not lReader.IsDBNull(0) Then lCaseField.ID = lReader.GetInt32(0)
                If Not lReader.IsDBNull(1) Then lCaseField.FieldType = lReader.GetString(1)
                If Not lReader.IsDBNull(2) Then lCaseField.FieldName = lReader.GetString(2)
                If Not lReader.IsDBNull(3) Then lCaseField.FieldLabel = lReader.GetString(3)
                If Not lReader.IsDBNull(4) Then lCaseField.FieldMinValue = lReader.GetString(4)
                If Not lReader.IsDBNull(5) Then lCaseField.FieldMaxvalue = lReader.GetString(5)
                If Not lReader.IsDBNull(6) Then lCaseField.FieldDisplayWidth = lReader.GetInt32(6)
                If Not lReader.IsDBNull(7) Then lCaseField.FieldDisplayHeight = lReader.GetInt32(7)
                If Not lReader.IsDBNull(8) Then lCaseField.FieldParmCodeListID = lReader.GetInt32(8)
                If Not lReader.IsDBNull(9) Then lCaseField.FieldDisplayControlType = lReader.GetString(9)
                If Not lReader.IsDBNull(10) Then lCaseField.FieldEditMask = lReader.GetString(10)
                If Not lReader.IsDBNull(11) Then lCaseField.FieldMaskType = lReader.GetString(11)
                If Not lReader.IsDBNull(12) Then lCaseField.FieldMaxLength = lReader.GetInt32(12)
                'Make an assumption here.  Dynamic Fields are either for Orgs OR People for now, not both.
                If Not pOrgID = Nothing Then
                    If Not lReader.IsDBNull(13) Then lCaseField.FieldValue = lReader.GetString(13)
                    If Not lReader.IsDBNull(14) Then lCaseField.FieldValueID = lReader.GetInt32(14)
                End If
                'get the FieldValue for 'Person' type pEntityName
                If Not pPersonID = Nothing Then
                    If Not lReader.IsDBNull(15) Then lCaseField.FieldValue = lReader.GetString(15)
                    If Not lReader.IsDBNull(16) Then lCaseField.FieldValueID = lReader.GetInt32(16)
                End If
                If pOrgID = Nothing And pPersonID = Nothing Then
                    ' get the Date Of Birth when called from Third Party Maintenance.
                    If Not lReader.IsDBNull(17) Then lCaseField.FieldValue = lReader.GetString(17)
                    If Not lReader.IsDBNull(18) Then lCaseField.FieldValueID = lReader.GetInt32(18)
                End If

                ' The mandatory, message and key-field flags come after all the value columns and
                ' are read whichever value set was used.
                If Not lReader.IsDBNull(19) Then lCaseField.FieldMandatory = lReader.GetBoolean(19)
                If Not lReader.IsDBNull(20) Then lCaseField.FieldMandatoryMessage = lReader.GetString(20)
                If Not lReader.IsDBNull(21) Then lCaseField.FieldKeyField = lReader.GetBoolean(21)

                lFieldList.Add(lCaseField)
            End While
            lReader.Close()
        Catch ex As Exception
            Throw
        Finally
            lConnection.Close()
            lCommand.Dispose()
            lCommand = Nothing
        End Try
        ' Returns an empty list when the procedure gives no rows; an exception is rethrown only
        ' after Finally has closed the connection and disposed the command.
        Return lFieldList
    End Function

End Class
