Imports System.Data.SqlClient
Imports InsightSettings

''' <summary>
''' An absence tied to the record given in RPRecordID.
''' </summary>
Public Class RespPharmacistAbsence
    Public ID As Integer
    Public RPRecordID As Integer
    Public AbsenceStart As DateTime
    Public AbsenceEnd As DateTime
    Public Reason As String
    Public LastUpdatedTime As DateTime
    Public LastUpdatedUser As String

    Public Sub AddUpdate(pUserID As String)

        Dim mSqlConn As New SqlConnection(gConn)
        Dim mSqlCmd As SqlCommand = mSqlConn.CreateCommand
        mSqlCmd.CommandType = CommandType.StoredProcedure

        mSqlCmd.CommandText = "uspRespPharmacistAbsence"

        mSqlCmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        mSqlCmd.Parameters.Add("@RPRecordID", SqlDbType.Int).Value = RPRecordID
        ' An unset start or end (DateTime.MinValue) is sent as NULL rather than as a date outside
        ' the SQL Server datetime range.
        mSqlCmd.Parameters.Add("@AbsenceStart", SqlDbType.DateTime).Value = DBNull.Value
        ' Comparing a DateTime with Nothing tests for DateTime.MinValue. The NULL added just above
        ' is looked up by name and replaced only when a real date is set.
        If Not AbsenceStart = Nothing Then mSqlCmd.Parameters(mSqlCmd.Parameters.IndexOf("@AbsenceStart")).Value = AbsenceStart

        mSqlCmd.Parameters.Add("@AbsenceEnd", SqlDbType.DateTime).Value = DBNull.Value
        If Not AbsenceEnd = Nothing Then mSqlCmd.Parameters(mSqlCmd.Parameters.IndexOf("@AbsenceEnd")).Value = AbsenceEnd

        ' Reason and pUserID are sized at 100 and 10 characters, so longer text is cut to that
        ' length when sent.
        mSqlCmd.Parameters.Add("@Reason", SqlDbType.NVarChar, 100).Value = Reason
        mSqlCmd.Parameters.Add("@User", SqlDbType.NVarChar, 10).Value = pUserID

        ' Any failure is rethrown unchanged, and Finally still closes and disposes both the
        ' connection and the command.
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
