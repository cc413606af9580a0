' Holds one product request and records its processing outcome through uspUpdateProductRequest.
' Update sends just the ID, the one-character Status and ProcessedComments with the caller's user
' ID. The requested product, quantity and dates are not written by this class.
Imports System.Data.SqlClient
Imports InsightSettings

Public Class ProductRequest
    Public ID As Integer
    Public ClientID As String
    Public ClientSectionID As Integer
    Public Narrative As String
    Public ProductCode As String
    Public Quantity As Decimal
    Public Status As Char
    Public RequestedDate As DateTime
    Public RequestedComments As String
    Public RequriedBy As DateTime
    Public ProcessedBy As String
    Public ProcessedDate As String
    Public ProcessedComments As String
    Public LastUpdatedTime As DateTime
    Public LastUpdatedUser As String

    Public Sub Update(pUserID As String)

        Dim mSqlConn As New SqlConnection(gConn)
        Dim mSqlCmd As SqlCommand = mSqlConn.CreateCommand
        mSqlCmd.CommandType = CommandType.StoredProcedure

        mSqlCmd.CommandText = "uspUpdateProductRequest"
        mSqlCmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        mSqlCmd.Parameters.Add("@Status", SqlDbType.NChar, 1).Value = Status
        ' ProcessedComments is bound with a 1024-character NVarChar size.
        mSqlCmd.Parameters.Add("@ProcessedComments", SqlDbType.NVarChar, 1024).Value = ProcessedComments
        mSqlCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        Try

            mSqlConn.Open()
            ' The call runs inside Try so that Finally closes and disposes the connection and
            ' command even when the procedure raises an error, which is then rethrown.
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
