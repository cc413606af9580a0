' Keeps one absence request in public fields and saves it through the uspUpdateAbsenceRequest
' stored procedure. Update builds its own connection from the shared gConn string and sends the
' ID, dates, day count, status and both note fields with the caller's user ID. It closes and
' disposes the connection and command in Finally, so they are released even when the call fails.
Imports System.Data.SqlClient
Imports InsightSettings

Public Class AbsenceRequest
    Public ID As Integer
    Public EmployeeID As String
    Public RequestTime As DateTime
    Public AbsenceStartDate As DateTime
    Public AbsenceEndDate As DateTime
    Public AbsenceDays As Integer
    Public Status As Char
    Public RequestNotes As String
    Public ReviewNotes As String
    Public LastUpdatedTime As DateTime
    Public LastUpdatedUser As String


    Public Sub Update(pUserID As String)

        Dim mSqlConn As New SqlConnection(gConn)
        Dim mSqlCmd As SqlCommand = mSqlConn.CreateCommand
        mSqlCmd.CommandType = CommandType.StoredProcedure

        ' EmployeeID, RequestTime and the LastUpdated fields are not sent; only the values added
        ' below reach the procedure.
        mSqlCmd.CommandText = "uspUpdateAbsenceRequest"
        mSqlCmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        mSqlCmd.Parameters.Add("@AbsenceStartDate", SqlDbType.DateTime).Value = AbsenceStartDate
        mSqlCmd.Parameters.Add("@AbsenceEndDate", SqlDbType.DateTime).Value = AbsenceEndDate
        mSqlCmd.Parameters.Add("@AbsenceDays", SqlDbType.Int).Value = AbsenceDays
        mSqlCmd.Parameters.Add("@Status", SqlDbType.NChar, 1).Value = Status
        mSqlCmd.Parameters.Add("@RequestNotes", SqlDbType.NVarChar, 1024).Value = RequestNotes
        mSqlCmd.Parameters.Add("@ReviewNotes", SqlDbType.NVarChar, 1024).Value = ReviewNotes
        mSqlCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        Try

            mSqlConn.Open()
            mSqlCmd.ExecuteNonQuery()

        Catch ex As Exception
            ' The error is rethrown unchanged, so the caller sees the original exception after
            ' Finally has released the connection and command.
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
