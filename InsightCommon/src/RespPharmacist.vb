' Holds a RespPharmacist record for a branch and saves it, together with a
' PharmacistEnhancedServices instance, in one call to uspUpdateRespPharmacist. AddUpdate sends
' this object's ID, branch, RPID, name, registration number, start and end times and notes. It
' adds the service counts, reading time, temperatures and temperature notes from the passed
' object, so both sets of values reach the database in a single procedure call. It opens its own
' gConn connection and releases it in Finally.
Imports System.Data.SqlClient
Imports InsightSettings

Public Class RespPharmacist
    Public ID As Integer
    Public BranchID As Integer
    Public RPID As String
    Public RPName As String
    Public RPRegistrationNumber As String
    Public StartTime As DateTime
    Public EndTime As DateTime
    Public Notes As String
    Public LastUpdatedTime As DateTime
    Public LastUpdatedUser As String

    ''' <summary>
    ''' pPharmacistEnhancedServices must be set: its fields are read while the parameters are built,
    ''' before the connection opens, so Nothing fails with a NullReferenceException and no call is
    ''' made.
    ''' </summary>
    Public Sub AddUpdate(pUserID As String, pPharmacistEnhancedServices As PharmacistEnhancedServices)

        Dim mSqlConn As New SqlConnection(gConn)
        Dim mSqlCmd As SqlCommand = mSqlConn.CreateCommand
        mSqlCmd.CommandType = CommandType.StoredProcedure

        mSqlCmd.CommandText = "uspUpdateRespPharmacist"

        mSqlCmd.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        mSqlCmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = BranchID
        mSqlCmd.Parameters.Add("@RPID", SqlDbType.NVarChar, 10).Value = RPID
        mSqlCmd.Parameters.Add("@RPName", SqlDbType.NVarChar, 100).Value = RPName
        mSqlCmd.Parameters.Add("@RPRegistrationNumber", SqlDbType.NVarChar, 100).Value = RPRegistrationNumber

        ' Unset times (DateTime.MinValue) stay DBNull; for example, a record with StartTime set
        ' and EndTime unset sends a time and a NULL.
        mSqlCmd.Parameters.Add("@StartTime", SqlDbType.DateTime).Value = DBNull.Value
        If Not StartTime = Nothing Then mSqlCmd.Parameters(mSqlCmd.Parameters.IndexOf("@StartTime")).Value = StartTime

        mSqlCmd.Parameters.Add("@EndTime", SqlDbType.DateTime).Value = DBNull.Value
        If Not EndTime = Nothing Then mSqlCmd.Parameters(mSqlCmd.Parameters.IndexOf("@EndTime")).Value = EndTime

        mSqlCmd.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = Notes
        ' Only the counts, reading time, temperatures and notes of the passed object are used; its
        ' own ID, BranchID, StaffID and TimeStamp are not sent.
        mSqlCmd.Parameters.Add("@MURCount", SqlDbType.Int).Value = pPharmacistEnhancedServices.MURCount
        mSqlCmd.Parameters.Add("@AURPremiseCount", SqlDbType.Int).Value = pPharmacistEnhancedServices.AURPremiseCount
        mSqlCmd.Parameters.Add("@AURHomeCount", SqlDbType.Int).Value = pPharmacistEnhancedServices.AURHomeCount
        mSqlCmd.Parameters.Add("@NMSCount", SqlDbType.Int).Value = pPharmacistEnhancedServices.NMSCount
        mSqlCmd.Parameters.Add("@TimeOfReading", SqlDbType.DateTime).Value = DBNull.Value
        ' The <> Nothing test here has the same effect as the Not ... = Nothing form above: only
        ' an assigned reading time replaces DBNull.
        If pPharmacistEnhancedServices.TimeOfReading <> Nothing Then mSqlCmd.Parameters(mSqlCmd.Parameters.IndexOf("@TimeOfReading")).Value = pPharmacistEnhancedServices.TimeOfReading


        ' This parameter uses the same decimal(5,2) shape as in
        ' PharmacistEnhancedServices.AddUpdate, so temperatures need at most three whole digits
        ' and two decimals.
        Dim mMinTemp As New SqlParameter("@MinTemp", SqlDbType.Decimal)
        With mMinTemp
            .Direction = ParameterDirection.Input
            .Precision = 5
            .Scale = 2
            .Value = pPharmacistEnhancedServices.MinTemp
        End With
        mSqlCmd.Parameters.Add(mMinTemp)

        Dim mMaxTemp As New SqlParameter("@MaxTemp", SqlDbType.Decimal)
        With mMaxTemp
            .Direction = ParameterDirection.Input
            .Precision = 5
            .Scale = 2
            .Value = pPharmacistEnhancedServices.MaxTemp
        End With
        mSqlCmd.Parameters.Add(mMaxTemp)


        mSqlCmd.Parameters.Add("@TempNotes", SqlDbType.NVarChar, 1024).Value = pPharmacistEnhancedServices.TempNotes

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
