' Holds one portal document record and updates only its status through uspUpdatePortalDocument,
' using a connection opened and closed around the single call.
Imports System.Data.SqlClient
Imports InsightSettings

Public Class PortalDocument
    Public ID As Integer
    Public Type As String
    Public LinkedID As String
    Public FolderName As String
    Public DocumentName As String
    Public Status As String
    Public DocumentType As String
    Public LastUpdatedTime As DateTime
    Public TaskID As Integer


    Public Sub Update(pUserID As String)

        Dim mSqlConn As New SqlConnection(gConn)
        Dim mSqlCmd As SqlCommand = mSqlConn.CreateCommand
        mSqlCmd.CommandType = CommandType.StoredProcedure

        mSqlCmd.CommandText = "uspUpdatePortalDocument"
        ' The Integer ID is bound to an NVarChar(10) parameter, so it is converted to text when
        ' the command runs.
        mSqlCmd.Parameters.Add("@ID", SqlDbType.NVarChar, 10).Value = ID
        ' Only Status and the user ID are written; the name, folder and type fields are not sent.
        mSqlCmd.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = Status
        mSqlCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        Try

            mSqlConn.Open()
            mSqlCmd.ExecuteNonQuery()

        Catch ex As Exception
            Throw
        Finally
            mSqlConn.Close()
            mSqlConn.Dispose()
            mSqlConn = Nothing
            mSqlCmd.Dispose()
            mSqlCmd = Nothing
        End Try


    End Sub
End Class
