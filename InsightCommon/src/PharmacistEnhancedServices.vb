' Holds one set of pharmacist service counts and a temperature reading, and writes them with
' uspUpdatePharmacistEnhancedServices. AddUpdate sends every data field except the LastUpdated
' ones and turns unset dates into SQL NULL. It then opens its own gConn connection for one call
' and releases it in Finally. RespPharmacist.AddUpdate also reads the counts and readings from an
' instance of this class and sends them to a different procedure.
Imports System.Data.SqlClient
Imports InsightSettings

Public Class PharmacistEnhancedServices
    Public ID As Integer
    Public BranchID As Integer
    Public StaffID As String
    Public TimeStamp As DateTime
    Public MURCount As Integer
    Public AURPremiseCount As Integer
    Public AURHomeCount As Integer
    Public NMSCount As Integer
    Public TimeOfReading As DateTime
    Public MinTemp As Decimal
    Public MaxTemp As Decimal
    Public TempNotes As String
    Public LastUpdatedTime As DateTime
    Public LastUpdatedUser As String


    Public Sub AddUpdate(pUserID As String)

        Dim mSqlConn As New SqlConnection(gConn)
        Dim mSqlCmd As SqlCommand = mSqlConn.CreateCommand
        mSqlCmd.CommandType = CommandType.StoredProcedure

        mSqlCmd.CommandText = "uspUpdatePharmacistEnhancedServices"

        mSqlCmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        mSqlCmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = BranchID
        mSqlCmd.Parameters.Add("@StaffID", SqlDbType.NVarChar, 10).Value = StaffID

        ' A DateTime left unset equals Nothing (DateTime.MinValue), so the parameter starts as
        ' DBNull and is overwritten only when a real time was assigned; this also keeps MinValue,
        ' which SQL DateTime cannot hold, away from the server.
        mSqlCmd.Parameters.Add("@TimeStamp", SqlDbType.DateTime).Value = DBNull.Value
        If Not TimeStamp = Nothing Then mSqlCmd.Parameters(mSqlCmd.Parameters.IndexOf("@TimeStamp")).Value = TimeStamp

        mSqlCmd.Parameters.Add("@MURCount", SqlDbType.Int).Value = MURCount
        mSqlCmd.Parameters.Add("@AURPremiseCount", SqlDbType.Int).Value = AURPremiseCount
        mSqlCmd.Parameters.Add("@AURHomeCount", SqlDbType.Int).Value = AURHomeCount
        mSqlCmd.Parameters.Add("@NMSCount", SqlDbType.Int).Value = NMSCount
        mSqlCmd.Parameters.Add("@TimeOfReading", SqlDbType.DateTime).Value = DBNull.Value
        If Not TimeOfReading = Nothing Then mSqlCmd.Parameters(mSqlCmd.Parameters.IndexOf("@TimeOfReading")).Value = TimeOfReading

        ' Precision 5 and scale 2 describe a SQL decimal(5,2): up to three digits before the point
        ' and two after, so a reading such as 7.25 fits while 1000 does not.
        Dim mMinTemp As New SqlParameter("@MinTemp", SqlDbType.Decimal)
        With mMinTemp
            .Direction = ParameterDirection.Input
            .Precision = 5
            .Scale = 2
            .Value = MinTemp
        End With
        mSqlCmd.Parameters.Add(mMinTemp)

        Dim mMaxTemp As New SqlParameter("@MaxTemp", SqlDbType.Decimal)
        With mMaxTemp
            .Direction = ParameterDirection.Input
            .Precision = 5
            .Scale = 2
            .Value = MaxTemp
        End With
        mSqlCmd.Parameters.Add(mMaxTemp)

        mSqlCmd.Parameters.Add("@TempNotes", SqlDbType.NVarChar, 1024).Value = TempNotes

        ' This procedure takes the caller's ID as @User rather than the @UserID used by the other
        ' update calls.
        mSqlCmd.Parameters.Add("@User", SqlDbType.NVarChar, 10).Value = pUserID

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
