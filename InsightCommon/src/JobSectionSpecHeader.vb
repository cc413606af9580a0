' Saves and deletes a job section's spec header through stored procedures. Each method either
' joins a connection and transaction passed in by the caller or, when given none, opens its own
' and commits or rolls back itself. AddUpdate sends the header fields and reads the row key back
' into ID. Delete removes the row by ID. Spec detail lines are kept as a list on the header, each
' with a change flag, but neither method touches them.
Imports SOLMELIN
Imports System.Data.SqlClient

Public Class JobSectionSpecHeader
    Public Property ID As Integer
    Public Property JobSectionID As Integer
    Public Property Narrative As String
    Public Property Notes As String
    Public Property SpecDetails As List(Of JobSectionSpecDetail)


    ''' <summary>
    ''' Passing Nothing for pSQLConn makes this method own the whole unit of work; otherwise the
    ''' caller supplies an open connection and its transaction and decides when to commit. Errors
    ''' are rethrown, so the method never returns False.
    ''' </summary>
    Function AddUpdate(ByVal pSQLConn As SqlConnection, ByVal pSqlTrans As SqlTransaction, ByVal pUserID As String) As Boolean
        Dim vCloseConnection As Boolean
        Dim vCommand As SqlCommand

        'Establish Connection and transaction
        If pSQLConn Is Nothing Then
            vCloseConnection = True
            pSQLConn = New SqlConnection(InsightSettings.gConn)
        End If

        'Set the command
        vCommand = pSQLConn.CreateCommand

        vCommand.CommandText = "uspUpdateJobSectionSpecHeader"
        vCommand.CommandType = CommandType.StoredProcedure

        Dim vParam As SqlParameter

        vCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        vCommand.Parameters.Add("@JobSectionID", SqlDbType.Int).Value = JobSectionID
        vCommand.Parameters.Add("@Narrative", SqlDbType.NVarChar, 250).Value = Narrative
        vCommand.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = Notes
        vCommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        ' The procedure reports the row key through this output parameter. After execution it
        ' overwrites ID, so the object carries whatever key was stored.
        vParam = vCommand.Parameters.Add("@OutID", SqlDbType.Int)
        vParam.Direction = ParameterDirection.Output

        Try
            ' Opening the connection inside Try means a failed open still reaches Finally, which
            ' disposes the connection this method created.
            If vCloseConnection Then
                pSQLConn.Open()
                pSqlTrans = pSQLConn.BeginTransaction()
            End If
            vCommand.Transaction = pSqlTrans

            vCommand.ExecuteNonQuery()

            ID = vParam.Value

            ' Commit only a transaction this method began; a caller's transaction stays open for
            ' the caller's later steps.
            If vCloseConnection Then
                pSqlTrans.Commit()
            End If

        Catch ex As Exception
            ' pSqlTrans is still Nothing if Open or BeginTransaction failed, so it is checked
            ' before rolling back.
            If vCloseConnection AndAlso pSqlTrans IsNot Nothing Then
                pSqlTrans.Rollback()
            End If
            Throw
        Finally
            If vCloseConnection Then
                pSQLConn.Close()
                pSQLConn.Dispose()
                pSQLConn = Nothing
                If pSqlTrans IsNot Nothing Then pSqlTrans.Dispose()
                pSqlTrans = Nothing
            End If
            ' The command is disposed in both cases, but a borrowed connection is left open.
            vCommand.Dispose()
            vCommand = Nothing
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Deletes the row whose key is ID, with the same rule as AddUpdate for who owns the
    ''' connection.
    ''' </summary>
    Function Delete(ByVal pSQlConn As SqlConnection, ByVal pSqlTrans As SqlTransaction) As Boolean
        Dim vCloseConnection As Boolean
        Dim vCommand As SqlCommand

        'Establish Connection and transaction
        If pSQlConn Is Nothing Then
            vCloseConnection = True
            pSQlConn = New SqlConnection(InsightSettings.gConn)
        End If

        If vCloseConnection Then
            pSQlConn.Open()
            pSqlTrans = pSQlConn.BeginTransaction()
        End If


        Try
            vCommand = pSQlConn.CreateCommand

            vCommand.Transaction = pSqlTrans
            vCommand.Parameters.Add("@ID", SqlDbType.Int).Value = ID

            vCommand.CommandText = "uspDeleteJobSectionSpecHeader"
            vCommand.CommandType = CommandType.StoredProcedure

            Try
                vCommand.ExecuteNonQuery()
                If vCloseConnection Then
                    pSqlTrans.Commit()
                End If
            Catch ex As Exception
                If vCloseConnection Then
                    pSqlTrans.Rollback()
                End If
                Throw
            Finally
                If vCloseConnection Then
                    pSQlConn.Close()
                    pSQlConn.Dispose()
                    pSQlConn = Nothing
                    pSqlTrans.Dispose()
                    pSqlTrans = Nothing
                End If

                vCommand.Dispose()
                vCommand = Nothing

            End Try

        Catch ex As Exception
            Throw
        End Try

        Return True

    End Function

End Class

''' <summary>
''' One spec line, linked to its header by SpecHeaderID.
''' </summary>
Public Class JobSectionSpecDetail
    Public Property ID As Integer
    Public Property SpecHeaderID As Integer
    ''' <summary>
    ''' Group is bracketed because it is a Visual Basic keyword.
    ''' </summary>
    Public Property [Group] As String
    Public Property Frequency As String
    Public Property ItemID As Integer
    Public Property Details As String

    'Not stored in the DB. Used to flag the changes to save or if an item has been deleted.
    Public Property UpdateType As String

End Class
