' Runs SQL Server stored procedures that return a total of outstanding credit notes, people,
' organisations, properties and images, and maps their output into values, objects and lists. Each
' query method follows one pattern: create a fresh SqlConnection, build a stored-procedure
' SqlCommand with typed parameters, open, execute, copy each reader row into a new object by
' column ordinal, then close and dispose in Finally. The ordinals are bound to each procedure's
' select list, so reordering a procedure's columns silently puts values into the wrong fields or
' fails on type. Five methods pass failures to ErrorHandler.UnhandledExceptionHandler and return
' whatever they had built, while GetPersonDetails, both image methods and TestSQLConnection let
' the exception reach the caller.
Imports System.Data.SqlClient
Imports NorteVo

Partial Public Module CommonFormsubs

    ''' <summary>
    ''' Sums the two money output parameters of uspGetValueofOSCreditNotes into one Decimal. Neither
    ''' output is read as a row; both are filled once ExecuteNonQuery finishes. A DBNull output adds
    ''' nothing, so both outputs null gives 0.
    ''' </summary>
    Function GetValueOfOSCreditNotes(ByVal pOrg As String) As Decimal
        ' Retruns the value of all OS credit notes for the given company

        Dim lnkConnection As New SqlConnection(gConn)
        ' CreateCommand binds the command to this connection, so opening lnkConnection is all the
        ' later ExecuteNonQuery needs.
        Dim lnkcmd As SqlCommand = lnkConnection.CreateCommand
        ' Starting at zero makes 0 the result when both outputs are null or when the call fails
        ' before either output is read.
        Dim FullValue As Decimal = 0.0

        ' With an explicit size of 10, SqlParameter truncates a longer input string to 10
        ' characters before sending it.
        lnkcmd.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = pOrg
        ' Output-only parameters carry no input value; SqlClient fills their Value after
        ' execution, and Money values come back as Decimal.
        lnkcmd.Parameters.Add("@FullValue", SqlDbType.Money).Direction = ParameterDirection.Output
        lnkcmd.Parameters.Add("@PartValue", SqlDbType.Money).Direction = ParameterDirection.Output
        lnkcmd.CommandText = "uspGetValueofOSCreditNotes"
        lnkcmd.CommandType = CommandType.StoredProcedure


        Try
            lnkConnection.Open()
            ' ExecuteNonQuery is used because the procedure returns its results only through the
            ' output parameters.
            lnkcmd.ExecuteNonQuery()

            ' Is and = have equal precedence and evaluate left to right, so this reads as "(Value
            ' Is DBNull.Value) = False", meaning the output is not null.
            If lnkcmd.Parameters("@FullValue").Value Is DBNull.Value = False Then
                FullValue = CDec(lnkcmd.Parameters("@FullValue").Value)
            End If

            If lnkcmd.Parameters("@PartValue").Value Is DBNull.Value = False Then
                ' Adds the part value onto the full value: a full value of 120.00 and a part value
                ' of 30.50 return 150.50, and a null full value with a part value of 30.50 returns
                ' 30.50.
                FullValue += CDec(lnkcmd.Parameters("@PartValue").Value)
            End If

        Catch ex As Exception
            ' The exception is handled here and not rethrown, so the caller gets 0, or the full
            ' value alone if the failure came after that output was read.
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            ' Finally runs on success and on failure, so the connection is closed and disposed
            ' either way. Calling Close on a connection that never opened does not throw.
            lnkConnection.Close()
            lnkConnection.Dispose()
            lnkConnection = Nothing
            lnkcmd.Dispose()
            lnkcmd = Nothing

        End Try

        ' Returned after the Try block, so this line is reached on both the success and the
        ' handled-failure paths.
        Return FullValue

    End Function

    ''' <summary>
    ''' Reads uspGetCreditNotes rows for one organisation into CreditNote objects. Columns 0 to 8
    ''' map in order to the note's ID, status, detail ID, date, amount, reason, redeeming invoice,
    ''' redeemed amount and redeem date.
    ''' </summary>
    Function NotUsedGetOSCreditNotes(ByVal pOrg As String) As List(Of CreditNote)
        ' Retruns a list of OS credit notes for the given company

        Dim lreturnList As New List(Of CreditNote)
        Dim lCreditNote As New CreditNote
        Dim lnkConnection As New SqlConnection(gConn)
        Dim lnkcmd As SqlCommand = lnkConnection.CreateCommand

        lnkcmd.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = pOrg
        lnkcmd.CommandText = "uspGetCreditNotes"
        lnkcmd.CommandType = CommandType.StoredProcedure

        Try
            lnkConnection.Open()
            ' The reader uses the open lnkConnection, which stays busy until the reader is closed.
            Dim lnkDataReader As SqlDataReader = lnkcmd.ExecuteReader

            While lnkDataReader.Read
                If lnkDataReader.IsDBNull(0) = False Then lCreditNote.ID = lnkDataReader.GetInt32(0)
                If lnkDataReader.IsDBNull(1) = False Then lCreditNote.Status = lnkDataReader.GetString(1)
                ' OrgID is not a result column; it is copied from the pOrg argument for each row.
                lCreditNote.OrgID = pOrg
                If lnkDataReader.IsDBNull(2) = False Then lCreditNote.CreditNoteDetailID = lnkDataReader.GetInt32(2)
                If lnkDataReader.IsDBNull(3) = False Then lCreditNote.TranDate = lnkDataReader.GetDateTime(3)
                ' GetSqlMoney returns a SqlMoney structure rather than a Decimal; the redeemed
                ' amount at ordinal 7 is read the same way.
                If lnkDataReader.IsDBNull(4) = False Then lCreditNote.TransAmount = lnkDataReader.GetSqlMoney(4)
                If lnkDataReader.IsDBNull(5) = False Then lCreditNote.TransReason = lnkDataReader.GetString(5)
                If lnkDataReader.IsDBNull(6) = False Then lCreditNote.RedeemInvoiceNumber = lnkDataReader.GetInt32(6)
                If lnkDataReader.IsDBNull(7) = False Then lCreditNote.RedeemAmount = lnkDataReader.GetSqlMoney(7)
                If lnkDataReader.IsDBNull(8) = False Then lCreditNote.RedeemDate = lnkDataReader.GetDateTime(8)
                lreturnList.Add(lCreditNote)
            End While
            ' Closing the reader here frees the connection before Finally closes it; on the
            ' failure path the connection's Close also ends the reader.
            lnkDataReader.Close()
            lnkDataReader = Nothing
        Catch ex As Exception
            ' The exception is handled without rethrowing, so the caller receives the rows added
            ' before the failure, or an empty list.
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            lnkConnection.Close()
            lnkConnection.Dispose()
            lnkConnection = Nothing
            lnkcmd.Dispose()
            lnkcmd = Nothing

        End Try

        Return lreturnList
    End Function

    ''' <summary>
    ''' Opens a connection with gConn to prove the server is reachable and the connection string
    ''' works. The open is the whole test: on success it returns without a value, and on failure the
    ''' exception reaches the caller.
    ''' </summary>
    Sub TestSQLConnection()
        Dim lnkConnection As New SqlConnection(gConn)
        Try
            lnkConnection.Open()
        Catch ex As Exception
            Throw ex
        Finally
            ' Close and Dispose run even when Open failed, so a failed test leaves no connection
            ' behind.
            lnkConnection.Close()
            lnkConnection.Dispose()
            lnkConnection = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Searches people through uspGetExistingPeople using the connection string passed in as Conn,
    ''' not gConn. Blank filters are sent as DBNull, and every row becomes a new BasicPersonDetails.
    ''' String columns that are null become empty strings, and currency and language fall back to
    ''' the global defaults.
    ''' </summary>
    Function GetExistingPeople(ByVal Conn As String, ByVal pSurname As String, pForename As String, pAddress As String, pPostcode As String, pThisTypeofPerson As String, pStatus As String) As List(Of BasicPersonDetails)

        Dim lreturnList As New List(Of BasicPersonDetails)
        Dim lnkConnection As New SqlConnection(Conn)
        Dim lnkcmd As SqlCommand = lnkConnection.CreateCommand

        ' In VB a string compared with "= Nothing" is also true for "", so both a Nothing and an
        ' empty surname are sent as DBNull. The address and postcode filters below behave the same
        ' way.
        If pSurname = Nothing Then
            lnkcmd.Parameters.Add("@Surname", SqlDbType.NVarChar, 25).Value = DBNull.Value
        Else
            ' A surname longer than 25 characters is truncated by the parameter's size before it
            ' reaches the procedure; the address is cut at 30 characters and the postcode at 8.
            lnkcmd.Parameters.Add("@Surname", SqlDbType.NVarChar, 25).Value = pSurname
        End If

        If pForename = Nothing Then
            lnkcmd.Parameters.Add("@Forename", SqlDbType.NVarChar, 25).Value = DBNull.Value
        Else
            lnkcmd.Parameters.Add("@Forename", SqlDbType.NVarChar, 25).Value = pForename
        End If

        If pAddress = Nothing Then
            lnkcmd.Parameters.Add("@Address", SqlDbType.NVarChar, 30).Value = DBNull.Value
        Else
            lnkcmd.Parameters.Add("@Address", SqlDbType.NVarChar, 30).Value = pAddress
        End If

        If pPostcode = Nothing Then
            lnkcmd.Parameters.Add("@Postcode", SqlDbType.NVarChar, 8).Value = DBNull.Value
        Else
            lnkcmd.Parameters.Add("@Postcode", SqlDbType.NVarChar, 8).Value = pPostcode
        End If

        ' Comparing with "" is true for Nothing as well, so this test matches the "= Nothing"
        ' checks above.
        If pThisTypeofPerson = "" Then
            lnkcmd.Parameters.Add("@TypeOfPerson", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            lnkcmd.Parameters.Add("@TypeOfPerson", SqlDbType.NVarChar, 10).Value = pThisTypeofPerson
        End If

        ' Unlike the filters, pStatus has no DBNull mapping. ADO.NET does not send a parameter
        ' whose Value is Nothing.
        lnkcmd.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = pStatus
        lnkcmd.CommandType = CommandType.StoredProcedure
        lnkcmd.CommandText = "uspGetExistingPeople"

        Try
            lnkConnection.Open()
            Dim lnkDataReader As SqlDataReader = lnkcmd.ExecuteReader
            ' A new BasicPersonDetails is created for each row, so each list entry is a separate
            ' object.
            While lnkDataReader.Read
                Dim lItemDetails As New BasicPersonDetails

                ' Entity and ID have no fallback: a null there leaves the new object's default
                ' value for that property.
                If lnkDataReader.IsDBNull(0) = False Then lItemDetails.Entity = lnkDataReader.GetString(0)
                If lnkDataReader.IsDBNull(1) = False Then lItemDetails.ID = lnkDataReader.GetString(1)
                If lnkDataReader.IsDBNull(2) = False Then
                    lItemDetails.Title = lnkDataReader.GetString(2)
                Else
                    ' Text fields are set to "" when null, so callers can concatenate or display
                    ' them without a null check.
                    lItemDetails.Title = ""
                End If
                If lnkDataReader.IsDBNull(3) = False Then
                    lItemDetails.Forename = lnkDataReader.GetString(3)
                Else
                    lItemDetails.Forename = ""
                End If
                If lnkDataReader.IsDBNull(4) = False Then
                    lItemDetails.Surname = lnkDataReader.GetString(4)
                Else
                    lItemDetails.Surname = ""
                End If
                If lnkDataReader.IsDBNull(5) = False Then
                    lItemDetails.Suffix = lnkDataReader.GetString(5)
                Else
                    lItemDetails.Suffix = ""
                End If
                ' DateOfBirth has no fallback, so a null date leaves the property at its default
                ' value.
                If lnkDataReader.IsDBNull(6) = False Then lItemDetails.DateOfBirth = lnkDataReader.GetDateTime(6)
                If lnkDataReader.IsDBNull(7) = False Then
                    lItemDetails.AddressLine1 = lnkDataReader.GetString(7)
                Else
                    lItemDetails.AddressLine1 = ""
                End If
                If lnkDataReader.IsDBNull(8) = False Then
                    lItemDetails.AddressLine2 = lnkDataReader.GetString(8)
                Else
                    lItemDetails.AddressLine2 = ""
                End If
                If lnkDataReader.IsDBNull(9) = False Then
                    lItemDetails.AddressLine3 = lnkDataReader.GetString(9)
                Else
                    lItemDetails.AddressLine3 = ""
                End If
                If lnkDataReader.IsDBNull(10) = False Then
                    lItemDetails.AddressLine4 = lnkDataReader.GetString(10)
                Else
                    lItemDetails.AddressLine4 = ""
                End If
                If lnkDataReader.IsDBNull(11) = False Then
                    lItemDetails.AddressLine5 = lnkDataReader.GetString(11)
                Else
                    lItemDetails.AddressLine5 = ""
                End If
                If lnkDataReader.IsDBNull(12) = False Then
                    lItemDetails.Postcode = lnkDataReader.GetString(12)
                Else
                    lItemDetails.Postcode = ""
                End If
                If lnkDataReader.IsDBNull(13) = False Then
                    lItemDetails.HomePhone = lnkDataReader.GetString(13)
                Else
                    lItemDetails.HomePhone = ""
                End If
                If lnkDataReader.IsDBNull(14) = False Then
                    lItemDetails.WorkPhone = lnkDataReader.GetString(14)
                Else
                    lItemDetails.WorkPhone = ""
                End If
                If lnkDataReader.IsDBNull(15) = False Then
                    lItemDetails.Mobile = lnkDataReader.GetString(15)
                Else
                    lItemDetails.Mobile = ""
                End If
                ' The mapping jumps from ordinal 15 to ordinal 17; ordinal 16 of the result is not
                ' read.
                If lnkDataReader.IsDBNull(17) = False Then
                    lItemDetails.EmailAddress = lnkDataReader.GetString(17)
                Else
                    lItemDetails.EmailAddress = ""
                End If
                If lnkDataReader.IsDBNull(18) = False Then
                    lItemDetails.Fax = lnkDataReader.GetString(18)
                Else
                    lItemDetails.Fax = ""
                End If

                'Currency and Language
                If lnkDataReader.IsDBNull(19) = False Then
                    lItemDetails.ISOCurrencyCode = lnkDataReader.GetString(19)
                Else
                    ' A person with no currency code gets gDefault_ISOCurrencyCode. A null
                    ' language code gets gDefault_ISOLanguageCode in the same way.
                    lItemDetails.ISOCurrencyCode = gDefault_ISOCurrencyCode
                End If

                If lnkDataReader.IsDBNull(20) = False Then
                    lItemDetails.ISOLanguageCode = lnkDataReader.GetString(20)
                Else
                    lItemDetails.ISOLanguageCode = gDefault_ISOLanguageCode
                End If

                If lnkDataReader.IsDBNull(21) = False Then
                    lItemDetails.TemplateType = lnkDataReader.GetString(21)
                Else
                    ' A null template type becomes a single space character, not an empty string.
                    lItemDetails.TemplateType = " "c
                End If

                lreturnList.Add(lItemDetails)
            End While
            lnkDataReader.NextResult()

            lnkDataReader.Close()
            lnkDataReader = Nothing
        Catch ex As Exception
            ' The exception is handled without rethrowing, so a failure partway through returns
            ' only the people read before it.
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            lnkConnection.Close()
            lnkConnection.Dispose()
            lnkConnection = Nothing
            lnkcmd.Dispose()
            lnkcmd = Nothing
        End Try
        ' An empty list means either that nothing matched or that the handled failure came before
        ' the first row.
        Return lreturnList

    End Function

    Function GetPersonDetails(pPersonID As String) As BasicPersonDetails
        Dim lnkConnection As New SqlConnection(gConn)
        Dim lnkcmd As SqlCommand = lnkConnection.CreateCommand
        ' Sent as VarChar(10), while the search method sends its text filters as NVarChar, so an
        ' ID longer than 10 characters is truncated.
        lnkcmd.Parameters.Add("@ID", SqlDbType.VarChar, 10).Value = pPersonID
        lnkcmd.CommandType = CommandType.StoredProcedure
        lnkcmd.CommandText = "uspGetExistingPeople"
        ' Created once, outside the loop. If several rows return, each row overwrites the same
        ' object and the last row's values win. Fields that a later row leaves null and that have
        ' no fallback, such as Entity, ID and DateOfBirth, keep the earlier row's values.
        Dim lItemDetails As New BasicPersonDetails

        Try
            lnkConnection.Open()
            Dim lnkDataReader As SqlDataReader = lnkcmd.ExecuteReader
            While lnkDataReader.Read

                If lnkDataReader.IsDBNull(0) = False Then lItemDetails.Entity = lnkDataReader.GetString(0)
                If lnkDataReader.IsDBNull(1) = False Then lItemDetails.ID = lnkDataReader.GetString(1)
                If lnkDataReader.IsDBNull(2) = False Then
                    lItemDetails.Title = lnkDataReader.GetString(2)
                Else
                    lItemDetails.Title = ""
                End If
                If lnkDataReader.IsDBNull(3) = False Then
                    lItemDetails.Forename = lnkDataReader.GetString(3)
                Else
                    lItemDetails.Forename = ""
                End If
                If lnkDataReader.IsDBNull(4) = False Then
                    lItemDetails.Surname = lnkDataReader.GetString(4)
                Else
                    lItemDetails.Surname = ""
                End If
                If lnkDataReader.IsDBNull(5) = False Then
                    lItemDetails.Suffix = lnkDataReader.GetString(5)
                Else
                    lItemDetails.Suffix = ""
                End If
                If lnkDataReader.IsDBNull(6) = False Then lItemDetails.DateOfBirth = lnkDataReader.GetDateTime(6)
                If lnkDataReader.IsDBNull(7) = False Then
                    lItemDetails.AddressLine1 = lnkDataReader.GetString(7)
                Else
                    lItemDetails.AddressLine1 = ""
                End If
                If lnkDataReader.IsDBNull(8) = False Then
                    lItemDetails.AddressLine2 = lnkDataReader.GetString(8)
                Else
                    lItemDetails.AddressLine2 = ""
                End If
                If lnkDataReader.IsDBNull(9) = False Then
                    lItemDetails.AddressLine3 = lnkDataReader.GetString(9)
                Else
                    lItemDetails.AddressLine3 = ""
                End If
                If lnkDataReader.IsDBNull(10) = False Then
                    lItemDetails.AddressLine4 = lnkDataReader.GetString(10)
                Else
                    lItemDetails.AddressLine4 = ""
                End If
                If lnkDataReader.IsDBNull(11) = False Then
                    lItemDetails.AddressLine5 = lnkDataReader.GetString(11)
                Else
                    lItemDetails.AddressLine5 = ""
                End If
                If lnkDataReader.IsDBNull(12) = False Then
                    lItemDetails.Postcode = lnkDataReader.GetString(12)
                Else
                    lItemDetails.Postcode = ""
                End If
                If lnkDataReader.IsDBNull(13) = False Then
                    lItemDetails.HomePhone = lnkDataReader.GetString(13)
                Else
                    lItemDetails.HomePhone = ""
                End If
                If lnkDataReader.IsDBNull(14) = False Then
                    lItemDetails.WorkPhone = lnkDataReader.GetString(14)
                Else
                    lItemDetails.WorkPhone = ""
                End If
                If lnkDataReader.IsDBNull(15) = False Then
                    lItemDetails.Mobile = lnkDataReader.GetString(15)
                Else
                    lItemDetails.Mobile = ""
                End If
                If lnkDataReader.IsDBNull(17) = False Then
                    lItemDetails.EmailAddress = lnkDataReader.GetString(17)
                Else
                    lItemDetails.EmailAddress = ""
                End If
                If lnkDataReader.IsDBNull(18) = False Then
                    lItemDetails.Fax = lnkDataReader.GetString(18)
                Else
                    lItemDetails.Fax = ""
                End If

                'Currency and Language
                If lnkDataReader.IsDBNull(19) = False Then
                    lItemDetails.ISOCurrencyCode = lnkDataReader.GetString(19)
                Else
                    lItemDetails.ISOCurrencyCode = gDefault_ISOCurrencyCode
                End If

                If lnkDataReader.IsDBNull(20) = False Then
                    lItemDetails.ISOLanguageCode = lnkDataReader.GetString(20)
                Else
                    lItemDetails.ISOLanguageCode = gDefault_ISOLanguageCode
                End If

                If lnkDataReader.IsDBNull(21) = False Then
                    lItemDetails.TemplateType = lnkDataReader.GetString(21)
                Else
                    lItemDetails.TemplateType = " "c
                End If
            End While
            lnkDataReader.Close()
            lnkDataReader = Nothing

        Catch ex As Exception
            ' "Throw" without an argument rethrows the original exception with its stack trace,
            ' and the Finally block still closes the connection first.
            Throw
        Finally
            lnkConnection.Close()
            lnkConnection.Dispose()
            lnkConnection = Nothing
            lnkcmd.Dispose()
            lnkcmd = Nothing
        End Try

        ' Reached only when no exception occurred, because the Catch block rethrows.
        Return lItemDetails

    End Function

    ''' <summary>
    ''' Searches organisations through uspGetExistingOrgs by name, optional type, an exact-match
    ''' flag and status, and builds one BasicOrgDetails per row. Nulls leave properties at their
    ''' defaults, with no empty-string or currency fallback, unlike the people methods. Trailing
    ''' column groups are read only when the result is wide enough.
    ''' </summary>
    Function GetExistingOrgs(ByVal pName As String, ByVal pThisTypeOfOrg As String, ByVal pExactMatch As Boolean, pStatus As String) As List(Of BasicOrgDetails)
        ' Retruns a list of organisations matching on Name
        Dim lreturnList As New List(Of BasicOrgDetails)

        Dim lnkConnection As New SqlConnection(gConn)
        Dim lnkcmd As SqlCommand = lnkConnection.CreateCommand

        ' pName is sent as given. A name longer than 50 characters is truncated by the parameter's
        ' size.
        lnkcmd.Parameters.Add("@Name", SqlDbType.NVarChar, 50).Value = pName
        ' As in the people search, "= Nothing" is also true for "", so an empty type is sent as
        ' DBNull.
        If pThisTypeOfOrg = Nothing Then
            lnkcmd.Parameters.Add("@TypeOfOrg", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            lnkcmd.Parameters.Add("@TypeOfOrg", SqlDbType.NVarChar, 10).Value = pThisTypeOfOrg
        End If
        ' A Boolean goes into a Bit parameter as 1 for True and 0 for False.
        lnkcmd.Parameters.Add("@ExactMatch", SqlDbType.Bit).Value = pExactMatch
        lnkcmd.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = pStatus
        lnkcmd.CommandText = "uspGetExistingOrgs"
        lnkcmd.CommandType = CommandType.StoredProcedure


        Try

            lnkConnection.Open()
            Dim lnkDataReader As SqlDataReader = lnkcmd.ExecuteReader

            While lnkDataReader.Read

                Dim lItemDetails As New BasicOrgDetails()

                ' Org fields use no empty-string fallback, so a null column leaves that property
                ' at the value a new BasicOrgDetails starts with.
                If lnkDataReader.IsDBNull(0) = False Then lItemDetails.Entity = lnkDataReader.GetString(0)
                If lnkDataReader.IsDBNull(1) = False Then lItemDetails.ID = lnkDataReader.GetString(1)
                If lnkDataReader.IsDBNull(2) = False Then lItemDetails.Name = lnkDataReader.GetString(2)
                If lnkDataReader.IsDBNull(3) = False Then lItemDetails.AddressLine1 = lnkDataReader.GetString(3)
                If lnkDataReader.IsDBNull(4) = False Then lItemDetails.AddressLine2 = lnkDataReader.GetString(4)
                If lnkDataReader.IsDBNull(5) = False Then lItemDetails.AddressLine3 = lnkDataReader.GetString(5)
                If lnkDataReader.IsDBNull(6) = False Then lItemDetails.AddressLine4 = lnkDataReader.GetString(6)
                If lnkDataReader.IsDBNull(7) = False Then lItemDetails.AddressLine5 = lnkDataReader.GetString(7)
                If lnkDataReader.IsDBNull(8) = False Then lItemDetails.Postcode = lnkDataReader.GetString(8)
                If lnkDataReader.IsDBNull(9) = False Then lItemDetails.Phone = lnkDataReader.GetString(9)
                If lnkDataReader.IsDBNull(10) = False Then lItemDetails.Source = lnkDataReader.GetString(10)

                'VAT Registration Details
                If lnkDataReader.IsDBNull(11) = False Then lItemDetails.VATRegistered = lnkDataReader.GetBoolean(11)
                If lnkDataReader.IsDBNull(12) = False Then lItemDetails.VATNumber = lnkDataReader.GetString(12)

                'Currency and Language
                If lnkDataReader.IsDBNull(13) = False Then lItemDetails.ISOCurrencyCode = lnkDataReader.GetString(13)
                If lnkDataReader.IsDBNull(14) = False Then lItemDetails.ISOLanguageCode = lnkDataReader.GetString(14)

                'Account Numbers
                If lnkDataReader.IsDBNull(15) = False Then lItemDetails.OurAccountNo = lnkDataReader.GetString(15)

                'Status
                If lnkDataReader.IsDBNull(16) = False Then lItemDetails.Status = lnkDataReader.GetString(16)

                ' Ordinal 17 is not read; the email address comes from ordinal 18.
                If lnkDataReader.IsDBNull(18) = False Then lItemDetails.EmailAddress = lnkDataReader.GetString(18)
                ' Ordinals 19 to 23 are not read; the discount group is taken from ordinal 24.
                If lnkDataReader.IsDBNull(24) = False Then lItemDetails.DiscountGroup = lnkDataReader.GetString(24)

                ' FieldCount decides which column groups exist. A 25-column result stops at the
                ' discount group, and a 31-column result also fills ordinals 25 to 30, the user
                ' fields and the alternative reference.
                If lnkDataReader.FieldCount > 25 Then
                    'Userfields
                    If lnkDataReader.IsDBNull(25) = False Then lItemDetails.UserField1 = lnkDataReader.GetString(25)
                    If lnkDataReader.IsDBNull(26) = False Then lItemDetails.UserField2 = lnkDataReader.GetString(26)
                    If lnkDataReader.IsDBNull(27) = False Then lItemDetails.UserField3 = lnkDataReader.GetString(27)
                    If lnkDataReader.IsDBNull(28) = False Then lItemDetails.UserField4 = lnkDataReader.GetString(28)
                    If lnkDataReader.IsDBNull(29) = False Then lItemDetails.UserField5 = lnkDataReader.GetString(29)
                    'Alt Ref
                    If lnkDataReader.IsDBNull(30) = False Then lItemDetails.AlternativeRef = lnkDataReader.GetString(30)

                    ' The opt-in flags at ordinals 31 to 33 are read only when more than 31
                    ' columns come back. Otherwise they stay at their defaults.
                    If lnkDataReader.FieldCount > 31 Then
                        'opt ins
                        If lnkDataReader.IsDBNull(31) = False Then lItemDetails.TelOptIn = lnkDataReader.GetBoolean(31)
                        If lnkDataReader.IsDBNull(32) = False Then lItemDetails.SMSOptIn = lnkDataReader.GetBoolean(32)
                        If lnkDataReader.IsDBNull(33) = False Then lItemDetails.EmailOptIn = lnkDataReader.GetBoolean(33)
                    End If
                End If

                lreturnList.Add(lItemDetails)
            End While

            lnkDataReader.Close()
            lnkDataReader = Nothing
        Catch ex As Exception
            ' The exception is handled without rethrowing, so the caller gets the organisations
            ' read before the failure.
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            lnkConnection.Close()
            lnkConnection.Dispose()
            lnkConnection = Nothing
            lnkcmd.Dispose()
            lnkcmd = Nothing

        End Try
        Return lreturnList

    End Function
    ''' <summary>
    ''' Lists properties from uspGetPropertyList for one branch, optionally limited by the
    ''' active-only flag, and maps 14 columns into PropertyInfo objects. Both arguments are sent as
    ''' given, with no zero or DBNull mapping.
    ''' </summary>
    Public Function GetPropertyList(pBranchID As Integer, pActiveOnly As Boolean) As List(Of PropertyInfo)
        Dim lreturn As New List(Of PropertyInfo)

        Dim lnkConnection As New SqlConnection(gConn)
        Dim lnkcmd As SqlCommand = lnkConnection.CreateCommand

        lnkcmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        lnkcmd.Parameters.Add("@ActiveOnly", SqlDbType.Bit).Value = pActiveOnly
        lnkcmd.CommandText = "uspGetPropertyList"
        lnkcmd.CommandType = CommandType.StoredProcedure

        Try
            lnkConnection.Open()
            Dim lnkDataReader As SqlDataReader = lnkcmd.ExecuteReader

            While lnkDataReader.Read
                Dim lproperty As New PropertyInfo

                ' The IDs at ordinals 0, 1 and 11 are read with GetInt32, so those columns have to
                ' be int; a null leaves the default value.
                If lnkDataReader.IsDBNull(0) = False Then lproperty.PropertyID = lnkDataReader.GetInt32(0)
                If lnkDataReader.IsDBNull(1) = False Then lproperty.BranchID = lnkDataReader.GetInt32(1)
                If lnkDataReader.IsDBNull(2) = False Then lproperty.Status = lnkDataReader.GetString(2)
                If lnkDataReader.IsDBNull(3) = False Then lproperty.NickName = lnkDataReader.GetString(3)
                If lnkDataReader.IsDBNull(4) = False Then lproperty.BuildingType = lnkDataReader.GetString(4)
                If lnkDataReader.IsDBNull(5) = False Then lproperty.AddressLine1 = lnkDataReader.GetString(5)
                If lnkDataReader.IsDBNull(6) = False Then lproperty.AddressLine2 = lnkDataReader.GetString(6)
                If lnkDataReader.IsDBNull(7) = False Then lproperty.AddressLine3 = lnkDataReader.GetString(7)
                If lnkDataReader.IsDBNull(8) = False Then lproperty.AddressLine4 = lnkDataReader.GetString(8)
                If lnkDataReader.IsDBNull(9) = False Then lproperty.AddressLine5 = lnkDataReader.GetString(9)
                If lnkDataReader.IsDBNull(10) = False Then lproperty.PostCode = lnkDataReader.GetString(10)
                If lnkDataReader.IsDBNull(11) = False Then lproperty.ParentID = lnkDataReader.GetInt32(11)
                If lnkDataReader.IsDBNull(12) = False Then lproperty.ParentNickName = lnkDataReader.GetString(12)
                ' GetDecimal reads the outstanding balance, and a null balance leaves OSBalance at
                ' its default.
                If lnkDataReader.IsDBNull(13) = False Then lproperty.OSBalance = lnkDataReader.GetDecimal(13)
                lreturn.Add(lproperty)

            End While
            lnkDataReader.Close()
            lnkDataReader = Nothing
        Catch ex As Exception
            ' The exception is handled without rethrowing, so a failure returns the properties
            ' read so far.
            ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        Finally
            lnkConnection.Close()
            lnkConnection.Dispose()
            lnkConnection = Nothing
            lnkcmd.Dispose()
            lnkcmd = Nothing
        End Try
        Return lreturn

    End Function

    ''' <summary>
    ''' Fetches image records for a property through uspGetPropertyImages, optionally narrowed to a
    ''' tenancy, room or inventory item. A zero for any of those three IDs is sent as DBNull. Any
    ''' failure is rethrown to the caller after the connection is released.
    ''' </summary>
    Public Function GetPropertyImages(pType As String, pPropertyID As Integer, pTenancyID As Integer, pRoomID As Integer, pInventoryID As Integer) As List(Of PropertyImage)

        Dim lreturnList As New List(Of PropertyImage)

        Dim lnkConnection As New SqlConnection(gConn)
        Dim lnkcmd As SqlCommand = lnkConnection.CreateCommand
        lnkcmd.CommandType = CommandType.StoredProcedure

        ' The type goes into a single-character Char parameter, so only the first character of a
        ' longer pType is sent.
        lnkcmd.Parameters.Add("@Type", SqlDbType.Char, 1).Value = pType
        ' PropertyID is always sent as a value, even when it is 0; only the three narrowing IDs
        ' get the zero-to-DBNull mapping.
        lnkcmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = pPropertyID
        ' Zero stands for "not given": a call with pPropertyID 12, pRoomID 0, pTenancyID 5 and
        ' pInventoryID 0 sends 12, DBNull, 5 and DBNull.
        If pRoomID = 0 Then
            lnkcmd.Parameters.Add("@RoomID", SqlDbType.Int).Value = DBNull.Value
        Else
            lnkcmd.Parameters.Add("@RoomID", SqlDbType.Int).Value = pRoomID
        End If
        If pTenancyID = 0 Then
            lnkcmd.Parameters.Add("@TenancyID", SqlDbType.Int).Value = DBNull.Value
        Else
            lnkcmd.Parameters.Add("@TenancyID", SqlDbType.Int).Value = pTenancyID
        End If
        If pInventoryID = 0 Then
            lnkcmd.Parameters.Add("@InventoryID", SqlDbType.Int).Value = DBNull.Value
        Else
            lnkcmd.Parameters.Add("@InventoryID", SqlDbType.Int).Value = pInventoryID
        End If


        Try
            lnkConnection.Open()
            ' Setting CommandText after Open works because the command text is only needed when
            ' ExecuteReader runs.
            lnkcmd.CommandText = "uspGetPropertyImages"
            Dim lnkDataReader As SqlDataReader = lnkcmd.ExecuteReader

            While lnkDataReader.Read
                Dim lImage As New PropertyImage

                If lnkDataReader.IsDBNull(0) = False Then lImage.ID = lnkDataReader.GetInt32(0)
                If lnkDataReader.IsDBNull(1) = False Then lImage.PropertyID = lnkDataReader.GetInt32(1)
                If lnkDataReader.IsDBNull(2) = False Then lImage.TenancyID = lnkDataReader.GetInt32(2)
                If lnkDataReader.IsDBNull(3) = False Then lImage.RoomID = lnkDataReader.GetInt32(3)
                If lnkDataReader.IsDBNull(4) = False Then lImage.InventoryID = lnkDataReader.GetInt32(4)
                If lnkDataReader.IsDBNull(5) = False Then lImage.Type = lnkDataReader.GetString(5)
                If lnkDataReader.IsDBNull(6) = False Then lImage.Title = lnkDataReader.GetString(6)
                If lnkDataReader.IsDBNull(7) = False Then lImage.Description = lnkDataReader.GetString(7)
                If lnkDataReader.IsDBNull(8) = False Then lImage.Filename = lnkDataReader.GetString(8)
                If lnkDataReader.IsDBNull(9) = False Then lImage.Sequence = lnkDataReader.GetInt32(9)
                If lnkDataReader.IsDBNull(10) = False Then lImage.DateAdded = lnkDataReader.GetDateTime(10)

                lreturnList.Add(lImage)
            End While
            ' Closing the reader on success frees the connection; on failure the connection's
            ' Close in Finally ends the reader.
            lnkDataReader.Close()
        Catch ex As Exception
            ' Rethrown with its original stack trace. Finally still closes and disposes the
            ' connection and command.
            Throw
        Finally
            lnkConnection.Close()
            lnkConnection.Dispose()
            lnkConnection = Nothing
            lnkcmd.Dispose()
            lnkcmd = Nothing
        End Try

        Return lreturnList
    End Function

    ''' <summary>
    ''' Fetches image records for any entity through uspGetEntityImages by a one-character type and
    ''' an entity ID, mapping eight columns into EntityImage objects in result order. Failures are
    ''' rethrown to the caller after the connection is released.
    ''' </summary>
    Public Function GetEntityImages(pType As String, pEntityID As Integer) As List(Of EntityImage)
        Dim lreturnList As New List(Of EntityImage)

        Dim lnkConnection As New SqlConnection(gConn)
        Dim lnkcmd As SqlCommand = lnkConnection.CreateCommand
        lnkcmd.CommandType = CommandType.StoredProcedure
        lnkcmd.Parameters.Add("@Type", SqlDbType.Char, 1).Value = pType
        ' The entity ID is sent as given; there is no zero-to-DBNull mapping here, unlike
        ' GetPropertyImages.
        lnkcmd.Parameters.Add("@EntityID", SqlDbType.Int).Value = pEntityID

        Try
            lnkConnection.Open()
            lnkcmd.CommandText = "uspGetEntityImages"
            Dim lnkDataReader As SqlDataReader = lnkcmd.ExecuteReader

            While lnkDataReader.Read
                Dim lEntityImage As New EntityImage

                If lnkDataReader.IsDBNull(0) = False Then lEntityImage.ID = lnkDataReader.GetInt32(0)
                If lnkDataReader.IsDBNull(1) = False Then lEntityImage.EntityID = lnkDataReader.GetInt32(1)
                If lnkDataReader.IsDBNull(2) = False Then lEntityImage.Type = lnkDataReader.GetString(2)
                If lnkDataReader.IsDBNull(3) = False Then lEntityImage.Title = lnkDataReader.GetString(3)
                If lnkDataReader.IsDBNull(4) = False Then lEntityImage.Description = lnkDataReader.GetString(4)
                If lnkDataReader.IsDBNull(5) = False Then lEntityImage.Filename = lnkDataReader.GetString(5)
                If lnkDataReader.IsDBNull(6) = False Then lEntityImage.Sequence = lnkDataReader.GetInt32(6)
                If lnkDataReader.IsDBNull(7) = False Then lEntityImage.DateAdded = lnkDataReader.GetDateTime(7)

                lreturnList.Add(lEntityImage)
            End While
            lnkDataReader.Close()
        Catch ex As Exception
            Throw
        Finally
            lnkConnection.Close()
            lnkConnection.Dispose()
            lnkConnection = Nothing
            lnkcmd.Dispose()
            lnkcmd = Nothing
        End Try

        ' Rows are added in the order the procedure returns them; the Sequence column is copied
        ' but not used for sorting.
        Return lreturnList
    End Function

End Module
