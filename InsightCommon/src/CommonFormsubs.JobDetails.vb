' Loads and saves job records through SQL Server stored procedures, covering job sections, the
' detail lines under each section, their file lists and the payments recorded against a job
' header. ReadJobSections calls ReadJobDetails for each section row, and ReadJobDetails calls
' ReadJobFiles for each detail row, so one call on a header builds a nested list of sections,
' details and files. UpdateJobDetail writes one detail and then calls DeleteJobFiles and
' AddJobFiles with its FilesOut. Every method takes an optional SqlConnection: given Nothing, it
' creates one from the global gConn and closes it itself; otherwise it uses the caller's open
' connection and leaves it open. The update method and the first two readers report errors through
' UnhandledExceptionHandler with global application and mail settings and do not rethrow them,
' while ReadJobPayments rethrows.
Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports DevExpress.Utils.CommonDialogs
Imports DevExpress.XtraEditors
Imports DevExpress.XtraScheduler
Imports DevExpress.XtraTreeList.Nodes
Imports FluentFTP
Imports SOLMELIN
Imports NorteVo.ErrorHandler
Imports NorteVo.FileDetails
Imports NorteVo.Files
Imports NorteVo.Utilities
Imports NorteVo.DateUtilities

Partial Public Module CommonFormsubs

    ''' <summary>
    ''' Sends one JobDetail to uspUpdateJobDetail under pSectionID, then calls the file methods, and
    ''' returns the same object it received. A caller passes Nothing for pSQLConn to let the method
    ''' open, transact, commit and close its own connection. Otherwise the caller passes an open
    ''' connection together with the transaction to enlist in, and committing, rolling back and
    ''' closing are then left to the caller. pTypeOfJob is only forwarded to AddJobFiles.
    ''' </summary>
    Public Function UpdateJobDetail(ByVal pSQLConn As SqlConnection,
                                    ByVal pSqlTrans As SqlTransaction,
                                    ByVal pJobDetail As JobDetail,
                                    ByVal pTypeOfJob As String,
                                    ByVal pSectionID As Integer,
                                    ByVal pISOCurrencyCode As String,
                                    ByVal pBaseISOCurrencyCode As String) As JobDetail

        ' Becomes True only when this method creates the connection. Every later open, begin,
        ' commit, rollback and dispose step is guarded by it, so a caller's connection and
        ' transaction are never finished here.
        Dim lCloseDBConn As Boolean

        If pSQLConn Is Nothing Then
            lCloseDBConn = True
            ' The connection is created from the global connection string but not yet opened.
            ' Opening waits until the Try block, so a failure to connect reaches the handler and
            ' the Finally cleanup.
            pSQLConn = New SqlConnection(gConn)
        End If

        Dim lSQLComm As SqlCommand
        lSQLComm = pSQLConn.CreateCommand


        ' Parameters are added by name, so their order here need not follow the procedure's
        ' declaration, but each name must exist on uspUpdateJobDetail.
        lSQLComm.Parameters.Add("@ID", SqlDbType.Int).Value = pJobDetail.ID
        lSQLComm.Parameters.Add("@JobSectionID", SqlDbType.Int).Value = pSectionID

        lSQLComm.CommandText = "uspUpdateJobDetail"
        lSQLComm.CommandType = CommandType.StoredProcedure


        ' The sizes given for the NChar and NVarChar parameters fix the length sent to the server,
        ' so a status or language longer than its declared size does not arrive whole.
        lSQLComm.Parameters.Add("@Status", SqlDbType.NChar, 1).Value = pJobDetail.Status
        lSQLComm.Parameters.Add("@Instructions", SqlDbType.NVarChar, 2048).Value = pJobDetail.Instructions
        lSQLComm.Parameters.Add("@SourceLanguage", SqlDbType.NVarChar, 50).Value = pJobDetail.SourceLanguage
        lSQLComm.Parameters.Add("@TargetLanguage", SqlDbType.NVarChar, 50).Value = pJobDetail.TargetLanguage


        lSQLComm.Parameters.Add("@InvoiceRef", SqlDbType.NVarChar, 250).Value = pJobDetail.InvoiceRef

        lSQLComm.Parameters.Add("@ValueNet", SqlDbType.Money).Value = pJobDetail.ValueNet
        lSQLComm.Parameters.Add("@ValueVAT", SqlDbType.Money).Value = pJobDetail.ValueVAT
        lSQLComm.Parameters.Add("@ValueGross", SqlDbType.Money).Value = pJobDetail.ValueGross

        lSQLComm.Parameters.Add("@CostVATRate", SqlDbType.Money).Value = pJobDetail.CostVATRate
        lSQLComm.Parameters.Add("@CostNet", SqlDbType.Money).Value = pJobDetail.CostNet
        lSQLComm.Parameters.Add("@CostVAT", SqlDbType.Money).Value = pJobDetail.CostVAT
        lSQLComm.Parameters.Add("@CostGross", SqlDbType.Money).Value = pJobDetail.CostGross


        lSQLComm.Parameters.Add("@CostPaymentMethod", SqlDbType.NChar, 1).Value = pJobDetail.CostPaymentMethod
        lSQLComm.Parameters.Add("@CostPaymentRef", SqlDbType.NVarChar, 50).Value = pJobDetail.CostPaymentRef
        lSQLComm.Parameters.Add("@CostPaymentStatus", SqlDbType.NChar, 1).Value = pJobDetail.CostPaymentStatus
        lSQLComm.Parameters.Add("@CostInvoiceRef", SqlDbType.NVarChar, 50).Value = pJobDetail.CostInvoiceRef

        ' A TranslatorID equal to Nothing is sent as SQL NULL rather than as text. Any other value
        ' goes as NVarChar of at most 10 characters.
        If pJobDetail.TranslatorID = Nothing Then
            lSQLComm.Parameters.Add("@TranslatorID", SqlDbType.NVarChar, 10).Value = System.DBNull.Value
        Else
            lSQLComm.Parameters.Add("@TranslatorID", SqlDbType.NVarChar, 10).Value = pJobDetail.TranslatorID
        End If
        ' Each optional date is first added as DBNull and replaced below only when set. In VB,
        ' comparing a Date with Nothing compares it with DateTime.MinValue, so an unset date is
        ' stored as NULL. Sending it as a value would fail, because SQL datetime cannot hold years
        ' before 1753.
        lSQLComm.Parameters.Add("@DateToTranslator", SqlDbType.DateTime).Value = System.DBNull.Value
        lSQLComm.Parameters.Add("@DateFromTranslator", SqlDbType.DateTime).Value = System.DBNull.Value
        lSQLComm.Parameters.Add("@CostPaymentDate", SqlDbType.DateTime).Value = System.DBNull.Value
        lSQLComm.Parameters.Add("@CostBankedDate", SqlDbType.DateTime).Value = System.DBNull.Value

        ' IndexOf finds the parameter added above by name, so only its Value changes and its
        ' DateTime type stays. For example, a set DateToTranslator replaces the NULL, while a
        ' default Date leaves the NULL in place.
        If pJobDetail.DateToTranslator <> Nothing Then lSQLComm.Parameters(lSQLComm.Parameters.IndexOf("@DateToTranslator")).Value = pJobDetail.DateToTranslator
        If pJobDetail.DateFromTranslator <> Nothing Then lSQLComm.Parameters(lSQLComm.Parameters.IndexOf("@DateFromTranslator")).Value = pJobDetail.DateFromTranslator
        If pJobDetail.CostPaymentDate <> Nothing Then lSQLComm.Parameters(lSQLComm.Parameters.IndexOf("@CostPaymentDate")).Value = pJobDetail.CostPaymentDate
        If pJobDetail.CostBankedDate <> Nothing Then lSQLComm.Parameters(lSQLComm.Parameters.IndexOf("@CostBankedDate")).Value = pJobDetail.CostBankedDate

        ' CostInvoiceDate follows the same NULL-then-overwrite rule as the four dates above, and
        ' InvoiceDate does the same a few lines further down.
        lSQLComm.Parameters.Add("@CostInvoiceDate", SqlDbType.DateTime).Value = System.DBNull.Value
        If pJobDetail.CostInvoiceDate <> Nothing Then lSQLComm.Parameters(lSQLComm.Parameters.IndexOf("@CostInvoiceDate")).Value = pJobDetail.CostInvoiceDate

        lSQLComm.Parameters.Add("@InvoiceRef2", SqlDbType.NVarChar, 250).Value = pJobDetail.InvoiceRef2

        lSQLComm.Parameters.Add("@InvoiceDate", SqlDbType.DateTime).Value = System.DBNull.Value
        If pJobDetail.InvoiceDate <> Nothing Then lSQLComm.Parameters(lSQLComm.Parameters.IndexOf("@InvoiceDate")).Value = pJobDetail.InvoiceDate

        ' Quantity and VATRate are sent as Decimal, while prices and minimums go as Money.
        lSQLComm.Parameters.Add("@Quantity", SqlDbType.Decimal).Value = pJobDetail.Quantity
        lSQLComm.Parameters.Add("@UnitPrice", SqlDbType.Money).Value = pJobDetail.UnitPrice
        lSQLComm.Parameters.Add("@VATRate", SqlDbType.Decimal).Value = pJobDetail.VATRate

        lSQLComm.Parameters.Add("@PrintLine", SqlDbType.Bit).Value = pJobDetail.PrintLine
        lSQLComm.Parameters.Add("@PrintMonthName", SqlDbType.Bit).Value = pJobDetail.PrintMonthName
        lSQLComm.Parameters.Add("@ProductCode", SqlDbType.NVarChar, 20).Value = pJobDetail.ProductCode
        lSQLComm.Parameters.Add("@StaffID", SqlDbType.NVarChar, 10).Value = pJobDetail.StaffID

        lSQLComm.Parameters.Add("@MinimumCharge", SqlDbType.Money).Value = pJobDetail.MinimumCharge
        lSQLComm.Parameters.Add("@MinimumCost", SqlDbType.Money).Value = pJobDetail.MinimumCost
        lSQLComm.Parameters.Add("@CostUnitPrice", SqlDbType.Money).Value = pJobDetail.CostUnitPrice
        ' The sale and base currency codes come from the arguments, not from pJobDetail, while the
        ' cost currency comes from the detail itself. All three are NChar(3).
        lSQLComm.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = pISOCurrencyCode
        lSQLComm.Parameters.Add("@CostISOCurrencyCode", SqlDbType.NChar, 3).Value = pJobDetail.CostISOCurrencyCode

        lSQLComm.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = pBaseISOCurrencyCode
        lSQLComm.Parameters.Add("@CategoryID", SqlDbType.NVarChar, 10).Value = pJobDetail.CategoryID

        lSQLComm.Parameters.Add("@StockBranchID", SqlDbType.Int).Value = pJobDetail.StockBranchID
        lSQLComm.Parameters.Add("@TaxIncludedInSellingPrice", SqlDbType.Bit).Value = pJobDetail.TaxIncludedInSellingPrice

        ' A new transaction is begun only on a connection this method opened. A caller-supplied
        ' connection is used as it stands.
        Try
            If lCloseDBConn Then
                pSQLConn.Open()
                pSqlTrans = pSQLConn.BeginTransaction
            End If

            ' On a caller's connection, pSqlTrans is whatever the caller passed, and the command
            ' runs under it, or under no transaction if they passed Nothing.
            lSQLComm.Transaction = pSqlTrans
            lSQLComm.ExecuteNonQuery()

            ' The update and both file calls get the same connection and transaction. When this
            ' method owns the transaction, a failure in any of the three rolls back all of them
            ' together.
            DeleteJobFiles(pSQLConn,
                           pSqlTrans,
                           0,
                           pJobDetail.ID)

            AddJobFiles(pSQLConn,
                        pSqlTrans,
                        "Out",
                        0,
                        pJobDetail.ID,
                        pJobDetail.FilesOut,
                        pTypeOfJob)

            ' The commit happens only when this method began the transaction. On a caller's
            ' transaction, the work stays pending until the caller commits.
            If lCloseDBConn Then pSqlTrans.Commit()

        Catch lEX As Exception

            ' pSqlTrans is still Nothing if Open or BeginTransaction threw, hence the check. The
            ' exception is reported but not rethrown, so the function still returns pJobDetail and
            ' the caller cannot tell from the result that the update failed. With a caller-owned
            ' transaction, no rollback happens here.
            If lCloseDBConn AndAlso pSqlTrans IsNot Nothing Then pSqlTrans.Rollback()

            UnhandledExceptionHandler(lEX,
                                      "",
                                      gDebug,
                                      True,
                                      gUser.ID,
                                      gAppName,
                                      gAppVersionMajor & "." & gAppVersionMinor,
                                      gCompanyName,
                                      Nothing,
                                      gSMTPServer,
                                      gSMTPServerPort,
                                      gSMTPServerUseSSL,
                                      gEmailUserName,
                                      gEmailPassword)

        Finally


            ' pSQLConn and pSqlTrans are ByVal, so setting them to Nothing only clears the local
            ' copies and the caller's variables keep their references.
            If lCloseDBConn Then
                pSQLConn.Close()
                pSQLConn.Dispose()
                pSQLConn = Nothing
                If pSqlTrans IsNot Nothing Then pSqlTrans.Dispose()
                pSqlTrans = Nothing
            End If

            ' The command is disposed on every path, whoever owns the connection.
            lSQLComm.Dispose()
            lSQLComm = Nothing
        End Try

        Return pJobDetail

    End Function

    ''' <summary>
    ''' Reads all detail rows of one section from uspReadJobDetails and gives each one its file list
    ''' from ReadJobFiles. Errors are reported and swallowed, so the caller gets the rows read
    ''' before a failure, which may be an empty list.
    ''' </summary>
    Public Function ReadJobDetails(ByVal pSQLConn As SqlConnection,
                                   ByVal pSectionID As Integer,
                                   ByVal pTypeOfJob As Char) As List(Of JobDetail)


        Dim lCloseDBConn As Boolean

        ' The connection is created and later closed only when the caller passes none. A caller's
        ' connection must already be open, because it is not opened here.
        If pSQLConn Is Nothing Then
            lCloseDBConn = True
            pSQLConn = New SqlConnection(gConn)
        End If

        Dim lSQLComm As SqlCommand
        lSQLComm = pSQLConn.CreateCommand


        lSQLComm.Parameters.Add("@JobSectionID", SqlDbType.Int).Value = pSectionID
        lSQLComm.CommandText = "uspReadJobDetails"
        lSQLComm.CommandType = CommandType.StoredProcedure

        Dim lJobDetails As New List(Of JobDetail)
        Dim dr As SqlDataReader

        Try

            If lCloseDBConn Then
                pSQLConn.Open()
            End If
            ' Columns are read by ordinal, so the column order of uspReadJobDetails is part of the
            ' contract. Ordinal 1 holds the ID, ordinals 2 to 40 map to fixed properties, and
            ' ordinal 0 is not read.
            dr = lSQLComm.ExecuteReader()

            Do While dr.Read

                ' A new JobDetail is built for each row, so no value carries over from the
                ' previous row. For most NULL columns the property is set to Nothing explicitly,
                ' the default of its type.
                Dim lJobDetail As New JobDetail

                If Not dr.IsDBNull(1) Then lJobDetail.ID = dr.GetInt32(1)
                If Not dr.IsDBNull(2) Then
                    lJobDetail.Status = dr.GetString(2)
                Else
                    lJobDetail.Status = Nothing
                End If
                If Not dr.IsDBNull(3) Then
                    lJobDetail.Instructions = dr.GetString(3)
                Else
                    lJobDetail.Instructions = Nothing
                End If
                If Not dr.IsDBNull(4) Then
                    lJobDetail.SourceLanguage = dr.GetString(4)
                Else
                    lJobDetail.SourceLanguage = Nothing
                End If

                If Not dr.IsDBNull(5) Then
                    lJobDetail.TargetLanguage = dr.GetString(5)
                Else
                    lJobDetail.TargetLanguage = Nothing
                End If

                If Not dr.IsDBNull(6) Then
                    lJobDetail.TranslatorID = dr.GetString(6)
                Else
                    lJobDetail.TranslatorID = Nothing
                End If

                If Not dr.IsDBNull(7) Then
                    lJobDetail.DateToTranslator = dr.GetDateTime(7)
                Else
                    lJobDetail.DateToTranslator = Nothing
                End If

                If Not dr.IsDBNull(8) Then
                    lJobDetail.DateFromTranslator = dr.GetDateTime(8)
                Else
                    lJobDetail.DateFromTranslator = Nothing
                End If

                If Not dr.IsDBNull(9) Then
                    lJobDetail.InvoiceRef = dr.GetString(9)
                Else
                    lJobDetail.InvoiceRef = Nothing
                End If

                If Not dr.IsDBNull(10) Then
                    ' Money columns are read with GetSqlMoney and assigned as returned.
                    ' ReadJobPayments, by contrast, takes .Value from the same kind of column.
                    lJobDetail.ValueNet = dr.GetSqlMoney(10)
                Else
                    lJobDetail.ValueNet = Nothing
                End If
                If Not dr.IsDBNull(11) Then
                    lJobDetail.ValueVAT = dr.GetSqlMoney(11)
                Else
                    lJobDetail.ValueVAT = Nothing
                End If
                If Not dr.IsDBNull(12) Then
                    lJobDetail.ValueGross = dr.GetSqlMoney(12)
                Else
                    lJobDetail.ValueGross = Nothing
                End If

                If Not dr.IsDBNull(13) Then
                    lJobDetail.CostNet = dr.GetSqlMoney(13)
                Else
                    lJobDetail.CostNet = Nothing
                End If
                If Not dr.IsDBNull(14) Then
                    lJobDetail.CostVAT = dr.GetSqlMoney(14)
                Else
                    lJobDetail.CostVAT = Nothing
                End If
                If Not dr.IsDBNull(15) Then
                    lJobDetail.CostGross = dr.GetSqlMoney(15)
                Else
                    lJobDetail.CostGross = Nothing
                End If
                If Not dr.IsDBNull(16) Then
                    lJobDetail.CostPaymentMethod = dr.GetString(16)
                Else
                    lJobDetail.CostPaymentMethod = Nothing
                End If
                If Not dr.IsDBNull(17) Then
                    lJobDetail.CostPaymentRef = dr.GetString(17)
                Else
                    lJobDetail.CostPaymentRef = Nothing
                End If
                If Not dr.IsDBNull(18) Then
                    lJobDetail.CostPaymentDate = dr.GetDateTime(18)
                Else
                    lJobDetail.CostPaymentDate = Nothing
                End If

                If Not dr.IsDBNull(19) Then
                    lJobDetail.CostPaymentStatus = dr.GetString(19)
                Else
                    lJobDetail.CostPaymentStatus = Nothing
                End If

                If Not dr.IsDBNull(20) Then
                    lJobDetail.CostInvoiceDate = dr.GetDateTime(20)
                Else
                    lJobDetail.CostInvoiceDate = Nothing
                End If

                If Not dr.IsDBNull(21) Then
                    lJobDetail.CostInvoiceRef = dr.GetString(21)
                Else
                    lJobDetail.CostInvoiceRef = Nothing
                End If

                If Not dr.IsDBNull(22) Then
                    lJobDetail.InvoiceRef2 = dr.GetString(22)
                Else
                    lJobDetail.InvoiceRef2 = Nothing
                End If

                If Not dr.IsDBNull(23) Then
                    lJobDetail.InvoiceDate = dr.GetDateTime(23)
                Else
                    lJobDetail.InvoiceDate = Nothing
                End If

                If Not dr.IsDBNull(24) Then
                    ' GetDecimal needs the column to be decimal or numeric in SQL. Another SQL
                    ' type, such as float, makes the read throw and ends the loop.
                    lJobDetail.Quantity = dr.GetDecimal(24)
                Else
                    lJobDetail.Quantity = Nothing
                End If

                If Not dr.IsDBNull(25) Then
                    lJobDetail.UnitPrice = dr.GetSqlMoney(25)
                Else
                    lJobDetail.UnitPrice = Nothing
                End If

                If Not dr.IsDBNull(26) Then
                    lJobDetail.VATRate = dr.GetDecimal(26)
                Else
                    lJobDetail.VATRate = Nothing
                End If

                If Not dr.IsDBNull(27) Then
                    lJobDetail.PrintLine = dr.GetBoolean(27)
                Else
                    lJobDetail.PrintLine = Nothing
                End If

                If Not dr.IsDBNull(28) Then
                    lJobDetail.PrintMonthName = dr.GetBoolean(28)
                Else
                    lJobDetail.PrintMonthName = Nothing
                End If

                If Not dr.IsDBNull(29) Then
                    lJobDetail.ProductCode = dr.GetString(29)
                Else
                    lJobDetail.ProductCode = Nothing
                End If

                If Not dr.IsDBNull(30) Then
                    lJobDetail.StaffID = dr.GetString(30)
                Else
                    lJobDetail.StaffID = Nothing
                End If

                If Not dr.IsDBNull(31) Then
                    lJobDetail.StockItem = dr.GetBoolean(31)
                Else
                    lJobDetail.StockItem = Nothing
                End If

                ' CostVATRate is read at ordinal 32, after StockItem, even though the update sends
                ' it next to the cost values. The read order follows the procedure's result set,
                ' not the parameter order.
                If Not dr.IsDBNull(32) Then
                    lJobDetail.CostVATRate = dr.GetDecimal(32)
                Else
                    lJobDetail.CostVATRate = Nothing
                End If

                If Not dr.IsDBNull(33) Then
                    lJobDetail.MinimumCharge = dr.GetSqlMoney(33)
                Else
                    lJobDetail.MinimumCharge = Nothing
                End If

                If Not dr.IsDBNull(34) Then
                    lJobDetail.MinimumCost = dr.GetSqlMoney(34)
                Else
                    lJobDetail.MinimumCost = Nothing
                End If
                If Not dr.IsDBNull(35) Then
                    lJobDetail.CostUnitPrice = dr.GetSqlMoney(35)
                Else
                    lJobDetail.CostUnitPrice = Nothing
                End If


                If Not dr.IsDBNull(36) Then
                    lJobDetail.CostISOCurrencyCode = dr.GetString(36)
                Else
                    lJobDetail.CostISOCurrencyCode = Nothing
                End If

                If Not dr.IsDBNull(37) Then
                    lJobDetail.CategoryID = dr.GetString(37)
                Else
                    lJobDetail.CategoryID = Nothing
                End If

                ' StockBranchID has no Else branch, so a NULL leaves it at whatever a new
                ' JobDetail holds.
                If Not dr.IsDBNull(38) Then
                    lJobDetail.StockBranchID = dr.GetInt32(38)
                End If

                If Not dr.IsDBNull(39) Then
                    lJobDetail.CostBankedDate = dr.GetDateTime(39)
                Else
                    lJobDetail.CostBankedDate = Nothing
                End If

                ' A NULL here is treated as tax not included.
                If Not dr.IsDBNull(40) Then
                    lJobDetail.TaxIncludedInSellingPrice = dr.GetBoolean(40)
                Else
                    lJobDetail.TaxIncludedInSellingPrice = False
                End If

                ' Files are read before the ID check below, so even a row that is then dropped
                ' costs a ReadJobFiles call. dr is still open at this point, so if ReadJobFiles
                ' runs a command on pSQLConn, SqlClient requires the connection to allow multiple
                ' active result sets.
                lJobDetail.FilesOut = ReadJobFiles(pSQLConn,
                                                   0,
                                                   lJobDetail.ID)

                ' For an Integer, comparing with Nothing means comparing with 0. A row whose
                ' ordinal 1 is NULL or 0 leaves ID at 0 and is left out, so only rows with a
                ' nonzero ID are returned.
                If lJobDetail.ID <> Nothing Then lJobDetails.Add(lJobDetail)

            Loop
            dr.Close()

        Catch ex As Exception


            ' The exception is reported and not rethrown, so the rows collected so far are still
            ' returned below.
            UnhandledExceptionHandler(ex, "",
                                  gDebug, True,
                  gUser.ID,
                        gAppName,
                        gAppVersionMajor & "." & gAppVersionMinor,
                        gCompanyName, Nothing,
                        gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL,
                        gEmailUserName, gEmailPassword)

        Finally

            ' Only a connection created by this method is closed. A caller's connection stays open
            ' for the next read in the same pass.
            If lCloseDBConn Then
                pSQLConn.Close()
                pSQLConn.Dispose()
                pSQLConn = Nothing
            End If

            lSQLComm.Dispose()
            lSQLComm = Nothing
        End Try

        Return lJobDetails

    End Function


    ''' <summary>
    ''' Reads the sections of one job header from uspReadJobSections and fills each one with its
    ''' details through ReadJobDetails. All the nested reads run on one connection. Errors are
    ''' reported and swallowed, just as in ReadJobDetails.
    ''' </summary>
    Public Function ReadJobSections(ByVal pSQlConn As SqlConnection,
                                    ByVal pJobHeaderId As Integer,
                                    ByVal pTypeOfJob As Char) As List(Of JobSection)

        Dim lCloseDBConn As Boolean

        If pSQlConn Is Nothing Then
            lCloseDBConn = True
            pSQlConn = New SqlConnection(gConn)
        End If

        Dim lSQLComm As SqlCommand
        lSQLComm = pSQlConn.CreateCommand

        lSQLComm.Parameters.Add("@JobHeaderID", SqlDbType.Int).Value = pJobHeaderId
        lSQLComm.CommandText = "uspReadJobSections"
        lSQLComm.CommandType = CommandType.StoredProcedure


        Dim lJobSections As New List(Of JobSection)
        Dim dr As SqlDataReader

        Try

            If lCloseDBConn Then
                pSQlConn.Open()
            End If
            ' Ordinals 0 and 2 to 10 map to JobSection properties, and ordinal 1 is not read. Each
            ' property has only an If, so a NULL column leaves that property as the new JobSection
            ' holds it.
            dr = lSQLComm.ExecuteReader()

            Do While dr.Read

                Dim lJobSection As New JobSection

                If Not dr.IsDBNull(0) Then lJobSection.ID = dr.GetInt32(0)
                If Not dr.IsDBNull(2) Then lJobSection.Narrative = dr.GetString(2)
                If Not dr.IsDBNull(3) Then lJobSection.ClientSectionID = dr.GetInt32(3)
                If Not dr.IsDBNull(4) Then lJobSection.Notes = dr.GetString(4)
                If Not dr.IsDBNull(5) Then lJobSection.Number1 = dr.GetDecimal(5)
                If Not dr.IsDBNull(6) Then lJobSection.Number2 = dr.GetDecimal(6)
                If Not dr.IsDBNull(7) Then lJobSection.Number3 = dr.GetDecimal(7)
                If Not dr.IsDBNull(8) Then lJobSection.Number4 = dr.GetDecimal(8)
                If Not dr.IsDBNull(9) Then lJobSection.Number5 = dr.GetDecimal(9)
                If Not dr.IsDBNull(10) Then lJobSection.Number6 = dr.GetDecimal(10)

                ' Because the open connection is passed on, ReadJobDetails sees a non-Nothing
                ' connection and neither opens nor closes it. ReadJobDetails also handles its own
                ' errors, so a failure there leaves this section with a partial list and this loop
                ' carries on. dr remains open, which again needs a connection allowing multiple
                ' active result sets.
                lJobSection.JobDetails = ReadJobDetails(pSQlConn,
                                                        lJobSection.ID,
                                                        pTypeOfJob)


                ' Sections use the same zero-ID filter as the details, but their details are read
                ' before the filter applies.
                If lJobSection.ID <> Nothing Then lJobSections.Add(lJobSection)

            Loop
            dr.Close()

        Catch ex As Exception


            ' The exception is reported, not rethrown, so the sections collected so far are
            ' returned.
            UnhandledExceptionHandler(ex, "",
                                  gDebug, True,
                  gUser.ID,
                        gAppName,
                        gAppVersionMajor & "." & gAppVersionMinor,
                        gCompanyName, Nothing,
                        gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL,
                        gEmailUserName, gEmailPassword)

        Finally

            If lCloseDBConn Then
                pSQlConn.Close()
                pSQlConn.Dispose()
                pSQlConn = Nothing
            End If

            lSQLComm.Dispose()
            lSQLComm = Nothing
        End Try

        Return lJobSections

    End Function

    ''' <summary>
    ''' Reads every payment of one job header from uspReadJobPayments. Unlike the other readers, it
    ''' adds every row without an ID check and passes failures up to the caller.
    ''' </summary>
    Public Function ReadJobPayments(ByVal pSQLConn As SqlConnection,
                                  ByVal pJobHeaderId As Integer) As List(Of JobPayment)

        Dim lCloseDBConn As Boolean

        If pSQLConn Is Nothing Then
            lCloseDBConn = True
            pSQLConn = New SqlConnection(gConn)
        End If

        Dim lSQLComm As SqlCommand
        lSQLComm = pSQLConn.CreateCommand


        lSQLComm.Parameters.Add("@JobHeaderID", SqlDbType.Int).Value = pJobHeaderId
        lSQLComm.CommandText = "uspReadJobPayments"
        lSQLComm.CommandType = CommandType.StoredProcedure

        Dim lJobPayments As New List(Of JobPayment)
        Dim dr As SqlDataReader

        Try

            If lCloseDBConn Then
                pSQLConn.Open()
            End If
            dr = lSQLComm.ExecuteReader()

            Do While dr.Read

                Dim lJobPayment As New JobPayment

                ' PaymentDate, the amounts, BankedDate and BankAccountID have no Else branch, so a
                ' NULL leaves them at the defaults of a new JobPayment.
                If Not dr.IsDBNull(0) Then lJobPayment.ID = dr.GetInt32(0)
                If Not dr.IsDBNull(1) Then lJobPayment.PaymentDate = dr.GetDateTime(1)

                If Not dr.IsDBNull(2) Then
                    lJobPayment.PaymentStatus = dr.GetString(2)
                Else
                    lJobPayment.PaymentStatus = Nothing
                End If

                If Not dr.IsDBNull(3) Then
                    lJobPayment.PaymentMethod = dr.GetString(3)
                Else
                    lJobPayment.PaymentMethod = Nothing
                End If

                If Not dr.IsDBNull(4) Then
                    lJobPayment.PaymentRef = dr.GetString(4)
                Else
                    lJobPayment.PaymentRef = Nothing
                End If
                ' A NULL currency code falls back to gDefault_ISOCurrencyCode, and the base code
                ' at ordinal 9 does the same. A row with NULL in both ordinals 5 and 9 therefore
                ' reports both sets of amounts in the default currency.
                If Not dr.IsDBNull(5) Then
                    lJobPayment.ISOCurrencyCode = dr.GetString(5)
                Else
                    lJobPayment.ISOCurrencyCode = gDefault_ISOCurrencyCode
                End If
                If Not dr.IsDBNull(6) Then
                    ' .Value turns the SqlMoney into a Decimal. It is read only after the IsDBNull
                    ' check, because taking Value from a null SqlMoney throws.
                    lJobPayment.ValueNet = dr.GetSqlMoney(6).Value
                End If
                If Not dr.IsDBNull(7) Then
                    lJobPayment.ValueVAT = dr.GetSqlMoney(7).Value
                End If
                If Not dr.IsDBNull(8) Then
                    lJobPayment.ValueGross = dr.GetSqlMoney(8).Value
                End If

                If Not dr.IsDBNull(9) Then
                    lJobPayment.BaseISOCurrencyCode = dr.GetString(9)
                Else
                    lJobPayment.BaseISOCurrencyCode = gDefault_ISOCurrencyCode
                End If

                If Not dr.IsDBNull(10) Then
                    lJobPayment.BaseValueNet = dr.GetSqlMoney(10).Value
                End If

                If Not dr.IsDBNull(11) Then
                    lJobPayment.BaseValueVAT = dr.GetSqlMoney(11).Value
                End If

                If Not dr.IsDBNull(12) Then
                    lJobPayment.BaseValueGross = dr.GetSqlMoney(12).Value
                End If

                If Not dr.IsDBNull(13) Then
                    lJobPayment.BankedDate = dr.GetDateTime(13)
                End If

                If Not dr.IsDBNull(14) Then
                    lJobPayment.BankAccountID = dr.GetInt32(14)
                End If

                ' Every row read is added, including one whose ID column is NULL and so keeps ID
                ' at its default.
                lJobPayments.Add(lJobPayment)

            Loop
            dr.Close()

        Catch ex As Exception
            ' Throw with no argument rethrows the original exception with its stack trace. The
            ' Finally block still closes an owned connection before the exception leaves the
            ' method.
            Throw
        Finally

            ' Only a connection created here is closed, both on success and while an exception is
            ' on its way out.
            If lCloseDBConn Then
                pSQLConn.Close()
                pSQLConn.Dispose()
                pSQLConn = Nothing
            End If

            lSQLComm.Dispose()
            lSQLComm = Nothing
        End Try

        Return lJobPayments

    End Function

End Module
