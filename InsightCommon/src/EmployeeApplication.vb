' Holds one employee application and saves a small part of it through
' uspUpdateEmployeeApplication. Update sends only the ID, TemporaryID and Status plus the caller's
' user ID, opening and closing its own gConn connection around that single call. The name,
' address, locale and other fields are carried on the object but are not written by this class.
Imports System.Data.SqlClient
Imports InsightSettings

Public Class EmployeeApplication
    Public ID As String
    Public TemporaryID As String
    Public Title As String
    Public Forename As String
    Public Surname As String
    Public DateOfBirth As DateTime
    Public EmailAddress As String
    Public Mobile As String
    Public TypeOfPerson As String
    Public AddressLine1 As String
    Public AddressLine2 As String
    Public AddressLine3 As String
    Public AddressLine4 As String
    Public AddressLine5 As String
    Public Postcode As String
    Public Notes As String
    Public Status As String
    Public NINumber As String
    Public BranchID As Integer
    Public ISOCountryCode As String
    Public ISOCurrencyCode As String
    Public ISOLanguageCode As String
    Public TemplateType As String
    Public Apprentice As String
    Public LastUpdatedTime As DateTime
    Public LastUpdatedUser As String
    Public AllowProductRequests As Boolean

    ''' <summary>
    ''' Update does not touch this list; each PortalDocument in it is saved through its own Update
    ''' call.
    ''' </summary>
    Public EmployeeApplicationDocuments As List(Of PortalDocument)

    Public Sub Update(pUserID As String)

        Dim mSqlConn As New SqlConnection(gConn)
        Dim mSqlCmd As SqlCommand = mSqlConn.CreateCommand
        mSqlCmd.CommandType = CommandType.StoredProcedure

        mSqlCmd.CommandText = "uspUpdateEmployeeApplication"
        mSqlCmd.Parameters.Add("@ID", SqlDbType.NVarChar, 10).Value = ID
        mSqlCmd.Parameters.Add("@TemporaryID", SqlDbType.NVarChar, 10).Value = TemporaryID
        ' Status is a String here but goes as NChar(1), so only a one-character code fits the
        ' parameter.
        mSqlCmd.Parameters.Add("@Status", SqlDbType.NChar, 1).Value = Status
        mSqlCmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        Try

            mSqlConn.Open()
            mSqlCmd.ExecuteNonQuery()

        Catch ex As Exception
            ' Failures reach the caller as the original exception, and Finally still disposes the
            ' connection and command.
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
