' Reads and writes job detail rows, the files attached to jobs, and job-section specification
' headers and details, each through one SQL Server stored procedure call per row. Every method
' follows the same connection rule: if the caller passes Nothing, the method builds a connection
' from InsightSettings.gConn, opens it, starts its own transaction when it writes, then commits or
' rolls back and disposes everything in Finally; if the caller passes a connection, the method
' neither opens, commits nor closes it. AddJobDetail inserts the detail row, then hands the new ID
' to AddJobFiles on the same connection and transaction. ReadJobSectionSpecDetail sets each
' detail's UpdateType, and UpdateJobSectionSpecDetails later uses that value to decide whether to
' delete the row through DeleteJobSectionSpecDetail or send it to the update procedure. Failures
' are handled in two ways: some methods rethrow, while others pass the exception to
' NorteVo.ErrorHandler and return -1 or the list built so far.
Imports System.Data.SqlClient
Imports System.Text
Imports DevExpress.Utils.Menu

Partial Public Module CommonFormsubs
    ''' <summary>
    ''' Inserts pJobDetail through uspInsertJobDetail, writes the new identity back into the same
    ''' object, stores its FilesOut list, and returns that same object. The sale currency and base
    ''' currency come from the arguments, but the cost currency comes from pJobDetail. When the
    ''' caller supplies the connection, it must already be open and pSqlTrans must be its active
    ''' transaction. Any exception is rethrown after an owned transaction is rolled back.
    ''' </summary>
    Public Function AddJobDetail(pSQLConn As SqlConnection, ByVal pSqlTrans As SqlTransaction, ByVal pJobDetail As JobDetail, ByVal pType As String, ByVal pJobSectionID As Integer, ByVal pISOCurrencyCode As String, pBaseISOCurrencyCode As String) As JobDetail
        ' True only when this method created the connection; it alone decides whether the method
        ' opens, begins, commits, rolls back and disposes.
        Dim bOwnsConnection As Boolean
        If pSQLConn Is Nothing Then
            bOwnsConnection = True
            pSQLConn = New SqlConnection(InsightSettings.gConn)
        End If
        Dim mComm As SqlCommand = pSQLConn.CreateCommand
        ' This parameter is added before CommandText is set, which is harmless because stored
        ' procedure parameters are matched by name, not by position.
        mComm.Parameters.Add("@JobSectionID", SqlDbType.Int).Value = pJobSectionID
        mComm.CommandText = "uspInsertJobDetail"
        mComm.CommandType = CommandType.StoredProcedure
        mComm.Parameters.Add("@Status", SqlDbType.NChar, 1).Value = pJobDetail.Status
        mComm.Parameters.Add("@Instructions", SqlDbType.NVarChar, 2048).Value = pJobDetail.Instructions
        mComm.Parameters.Add("@SourceLanguage", SqlDbType.NVarChar, 50).Value = pJobDetail.SourceLanguage
        mComm.Parameters.Add("@TargetLanguage", SqlDbType.NVarChar, 50).Value = pJobDetail.TargetLanguage
        mComm.Parameters.Add("@InvoiceRef", SqlDbType.NVarChar, 250).Value = pJobDetail.InvoiceRef
        mComm.Parameters.Add("@ValueNet", SqlDbType.Money).Value = pJobDetail.ValueNet
        mComm.Parameters.Add("@ValueVAT", SqlDbType.Money).Value = pJobDetail.ValueVAT
        mComm.Parameters.Add("@ValueGross", SqlDbType.Money).Value = pJobDetail.ValueGross
        mComm.Parameters.Add("@CostNet", SqlDbType.Money).Value = pJobDetail.CostNet
        mComm.Parameters.Add("@CostVATRate", SqlDbType.Decimal).Value = pJobDetail.CostVATRate

        mComm.Parameters.Add("@CostVAT", SqlDbType.Money).Value = pJobDetail.CostVAT
        mComm.Parameters.Add("@CostGross", SqlDbType.Money).Value = pJobDetail.CostGross
        mComm.Parameters.Add("@CostPaymentMethod", SqlDbType.NChar, 1).Value = pJobDetail.CostPaymentMethod
        mComm.Parameters.Add("@CostPaymentRef", SqlDbType.NVarChar, 50).Value = pJobDetail.CostPaymentRef
        mComm.Parameters.Add("@CostPaymentStatus", SqlDbType.NChar, 1).Value = pJobDetail.CostPaymentStatus
        mComm.Parameters.Add("@CostInvoiceRef", SqlDbType.NVarChar, 50).Value = pJobDetail.CostInvoiceRef
        ' Filled by the procedure and read after execution to set pJobDetail.ID.
        mComm.Parameters.Add("@Identity", SqlDbType.Int).Direction = ParameterDirection.Output
        ' In VB, = Nothing compares against the type's default value, so an unset TranslatorID
        ' (and, for a String, an empty one) is sent as NULL.
        If pJobDetail.TranslatorID = Nothing Then
            mComm.Parameters.Add("@TranslatorID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            mComm.Parameters.Add("@TranslatorID", SqlDbType.NVarChar, 10).Value = pJobDetail.TranslatorID
        End If
        ' DateTime.MinValue marks "no date". Each date parameter starts as DBNull and is
        ' overwritten only for a real date, because MinValue (year 1) is also below the lowest
        ' value SQL Server's datetime type can hold.
        mComm.Parameters.Add("@CostPaymentDate", SqlDbType.DateTime).Value = DBNull.Value
        If pJobDetail.CostPaymentDate <> System.DateTime.MinValue Then
            mComm.Parameters(mComm.Parameters.IndexOf("@CostPaymentDate")).Value = pJobDetail.CostPaymentDate
        End If
        mComm.Parameters.Add("@CostBankedDate", SqlDbType.DateTime).Value = DBNull.Value
        If pJobDetail.CostBankedDate <> System.DateTime.MinValue Then
            mComm.Parameters(mComm.Parameters.IndexOf("@CostBankedDate")).Value = pJobDetail.CostBankedDate
        End If
        mComm.Parameters.Add("@DateToTranslator", SqlDbType.DateTime).Value = DBNull.Value
        If pJobDetail.DateToTranslator <> System.DateTime.MinValue Then
            mComm.Parameters(mComm.Parameters.IndexOf("@DateToTranslator")).Value = pJobDetail.DateToTranslator
        End If
        mComm.Parameters.Add("@DateFromTranslator", SqlDbType.DateTime).Value = DBNull.Value
        If pJobDetail.DateFromTranslator <> System.DateTime.MinValue Then
            mComm.Parameters(mComm.Parameters.IndexOf("@DateFromTranslator")).Value = pJobDetail.DateFromTranslator
        End If
        mComm.Parameters.Add("@CostInvoiceDate", SqlDbType.DateTime).Value = DBNull.Value
        If pJobDetail.CostInvoiceDate <> System.DateTime.MinValue Then
            mComm.Parameters(mComm.Parameters.IndexOf("@CostInvoiceDate")).Value = pJobDetail.CostInvoiceDate
        End If
        mComm.Parameters.Add("@InvoiceRef2", SqlDbType.NVarChar, 250).Value = pJobDetail.InvoiceRef2
        mComm.Parameters.Add("@InvoiceDate", SqlDbType.DateTime).Value = DBNull.Value
        If pJobDetail.InvoiceDate <> System.DateTime.MinValue Then
            mComm.Parameters(mComm.Parameters.IndexOf("@InvoiceDate")).Value = pJobDetail.InvoiceDate
        End If
        mComm.Parameters.Add("@Quantity", SqlDbType.Decimal).Value = pJobDetail.Quantity
        mComm.Parameters.Add("@UnitPrice", SqlDbType.Money).Value = pJobDetail.UnitPrice
        mComm.Parameters.Add("@VATRate", SqlDbType.Decimal).Value = pJobDetail.VATRate
        mComm.Parameters.Add("@PrintLine", SqlDbType.Bit).Value = pJobDetail.PrintLine
        mComm.Parameters.Add("@PrintMonthName", SqlDbType.Bit).Value = pJobDetail.PrintMonthName
        ' The same = Nothing test as for TranslatorID: a default or blank ProductCode is sent as
        ' NULL.
        If pJobDetail.ProductCode = Nothing Then
            mComm.Parameters.Add("@ProductCode", SqlDbType.NVarChar, 20).Value = DBNull.Value
        Else
            mComm.Parameters.Add("@ProductCode", SqlDbType.NVarChar, 20).Value = pJobDetail.ProductCode
        End If
        mComm.Parameters.Add("@StaffID", SqlDbType.NVarChar, 10).Value = pJobDetail.StaffID
        mComm.Parameters.Add("@MinimumCharge", SqlDbType.Money).Value = pJobDetail.MinimumCharge
        mComm.Parameters.Add("@MinimumCost", SqlDbType.Money).Value = pJobDetail.MinimumCost
        mComm.Parameters.Add("@CostUnitPrice", SqlDbType.Money).Value = pJobDetail.CostUnitPrice
        mComm.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = pISOCurrencyCode
        mComm.Parameters.Add("@CostISOCurrencyCode", SqlDbType.NChar, 3).Value = pJobDetail.CostISOCurrencyCode
        mComm.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = pBaseISOCurrencyCode
        mComm.Parameters.Add("@CategoryID", SqlDbType.NVarChar, 10).Value = pJobDetail.CategoryID
        mComm.Parameters.Add("@StockBranchID", SqlDbType.Int).Value = pJobDetail.StockBranchID
        mComm.Parameters.Add("@TaxIncludedInSellingPrice", SqlDbType.Bit).Value = pJobDetail.TaxIncludedInSellingPrice
        Dim nResp As Integer
        Try
            ' A caller-supplied connection is used as it is; the command still needs the caller's
            ' transaction, because SqlClient rejects commands on a connection that has a pending
            ' transaction unless the command carries it.
            If bOwnsConnection Then
                pSQLConn.Open()
                pSqlTrans = pSQLConn.BeginTransaction
            End If
            mComm.Transaction = pSqlTrans
            nResp = mComm.ExecuteNonQuery()
            ' ExecuteNonQuery returns the number of affected rows, or -1 when none is reported.
            ' Any value below 1 is raised as a failure so that the Catch block rolls back an owned
            ' transaction.
            If nResp < 1 Then
                Throw New Exception("Record Not Added - Response Code " & nResp.ToString)
            End If
            ' The ID must be known before the files are stored, since each file row is linked to
            ' this detail.
            pJobDetail.ID = CType(mComm.Parameters("@Identity").Value, Integer)

            ' The files are stored with file type "Out" and header ID 0, which AddJobFiles sends
            ' as NULL, so they are tied only to this detail row.
            AddJobFiles(pSQLConn, pSqlTrans, "Out", 0, pJobDetail.ID, pJobDetail.FilesOut, pType)

            If bOwnsConnection Then
                pSqlTrans.Commit()
            End If
        Catch ex As Exception
            ' A caller's transaction is never rolled back here; the rethrow leaves that decision
            ' to the caller.
            If bOwnsConnection Then
                If pSqlTrans IsNot Nothing Then pSqlTrans.Rollback()
            End If
            Throw
        Finally
            ' Clearing the parameters only resets this method's local copies, because they are
            ' passed ByVal; the caller's connection object is untouched when it was supplied.
            If bOwnsConnection Then
                pSQLConn.Close()
                pSQLConn.Dispose()
                pSQLConn = Nothing
                If pSqlTrans IsNot Nothing Then pSqlTrans.Dispose()
                pSqlTrans = Nothing
            End If
            mComm.Dispose()
            mComm = Nothing
        End Try
        Return pJobDetail
    End Function
    ''' <summary>
    ''' Returns the file rows selected by uspReadJobFiles. A header or detail ID of 0 is sent as
    ''' NULL, so a caller can filter by either key. No transaction is attached, so a caller's
    ''' connection with a pending transaction would make ExecuteReader throw.
    ''' </summary>
    Public Function ReadJobFiles(pSQLConn As SqlConnection, pJobHeaderID As Integer, pJobDetailID As Integer) As List(Of JobFiles)
        Dim bOwnsConnection As Boolean
        If pSQLConn Is Nothing Then
            bOwnsConnection = True
            pSQLConn = New SqlConnection(InsightSettings.gConn)
        End If
        Dim mComm As SqlCommand = pSQLConn.CreateCommand
        If pJobHeaderID = 0 Then
            mComm.Parameters.Add("@JobHeaderID", SqlDbType.Int).Value = DBNull.Value
        Else
            mComm.Parameters.Add("@JobHeaderID", SqlDbType.Int).Value = pJobHeaderID
        End If
        If pJobDetailID = 0 Then
            mComm.Parameters.Add("@JobDetailID", SqlDbType.Int).Value = DBNull.Value
        Else
            mComm.Parameters.Add("@JobDetailID", SqlDbType.Int).Value = pJobDetailID
        End If
        mComm.CommandText = "uspReadJobFiles"
        mComm.CommandType = CommandType.StoredProcedure
        Dim mlist As New List(Of JobFiles)
        Try
            If bOwnsConnection Then pSQLConn.Open()
            ' Columns are read by position as ID, FileType, FileName and FullFilePath. A NULL
            ' column leaves that property at its default.
            Dim reader As SqlDataReader = mComm.ExecuteReader()
            While reader.Read()
                Dim mjob As New JobFiles
                If Not (reader.IsDBNull(0)) Then
                    mjob.ID = reader.GetInt32(0)
                End If
                If Not (reader.IsDBNull(1)) Then
                    mjob.FileType = reader.GetString(1)
                End If
                If Not (reader.IsDBNull(2)) Then
                    mjob.FileName = reader.GetString(2)
                End If
                If Not (reader.IsDBNull(3)) Then
                    mjob.FullFilePath = reader.GetString(3)
                End If
                mlist.Add(mjob)
            End While
            reader.Close()
        Catch ex As Exception
            ' After the handler runs, the list built so far is returned, so an error can look like
            ' a short or empty result.
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", InsightSettings.gDebug, True, InsightSettings.gUser.ID, InsightSettings.gAppName, InsightSettings.gAppVersionMajor & "." & InsightSettings.gAppVersionMinor, InsightSettings.gCompanyName, Nothing, InsightSettings.gSMTPServer, InsightSettings.gSMTPServerPort, InsightSettings.gSMTPServerUseSSL, InsightSettings.gEmailUserName, InsightSettings.gEmailPassword)
        Finally
            If bOwnsConnection Then
                pSQLConn.Close()
                pSQLConn.Dispose()
                pSQLConn = Nothing
            End If
            mComm.Dispose()
            mComm = Nothing
        End Try
        Return mlist
    End Function
    Public Function DeleteJobFiles(pSQLConn As SqlConnection, pSqlTrans As SqlTransaction, pjobHeaderId As Integer, ByVal pJobDetailID As Integer) As Integer
        Dim bOwnsConnection As Boolean
        If pSQLConn Is Nothing Then
            bOwnsConnection = True
            pSQLConn = New SqlConnection(InsightSettings.gConn)
        End If
        Dim mComm As SqlCommand = pSQLConn.CreateCommand
        If pjobHeaderId = 0 Then
            mComm.Parameters.Add("@JobHeaderID", SqlDbType.Int).Value = DBNull.Value
        Else
            mComm.Parameters.Add("@JobHeaderID", SqlDbType.Int).Value = pjobHeaderId
        End If
        If pJobDetailID = 0 Then
            mComm.Parameters.Add("@JobDetailID", SqlDbType.Int).Value = DBNull.Value
        Else
            mComm.Parameters.Add("@JobDetailID", SqlDbType.Int).Value = pJobDetailID
        End If
        mComm.CommandText = "uspDeleteJobFiles"
        mComm.CommandType = CommandType.StoredProcedure
        Try
            If bOwnsConnection Then
                pSQLConn.Open()
                pSqlTrans = pSQLConn.BeginTransaction
            End If
            mComm.Transaction = pSqlTrans
            mComm.ExecuteNonQuery()
            ' Only an owned transaction is committed here; a caller's transaction stays open for
            ' the caller to finish.
            If bOwnsConnection Then pSqlTrans.Commit()
        Catch ex As Exception
            If bOwnsConnection Then
                If pSqlTrans IsNot Nothing Then pSqlTrans.Rollback()
            End If
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", InsightSettings.gDebug, True, InsightSettings.gUser.ID, InsightSettings.gAppName, InsightSettings.gAppVersionMajor & "." & InsightSettings.gAppVersionMinor, InsightSettings.gCompanyName, Nothing, InsightSettings.gSMTPServer, InsightSettings.gSMTPServerPort, InsightSettings.gSMTPServerUseSSL, InsightSettings.gEmailUserName, InsightSettings.gEmailPassword)
            Return -1
        Finally
            If bOwnsConnection Then
                pSQLConn.Close()
                pSQLConn.Dispose()
                pSQLConn = Nothing
                If pSqlTrans IsNot Nothing Then pSqlTrans.Dispose()
                pSqlTrans = Nothing
            End If
            mComm.Dispose()
            mComm = Nothing
        End Try
        Return 0
    End Function
    ''' <summary>
    ''' Inserts one uspInsertJobFile row per entry in pFiles, reusing one command. Every row is
    ''' stored with pFileType, not the entry's own FileType. A Nothing or empty list makes no calls,
    ''' although an owned transaction is still opened and committed. Exceptions go to the error
    ''' handler and are not rethrown, so the caller, including AddJobDetail, carries on.
    ''' </summary>
    Public Sub AddJobFiles(ByVal pSQLConn As SQLConnection, ByVal pSQlTrans As SQLTransaction, ByVal pFileType As String, ByVal pJobHeaderID As Integer, ByVal pJobDetailID As Integer, ByVal pFiles As List(Of JobFiles), ByVal pTypeofJob As String)
        Dim bOwnsConnection As Boolean
        If pSQLConn Is Nothing Then
            bOwnsConnection = True
            pSQLConn = New SqlConnection(InsightSettings.gConn)
        End If
        Dim mComm As SqlCommand = pSQLConn.CreateCommand
        mComm.CommandText = "uspInsertJobFile"
        mComm.CommandType = CommandType.StoredProcedure
        Try
            If bOwnsConnection Then
                pSQLConn.Open()
                pSQlTrans = pSQLConn.BeginTransaction
            End If
            mComm.Transaction = pSQlTrans
            If Not pFiles Is Nothing Then
                If pFiles.Count > 0 Then
                    For Each doc As JobFiles In pFiles
                        ' The parameters are rebuilt for each file so that each execution sends
                        ' only this file's values.
                        mComm.Parameters.Clear()
                        mComm.Parameters.Add("@FileType", SqlDbType.NVarChar, 10).Value = pFileType
                        ' The zero-to-NULL rule lets a file belong to a job header, a job detail,
                        ' or both.
                        If pJobHeaderID = 0 Then
                            mComm.Parameters.Add("@JobHeaderID", SqlDbType.Int).Value = DBNull.Value
                        Else
                            mComm.Parameters.Add("@JobHeaderID", SqlDbType.Int).Value = pJobHeaderID
                        End If
                        If pJobDetailID = 0 Then
                            mComm.Parameters.Add("@JobDetailID", SqlDbType.Int).Value = DBNull.Value
                        Else
                            mComm.Parameters.Add("@JobDetailID", SqlDbType.Int).Value = pJobDetailID
                        End If
                        mComm.Parameters.Add("@FileName", SqlDbType.NVarChar, 100).Value = doc.FileName
                        mComm.Parameters.Add("@FullFilePath", SqlDbType.NVarChar, 255).Value = doc.FullFilePath
                        mComm.ExecuteNonQuery()
                    Next
                End If
            End If
            If bOwnsConnection Then
                pSQlTrans.Commit()
            End If
        Catch ex As Exception
            If bOwnsConnection Then
                If pSQlTrans IsNot Nothing Then pSQlTrans.Rollback()
            End If
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", InsightSettings.gDebug, True, InsightSettings.gUser.ID, InsightSettings.gAppName, InsightSettings.gAppVersionMajor & "." & InsightSettings.gAppVersionMinor, InsightSettings.gCompanyName, Nothing, InsightSettings.gSMTPServer, InsightSettings.gSMTPServerPort, InsightSettings.gSMTPServerUseSSL, InsightSettings.gEmailUserName, InsightSettings.gEmailPassword)
        Finally
            If bOwnsConnection Then
                pSQLConn.Close()
                pSQLConn.Dispose()
                pSQLConn = Nothing
                If pSQlTrans IsNot Nothing Then pSQlTrans.Dispose()
                pSQlTrans = Nothing
            End If
            mComm.Dispose()
            mComm = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Returns the spec headers for one job section. Each header's JobSectionID is taken from the
    ''' argument, and NULL narrative or notes become "" so callers never see Nothing in those
    ''' fields. Unlike ReadJobFiles, errors are rethrown.
    ''' </summary>
    Public Function ReadJobSectionSpecHeaders(pSQLConn As SqlConnection, ByVal pJobSectionID As Integer) As List(Of JobSectionSpecHeader)
        Dim bOwnsConnection As Boolean
        If pSQLConn Is Nothing Then
            bOwnsConnection = True
            pSQLConn = New SqlConnection(InsightSettings.gConn)
        End If
        Dim mComm As SqlCommand = pSQLConn.CreateCommand
        mComm.Parameters.Add("@JobSectionID", SqlDbType.Int).Value = pJobSectionID
        mComm.CommandText = "uspReadJobSectionSpecHeaders"
        mComm.CommandType = CommandType.StoredProcedure
        Dim mlist As New List(Of JobSectionSpecHeader)
        Try
            If bOwnsConnection Then pSQLConn.Open()
            Dim reader As SqlDataReader = mComm.ExecuteReader()
            While reader.Read()
                Dim mjob As New JobSectionSpecHeader
                mjob.JobSectionID = pJobSectionID
                If Not (reader.IsDBNull(0)) Then
                    mjob.ID = reader.GetInt32(0)
                End If
                If Not (reader.IsDBNull(1)) Then
                    mjob.Narrative = reader.GetString(1)
                Else mjob.Narrative = ""
                End If
                If Not (reader.IsDBNull(2)) Then
                    mjob.Notes = reader.GetString(2)
                Else
                    mjob.Notes = ""
                End If
                mlist.Add(mjob)
            End While
            reader.Close()
        Catch ex As Exception
            Throw
        Finally
            If bOwnsConnection Then
                pSQLConn.Close()
                pSQLConn.Dispose()
                pSQLConn = Nothing
            End If
            mComm.Dispose()
            mComm = Nothing
        End Try
        Return mlist
    End Function
    ''' <summary>
    ''' Returns the spec details under one spec header. NULL columns get defaults: Group "",
    ''' Frequency "N", ItemID 0 and Details Nothing. Errors go to the error handler, and the partial
    ''' list is returned.
    ''' </summary>
    Public Function ReadJobSectionSpecDetail(pSQLConn As SqlConnection, ByVal pSpecHeaderID As Integer) As List(Of JobSectionSpecDetail)
        Dim bOwnsConnection As Boolean
        If pSQLConn Is Nothing Then
            bOwnsConnection = True
            pSQLConn = New SqlConnection(InsightSettings.gConn)
        End If
        Dim mComm As SqlCommand = pSQLConn.CreateCommand
        mComm.Parameters.Add("@SpecHeaderID", SqlDbType.Int).Value = pSpecHeaderID
        mComm.CommandText = "uspReadJobSectionSpecDetail"
        mComm.CommandType = CommandType.StoredProcedure
        Dim mlist As New List(Of JobSectionSpecDetail)
        Try
            If bOwnsConnection Then pSQLConn.Open()
            Dim reader As SqlDataReader = mComm.ExecuteReader()
            While reader.Read()
                Dim mjob As New JobSectionSpecDetail
                mjob.SpecHeaderID = pSpecHeaderID
                If Not (reader.IsDBNull(0)) Then
                    mjob.ID = reader.GetInt32(0)
                End If
                If Not (reader.IsDBNull(1)) Then
                    mjob.Group = reader.GetString(1)
                Else mjob.Group = ""
                End If
                If Not (reader.IsDBNull(2)) Then
                    mjob.Frequency = reader.GetString(2)
                Else mjob.Frequency = "N"
                End If
                If Not (reader.IsDBNull(3)) Then
                    mjob.ItemID = reader.GetInt32(3)
                Else
                    mjob.ItemID = 0
                End If
                If Not (reader.IsDBNull(4)) Then
                    mjob.Details = reader.GetString(4)
                Else
                    mjob.Details = Nothing
                End If
                ' A row that comes back with ID 0 or NULL but has an item and a frequency has no
                ' stored detail yet, so it is marked "Add" and will be inserted by a later
                ' UpdateJobSectionSpecDetails call. For example, ID NULL, ItemID 12 and Frequency
                ' "N" gives "", while the same row with any other frequency letter gives "Add".
                If (mjob.ID = 0) And (mjob.ItemID > 0) And (mjob.Frequency <> "N") Then
                    mjob.UpdateType = "Add"
                Else : mjob.UpdateType = ""
                End If
                mlist.Add(mjob)
            End While
            reader.Close()
        Catch ex As Exception
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", InsightSettings.gDebug, True, InsightSettings.gUser.ID, InsightSettings.gAppName, InsightSettings.gAppVersionMajor & "." & InsightSettings.gAppVersionMinor, InsightSettings.gCompanyName, Nothing, InsightSettings.gSMTPServer, InsightSettings.gSMTPServerPort, InsightSettings.gSMTPServerUseSSL, InsightSettings.gEmailUserName, InsightSettings.gEmailPassword)
        Finally
            If bOwnsConnection Then
                pSQLConn.Close()
                pSQLConn.Dispose()
                pSQLConn = Nothing
            End If
            mComm.Dispose()
            mComm = Nothing
        End Try
        Return mlist
    End Function
    ''' <summary>
    ''' Applies each detail's UpdateType. "Delete", or "Update" on a stored row whose Frequency is
    ''' "N", removes the row. "Update" or "Add" sends it through uspUpdateJobSectionSpecDetail. Any
    ''' other UpdateType is skipped. Each row's own SpecHeaderID is what gets sent. Exceptions roll
    ''' back an owned transaction and are rethrown.
    ''' </summary>
    Public Sub UpdateJobSectionSpecDetails(ByVal pUserID As String, pSQLConn As SqlConnection, pSqlTrans As SqlTransaction, ByVal pSpecHeaderID As Integer, ByVal pJobSectionSpecList As List(Of JobSectionSpecDetail))
        Dim bOwnsConnection As Boolean
        If pSQLConn Is Nothing Then
            bOwnsConnection = True
            pSQLConn = New SqlConnection(InsightSettings.gConn)
        End If
        ' The connection is opened and the transaction begun before the Try, so a failure here
        ' reaches the caller directly.
        If bOwnsConnection Then
            pSQLConn.Open()
            pSqlTrans = pSQLConn.BeginTransaction
        End If
        Dim mComm As SqlCommand = pSQLConn.CreateCommand
        mComm.CommandText = "uspUpdateJobSectionSpecDetail"
        mComm.CommandType = CommandType.StoredProcedure
        mComm.Transaction = pSqlTrans
        Try
            If Not pJobSectionSpecList Is Nothing Then
                If pJobSectionSpecList.Count > 0 Then
                    For Each pspecdetail As JobSectionSpecDetail In pJobSectionSpecList
                        ' For example, ID 5 with "Update" and Frequency "N" deletes row 5, while
                        ' ID 0 with "Delete" does nothing because there is no stored row to
                        ' remove.
                        If (pspecdetail.UpdateType = "Delete") Or (pspecdetail.ID > 0 And pspecdetail.UpdateType = "Update" And pspecdetail.Frequency = "N") Then
                            If pspecdetail.ID > 0 Then
                                ' The same connection and transaction are passed so that the
                                ' delete joins this unit of work. The header ID 0 is sent as NULL,
                                ' so only the row ID selects the row.
                                DeleteJobSectionSpecDetail(pSQLConn, pSqlTrans, pspecdetail.ID, 0)
                            End If
                        ElseIf (pspecdetail.UpdateType = "Update") Or (pspecdetail.UpdateType = "Add") Then
                            mComm.Parameters.Clear()
                            ' A NULL @ID asks the procedure to insert, and an existing ID asks it
                            ' to update.
                            If pspecdetail.ID = 0 Then
                                mComm.Parameters.Add("@ID", SqlDbType.Int).Value = DBNull.Value
                            Else
                                mComm.Parameters.Add("@ID", SqlDbType.Int).Value = pspecdetail.ID
                            End If
                            mComm.Parameters.Add("@SpecHeaderID", SqlDbType.Int).Value = pspecdetail.SpecHeaderID
                            mComm.Parameters.Add("@Group", SqlDbType.NVarChar, 50).Value = pspecdetail.Group
                            mComm.Parameters.Add("@Frequency", SqlDbType.Char, 1).Value = pspecdetail.Frequency
                            ' A detail holds either an item reference or free text, never both.
                            ' ItemID 0 sends Details with a NULL item, and any other ItemID sends
                            ' the item with NULL Details.
                            If pspecdetail.ItemID = 0 Then
                                mComm.Parameters.Add("@ItemID", SqlDbType.Int).Value = DBNull.Value
                                mComm.Parameters.Add("@Details", SqlDbType.NVarChar, 250).Value = pspecdetail.Details
                            Else
                                mComm.Parameters.Add("@ItemID", SqlDbType.Int).Value = pspecdetail.ItemID
                                mComm.Parameters.Add("@Details", SqlDbType.NVarChar, 250).Value = DBNull.Value
                            End If
                            mComm.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
                            mComm.Parameters.Add("@OutID", SqlDbType.Int).Direction = ParameterDirection.Output
                            mComm.ExecuteNonQuery()
                            ' The stored ID is written back into the list object, so a later pass
                            ' over the same list treats a row that was just added as existing (ID
                            ' greater than 0).
                            pspecdetail.ID = CType(mComm.Parameters("@OutID").Value, Integer)
                        End If
                    Next
                End If
            End If
            If bOwnsConnection Then
                pSqlTrans.Commit()
            End If
        Catch ex As Exception
            If bOwnsConnection Then
                pSqlTrans.Rollback()
            End If
            Throw
        Finally
            If bOwnsConnection Then
                pSQLConn.Close()
                pSQLConn.Dispose()
                pSQLConn = Nothing
                pSqlTrans.Dispose()
                pSqlTrans = Nothing
            End If
            mComm.Dispose()
            mComm = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Removes the spec details that uspDeleteJobSectionSpecDetail matches for the given row ID or
    ''' spec header ID, each sent as NULL when 0. Returns 0 on success, or -1 after the error
    ''' handler has run. As in UpdateJobSectionSpecDetails, an owned connection is opened before the
    ''' Try, so a failure to open reaches the caller.
    ''' </summary>
    Public Function DeleteJobSectionSpecDetail(pSQLConn As SqlConnection, pSqlTrans As SqlTransaction, pID As Integer, ByVal pSpecHeaderID As Integer) As Integer
        Dim bOwnsConnection As Boolean
        If pSQLConn Is Nothing Then
            bOwnsConnection = True
            pSQLConn = New SqlConnection(InsightSettings.gConn)
        End If
        If bOwnsConnection Then
            pSQLConn.Open()
            pSqlTrans = pSQLConn.BeginTransaction
        End If
        Dim mComm As SqlCommand = pSQLConn.CreateCommand
        If pSpecHeaderID = 0 Then
            mComm.Parameters.Add("@SpecHeaderID", SqlDbType.Int).Value = DBNull.Value
        Else
            mComm.Parameters.Add("@SpecHeaderID", SqlDbType.Int).Value = pSpecHeaderID
        End If
        If pID = 0 Then
            mComm.Parameters.Add("@ID", SqlDbType.Int).Value = DBNull.Value
        Else
            mComm.Parameters.Add("@ID", SqlDbType.Int).Value = pID
        End If
        mComm.CommandText = "uspDeleteJobSectionSpecDetail"
        mComm.CommandType = CommandType.StoredProcedure
        mComm.Transaction = pSqlTrans
        Try
            mComm.ExecuteNonQuery()
            ' A caller's transaction is left uncommitted here, so UpdateJobSectionSpecDetails can
            ' commit or roll back all its deletes and updates together.
            If bOwnsConnection Then pSqlTrans.Commit()
        Catch ex As Exception
            If bOwnsConnection Then
                pSqlTrans.Rollback()
            End If
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", InsightSettings.gDebug, True, InsightSettings.gUser.ID, InsightSettings.gAppName, InsightSettings.gAppVersionMajor & "." & InsightSettings.gAppVersionMinor, InsightSettings.gCompanyName, Nothing, InsightSettings.gSMTPServer, InsightSettings.gSMTPServerPort, InsightSettings.gSMTPServerUseSSL, InsightSettings.gEmailUserName, InsightSettings.gEmailPassword)
            Return -1
        Finally
            If bOwnsConnection Then
                pSQLConn.Close()
                pSQLConn.Dispose()
                pSQLConn = Nothing
                pSqlTrans.Dispose()
                pSqlTrans = Nothing
            End If
            mComm.Dispose()
            mComm = Nothing
        End Try
        Return 0
    End Function

End Module
