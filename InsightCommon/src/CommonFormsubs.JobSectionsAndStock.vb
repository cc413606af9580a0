' Saves job sections with their tasks and task files, saves job payments, and records stock
' allocations and returns, all through stored procedures. Each public function takes an optional
' connection and transaction. When the connection is Nothing, the function opens its own from
' gConn, begins a transaction, commits on success, rolls back on any exception and disposes both.
' Otherwise it runs inside the caller's transaction and leaves commit and rollback to the caller.
' Job-section saves pass the same connection and transaction on to the task and file routines, so
' everything in one section succeeds or fails together. The stock functions hand back a unit count
' through a ByRef argument and return the new stock balance.
#Region "Imports"
Imports System.Data.SqlClient
Imports SOLMELIN

Imports System.Windows.Forms
Imports DevExpress.XtraEditors
Imports DevExpress.XtraTreeList
Imports DevExpress.XtraTreeList.Nodes

Imports System.Linq.Expressions
Imports System.Threading
Imports System.Drawing
Imports DevExpress.Utils

Imports DevExpress.XtraReports.UI
Imports DevExpress.XtraScheduler

Imports InsightCommon.ReportModule
Imports DevExpress.XtraPrinting

#End Region

Partial Public Module CommonFormsubs


#Region "Jobs"

    ''' <summary>
    ''' Adds a new jobsection
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AddJobSection(ByVal pSQLConn As SqlConnection, ByVal pSqlTrans As SqlTransaction, ByVal pOrgID As String, ByVal pPersonID As String, ByVal pHeaderID As Integer, ByVal pJobSection As JobSection, ByVal pTypeOfJob As Char, ByVal pISOCurrencyCode As String, ByVal pBaseISOCurrencyCode As String, ByVal pParentID As Integer, ByVal pUserID As String, ByVal pEnableMeasurements As Boolean) As JobSection

        'Purpose: Adds a new jobsection.  Also adds any tasks stored in the class

        Dim lOpenedConn As Boolean
        ' Holds the row count from ExecuteNonQuery. It is tested below to decide whether the
        ' insert took effect.
        Dim lRtn As Integer
        Dim lNewJobSection As New JobSection

        ' lOpenedConn records that this call created the connection. Later steps use it to decide
        ' whether this call commits, rolls back and disposes the connection and transaction. A
        ' caller-supplied connection and transaction are never committed or closed here.
        If pSQLConn Is Nothing Then lOpenedConn = True : pSQLConn = New SqlConnection(gConn)

        Dim lSQLComm As SqlCommand = pSQLConn.CreateCommand
        lSQLComm.CommandText = "uspInsertJobSection"
        lSQLComm.CommandType = CommandType.StoredProcedure

        ' In VB, comparing a String to Nothing is True for both Nothing and an empty string. So a
        ' missing or blank organisation ID is sent as database NULL rather than as "".
        If pOrgID = Nothing Then
            lSQLComm.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            lSQLComm.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = pOrgID
        End If
        ' The same Nothing-or-empty rule as OrgID applies, so a blank person ID becomes NULL.
        If pPersonID = Nothing Then
            lSQLComm.Parameters.Add("@PersonID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            lSQLComm.Parameters.Add("@PersonID", SqlDbType.NVarChar, 10).Value = pPersonID
        End If
        lSQLComm.Parameters.Add("@JobHeaderID", SqlDbType.Int).Value = pHeaderID
        lSQLComm.Parameters.Add("@Narrative", SqlDbType.NVarChar, 250).Value = pJobSection.Narrative

        ' A ClientSectionID of 0 means none has been given, so NULL is sent. The procedure may
        ' then supply one through the @NewClientSectionID output, which is read back after the
        ' call.
        If pJobSection.ClientSectionID = 0 Then
            lSQLComm.Parameters.Add("@ClientSectionID", SqlDbType.Int).Value = DBNull.Value
        Else
            lSQLComm.Parameters.Add("@ClientSectionID", SqlDbType.Int).Value = pJobSection.ClientSectionID
        End If

        lSQLComm.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = pJobSection.Notes

        ' Number1 to Number6 are all sent as decimals with precision 7 and scale 4. That allows
        ' three digits before the point and four after, so the largest magnitude is 999.9999.
        ' Values outside that shape do not fit the declared parameter.
        Dim lParam As New SqlParameter
        lParam.ParameterName = "@Number1"
        lParam.DbType = DbType.Decimal
        lParam.Value = pJobSection.Number1
        lParam.Precision = 7
        lParam.Scale = 4
        lSQLComm.Parameters.Add(lParam)

        lParam = New SqlParameter
        lParam.ParameterName = "@Number2"
        lParam.DbType = DbType.Decimal
        lParam.Value = pJobSection.Number2
        lParam.Precision = 7
        lParam.Scale = 4
        lSQLComm.Parameters.Add(lParam)

        lParam = New SqlParameter
        lParam.ParameterName = "@Number3"
        lParam.DbType = DbType.Decimal
        lParam.Value = pJobSection.Number3
        lParam.Precision = 7
        lParam.Scale = 4
        lSQLComm.Parameters.Add(lParam)

        lParam = New SqlParameter
        lParam.ParameterName = "@Number4"
        lParam.DbType = DbType.Decimal
        lParam.Value = pJobSection.Number4
        lParam.Precision = 7
        lParam.Scale = 4
        lSQLComm.Parameters.Add(lParam)

        lParam = New SqlParameter
        lParam.ParameterName = "@Number5"
        lParam.DbType = DbType.Decimal
        lParam.Value = pJobSection.Number5
        lParam.Precision = 7
        lParam.Scale = 4
        lSQLComm.Parameters.Add(lParam)

        lParam = New SqlParameter
        lParam.ParameterName = "@Number6"
        lParam.DbType = DbType.Decimal
        lParam.Value = pJobSection.Number6
        lParam.Precision = 7
        lParam.Scale = 4
        lSQLComm.Parameters.Add(lParam)


        ' An Integer compared to Nothing is True when it equals 0. So a ParentID of 0 is sent as
        ' NULL, and any other value is passed through.
        If pParentID = Nothing Then
            lSQLComm.Parameters.Add("@ParentID", SqlDbType.Int).Value = DBNull.Value
        Else
            lSQLComm.Parameters.Add("@ParentID", SqlDbType.Int).Value = pParentID
        End If

        lSQLComm.Parameters.Add("@EnableMeasurements", SqlDbType.Bit).Value = pEnableMeasurements

        lSQLComm.Parameters.Add("@UserID", SqlDbType.NVarChar, 2048).Value = pUserID

        ' Both output parameters are read after ExecuteNonQuery. @Identity becomes the section's
        ' ID, and @NewClientSectionID replaces ClientSectionID when it is not NULL.
        lSQLComm.Parameters.Add("@NewClientSectionID", SqlDbType.Int).Direction = ParameterDirection.Output

        lSQLComm.Parameters.Add("@Identity", SqlDbType.Int).Direction = ParameterDirection.Output

        ' The connection is opened inside the Try, so a failed Open still reaches the Finally
        ' block and disposes the connection. In that case pSqlTrans is still Nothing, which is why
        ' the Catch checks it before rolling back.
        Try
            If lOpenedConn Then
                pSQLConn.Open()
                pSqlTrans = pSQLConn.BeginTransaction
            End If
            lSQLComm.Transaction = pSqlTrans

            lRtn = lSQLComm.ExecuteNonQuery

            ' Any row count below 1 is treated as a failed insert. This includes -1, which ADO.NET
            ' returns when the procedure reports no count. The resulting exception rolls back an
            ' owned transaction.
            If lRtn < 1 Then Throw (New Exception("Record Not Added - Response Code " & lRtn.ToString))

            ' The section ID must be set before the task loop. AddJobDetail and UpdateJobDetail
            ' both receive pJobSection.ID as the parent of each task.
            pJobSection.ID = lSQLComm.Parameters("@Identity").Value

            ' ClientSectionID is replaced only when the procedure returned a value. If the output
            ' is NULL, the value passed in is kept.
            If lSQLComm.Parameters("@NewClientSectionID").Value IsNot DBNull.Value Then
                pJobSection.ClientSectionID = lSQLComm.Parameters("@NewClientSectionID").Value
            End If

            'Save the tasks now.

            If pJobSection.JobDetails IsNot Nothing Then
                ' The task list is rebuilt rather than edited in place. Deleted tasks are left
                ' out, and added or updated tasks are stored as the objects returned by the save
                ' calls.
                Dim lJobDetailColl As New List(Of JobDetail)

                ' ID is tested before RecDeleted. A task with ID 0 therefore always goes to
                ' AddJobDetail, even when it is flagged deleted. A task with a non-zero ID is
                ' deleted if flagged, and updated otherwise.
                For Each lJobDet As JobDetail In pJobSection.JobDetails
                    If lJobDet.ID = 0 Then
                        lJobDet = AddJobDetail(pSQLConn, pSqlTrans, lJobDet, pTypeOfJob, pJobSection.ID, pISOCurrencyCode, pBaseISOCurrencyCode)
                        lJobDetailColl.Add(lJobDet)
                    ElseIf lJobDet.RecDeleted = True Then
                        ' A result of -1 from DeleteJobDetail counts as failure and aborts the
                        ' whole save. Continue For skips both the file rewrite and the rebuilt
                        ' list, so the deleted task vanishes from JobDetails.
                        If DeleteJobDetail(pSQLConn, pSqlTrans, lJobDet) = -1 Then Throw (New Exception("Record Not Deleted - Task ID " & lJobDet.ID.ToString))
                        Continue For
                    Else
                        lJobDet = UpdateJobDetail(pSQLConn, pSqlTrans, lJobDet, pTypeOfJob, pJobSection.ID, pISOCurrencyCode, pBaseISOCurrencyCode)
                        lJobDetailColl.Add(lJobDet)
                    End If

                    ' Files for every saved task in the list are replaced, not merged. The task's
                    ' existing file rows are deleted and FilesOut is written again, so FilesOut
                    ' must hold the full set each time. This runs after the task is saved because
                    ' a new task only gets its ID from AddJobDetail.
                    DeleteJobFiles(pSQLConn, pSqlTrans, 0, lJobDet.ID)
                    AddJobFiles(pSQLConn, pSqlTrans, "Out", 0, lJobDet.ID, lJobDet.FilesOut, pTypeOfJob)

                Next

                ' Replacing JobDetails means the returned section holds only the surviving tasks,
                ' with the IDs that AddJobDetail assigned.
                pJobSection.JobDetails = lJobDetailColl
            End If

            ' Only a transaction this call began is committed here. When the caller supplied the
            ' transaction, it remains open and uncommitted for the caller to finish.
            If lOpenedConn Then pSqlTrans.Commit()

        Catch myException As Exception
            ' Rollback happens only for an owned transaction that was actually started. The bare
            ' Throw then re-raises the original exception with its stack trace intact.
            If lOpenedConn AndAlso pSqlTrans IsNot Nothing Then pSqlTrans.Rollback()
            Throw

        Finally
            ' Cleanup runs on both success and failure. The connection and transaction are
            ' disposed only when this call created them, and the command is always disposed.
            If lOpenedConn Then
                pSQLConn.Close()
                pSQLConn.Dispose()
                pSQLConn = Nothing

                If pSqlTrans IsNot Nothing Then pSqlTrans.Dispose()
                pSqlTrans = Nothing
            End If
            lSQLComm.Dispose()
            lSQLComm = Nothing

        End Try

        ' The return value is pJobSection after the save has set its ID, ClientSectionID and
        ' JobDetails.
        Return pJobSection

    End Function

    Public Function UpdateJobSection(ByVal pSQLConn As SqlConnection, ByVal pSQlTrans As SqlTransaction, ByVal pOrgID As String, ByVal pPersonID As String, ByVal pJobHeaderID As Integer, ByVal pJobSection As JobSection, ByVal pTypeOfJob As String, ByVal pISOCurrencyCode As String, ByVal pBaseISOCurrencyCode As String) As JobSection

        'Purpose: Updates a jobsection. Used for adding and removing tasks.

        Dim lOpenedConn As Boolean
        Dim lRtn As Integer
        Dim lNewJobSection As New JobSection

        ' As in AddJobSection, a Nothing connection makes this call the owner of a new connection
        ' and transaction.
        If pSQLConn Is Nothing Then lOpenedConn = True : pSQLConn = New SqlConnection(gConn)

        Dim lSQLComm As SqlCommand = pSQLConn.CreateCommand
        lSQLComm.CommandText = "uspUpdateJobSection"
        lSQLComm.CommandType = CommandType.StoredProcedure

        lSQLComm.Parameters.Add("@ID", SqlDbType.Int).Value = pJobSection.ID

        ' A Nothing or empty OrgID or PersonID is sent as NULL, following VB's string comparison
        ' with Nothing.
        If pOrgID = Nothing Then
            lSQLComm.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            lSQLComm.Parameters.Add("@OrgID", SqlDbType.NVarChar, 10).Value = pOrgID
        End If
        If pPersonID = Nothing Then
            lSQLComm.Parameters.Add("@PersonID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            lSQLComm.Parameters.Add("@PersonID", SqlDbType.NVarChar, 10).Value = pPersonID
        End If
        lSQLComm.Parameters.Add("@JobHeaderID", SqlDbType.Int).Value = pJobHeaderID
        lSQLComm.Parameters.Add("@Narrative", SqlDbType.NVarChar, 250).Value = pJobSection.Narrative

        ' A ClientSectionID of 0 is sent as NULL. Unlike the insert, no new client section ID is
        ' read back.
        If pJobSection.ClientSectionID = 0 Then
            lSQLComm.Parameters.Add("@ClientSectionID", SqlDbType.Int).Value = DBNull.Value
        Else
            lSQLComm.Parameters.Add("ClientSectionID", SqlDbType.Int).Value = pJobSection.ClientSectionID
        End If

        lSQLComm.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = pJobSection.Notes

        Dim lParam As New SqlParameter
        lParam.ParameterName = "@Number1"
        lParam.DbType = DbType.Decimal
        lParam.Value = pJobSection.Number1
        lParam.Precision = 7
        lParam.Scale = 4
        lSQLComm.Parameters.Add(lParam)

        lParam = New SqlParameter
        lParam.ParameterName = "@Number2"
        lParam.DbType = DbType.Decimal
        lParam.Value = pJobSection.Number2
        lParam.Precision = 7
        lParam.Scale = 4
        lSQLComm.Parameters.Add(lParam)

        lParam = New SqlParameter
        lParam.ParameterName = "@Number3"
        lParam.DbType = DbType.Decimal
        lParam.Value = pJobSection.Number3
        lParam.Precision = 7
        lParam.Scale = 4
        lSQLComm.Parameters.Add(lParam)

        lParam = New SqlParameter
        lParam.ParameterName = "@Number4"
        lParam.DbType = DbType.Decimal
        lParam.Value = pJobSection.Number4
        lParam.Precision = 7
        lParam.Scale = 4
        lSQLComm.Parameters.Add(lParam)

        lParam = New SqlParameter
        lParam.ParameterName = "@Number5"
        lParam.DbType = DbType.Decimal
        lParam.Value = pJobSection.Number5
        lParam.Precision = 7
        lParam.Scale = 4
        lSQLComm.Parameters.Add(lParam)

        lParam = New SqlParameter
        lParam.ParameterName = "@Number6"
        lParam.DbType = DbType.Decimal
        lParam.Value = pJobSection.Number6
        lParam.Precision = 7
        lParam.Scale = 4
        lSQLComm.Parameters.Add(lParam)

        ' Open and BeginTransaction sit inside the Try, so a failure there still disposes the
        ' owned connection in Finally.
        Try
            If lOpenedConn Then
                pSQLConn.Open()
                pSQlTrans = pSQLConn.BeginTransaction
            End If
            lSQLComm.Transaction = pSQlTrans

            ' The row count is stored but not tested here. Whether the update took effect is left
            ' to the procedure.
            lRtn = lSQLComm.ExecuteNonQuery

            If pJobSection.JobDetails IsNot Nothing Then
                Dim lJobDetailColl As New List(Of JobDetail)

                ' The same three-way rule as AddJobSection applies: ID 0 is inserted, a flagged
                ' non-zero ID is deleted, and anything else is updated. All of these run under the
                ' same transaction as the section update.
                For Each lJobDet As JobDetail In pJobSection.JobDetails
                    If lJobDet.ID = 0 Then
                        lJobDet = AddJobDetail(pSQLConn, pSQlTrans, lJobDet, pTypeOfJob, pJobSection.ID, pISOCurrencyCode, pBaseISOCurrencyCode)
                        lJobDetailColl.Add(lJobDet)
                    ElseIf lJobDet.RecDeleted = True Then
                        If DeleteJobDetail(pSQLConn, pSQlTrans, lJobDet) = -1 Then Throw (New Exception("Record Not Deleted - Task ID " & lJobDet.ID.ToString))
                        Continue For
                    Else
                        lJobDet = UpdateJobDetail(pSQLConn, pSQlTrans, lJobDet, pTypeOfJob, pJobSection.ID, pISOCurrencyCode, pBaseISOCurrencyCode)
                        lJobDetailColl.Add(lJobDet)
                    End If

                    ' As in AddJobSection, each saved task's file rows are deleted and FilesOut is
                    ' rewritten after the task is saved, so FilesOut must hold every file the task
                    ' should keep.
                    DeleteJobFiles(pSQLConn, pSQlTrans, 0, lJobDet.ID)
                    AddJobFiles(pSQLConn, pSQlTrans, "Out", 0, lJobDet.ID, lJobDet.FilesOut, pTypeOfJob)

                Next

                ' JobDetails is replaced with the rebuilt list, so deleted tasks drop out and new
                ' tasks carry their assigned IDs.
                pJobSection.JobDetails = lJobDetailColl
            End If

            ' Only an owned transaction is committed. A caller's transaction is left for the
            ' caller.
            If lOpenedConn Then pSQlTrans.Commit()

        Catch myException As Exception
            If lOpenedConn AndAlso pSQlTrans IsNot Nothing Then pSQlTrans.Rollback()
            Throw

        Finally
            If lOpenedConn Then
                pSQLConn.Close()
                pSQLConn.Dispose()
                pSQLConn = Nothing

                If pSQlTrans IsNot Nothing Then pSQlTrans.Dispose()
                pSQlTrans = Nothing
            End If
            lSQLComm.Dispose()
            lSQLComm = Nothing

        End Try

        Return pJobSection

    End Function


    ''' <summary>
    ''' Updates payments.
    ''' </summary>
    ''' <param name="pSQLConn"></param>
    ''' <param name="pSqlTrans"></param>
    ''' <param name="pJobHeaderID"></param>
    ''' <param name="pJobPayments"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function UpdateJobPayments(ByVal pSQLConn As SqlConnection, ByVal pSqlTrans As SqlTransaction, ByVal pJobHeaderID As Integer, ByVal pJobPayments As List(Of JobPayment), ByVal pISOCurrencyCode As String, ByVal pBaseISOCurrencyCode As String) As List(Of JobPayment)

        ' This collects every payment after it has been saved, in input order, and is the
        ' function's return value.
        Dim lReturnColl As New List(Of JobPayment)
        Dim lOpenedConn As Boolean

        If pSQLConn Is Nothing Then lOpenedConn = True : pSQLConn = New SqlConnection(gConn)

        ' Here the connection is opened and the transaction begun before the command is created.
        ' This lets the command be bound to the transaction once, before the Try.
        If lOpenedConn Then
            pSQLConn.Open()
            pSqlTrans = pSQLConn.BeginTransaction
        End If

        Dim lSQLComm As SqlCommand = pSQLConn.CreateCommand
        lSQLComm.CommandText = "uspUpdateJobPayment"
        lSQLComm.Transaction = pSqlTrans
        lSQLComm.CommandType = CommandType.StoredProcedure

        Try
            ' When the list is Nothing or empty, no procedure runs. An owned transaction is still
            ' committed, and an empty list is returned.
            If pJobPayments IsNot Nothing AndAlso pJobPayments.Count > 0 Then

                'if there are some, save them
                For Each lJobPayment As JobPayment In pJobPayments
                    ' One command is reused for every payment, so its parameters are cleared
                    ' first. Otherwise each pass would add a second set of parameters with the
                    ' same names.
                    lSQLComm.Parameters.Clear()
                    lSQLComm.Parameters.Add("@JobHeaderID", SqlDbType.Int).Value = pJobHeaderID
                    ' The ID tells the procedure which payment to update. A payment with ID 0 gets
                    ' its new ID from @Identity after the call.
                    lSQLComm.Parameters.Add("@ID", SqlDbType.Int).Value = lJobPayment.ID

                    ' A PaymentDate equal to Nothing is sent as NULL, and any other date is passed
                    ' through.
                    If lJobPayment.PaymentDate = Nothing Then
                        lSQLComm.Parameters.Add("@PaymentDate", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        lSQLComm.Parameters.Add("@PaymentDate", SqlDbType.DateTime).Value = lJobPayment.PaymentDate
                    End If

                    lSQLComm.Parameters.Add("@ValueNet", SqlDbType.Money).Value = lJobPayment.ValueNet
                    lSQLComm.Parameters.Add("@ValueVAT", SqlDbType.Money).Value = lJobPayment.ValueVAT
                    lSQLComm.Parameters.Add("@ValueGross", SqlDbType.Money).Value = lJobPayment.ValueGross
                    ' PaymentMethod and PaymentStatus are each sent as a single NChar character.
                    lSQLComm.Parameters.Add("@PaymentMethod", SqlDbType.NChar, 1).Value = lJobPayment.PaymentMethod
                    lSQLComm.Parameters.Add("@PaymentStatus", SqlDbType.NChar, 1).Value = lJobPayment.PaymentStatus

                    lSQLComm.Parameters.Add("@PaymentRef", SqlDbType.NVarChar, 50).Value = lJobPayment.PaymentRef
                    ' The same currency pair from the arguments is applied to every payment in the
                    ' list.
                    lSQLComm.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = pISOCurrencyCode
                    lSQLComm.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = pBaseISOCurrencyCode

                    ' BankedDate follows the same rule as PaymentDate: a value equal to Nothing is
                    ' sent as NULL.
                    If lJobPayment.BankedDate = Nothing Then
                        lSQLComm.Parameters.Add("@BankedDate", SqlDbType.DateTime).Value = DBNull.Value
                    Else
                        lSQLComm.Parameters.Add("@BankedDate", SqlDbType.DateTime).Value = lJobPayment.BankedDate
                    End If
                    lSQLComm.Parameters.Add("@BankAccountID", SqlDbType.Int).Value = lJobPayment.BankAccountID

                    ' The @Identity output has to be re-added on each pass because Clear removed
                    ' it.
                    lSQLComm.Parameters.Add("@Identity", SqlDbType.Int).Direction = ParameterDirection.Output
                    ' The identity is copied only when exactly one row was affected and the
                    ' payment was new. For example, a payment with ID 0 gets the value from
                    ' @Identity, while one with ID 57 keeps 57 whatever the output holds.
                    If lSQLComm.ExecuteNonQuery() = 1 AndAlso lJobPayment.ID = 0 Then
                        lJobPayment.ID = lSQLComm.Parameters("@Identity").Value
                    End If

                    ' Every payment is returned, including existing ones whose ID did not change.
                    lReturnColl.Add(lJobPayment)
                Next
            End If

            If lOpenedConn Then pSqlTrans.Commit()

        Catch myException As Exception
            ' Only an owned transaction is rolled back before the exception is re-raised.
            If lOpenedConn Then pSqlTrans.Rollback()
            Throw

        Finally
            ' The owned connection and transaction are disposed on every path, and the shared
            ' command is always disposed.
            If lOpenedConn Then
                pSQLConn.Close()
                pSQLConn.Dispose()
                pSQLConn = Nothing

                pSqlTrans.Dispose()
                pSqlTrans = Nothing
            End If
            lSQLComm.Dispose()
            lSQLComm = Nothing

        End Try

        Return lReturnColl
    End Function
#End Region

#Region "Inventory allocation"
    ''' <summary>
    ''' Allocates stock based on the requested units.
    ''' </summary>
    ''' <param name="pMovementType"></param>
    ''' <param name="pClientID"></param>
    ''' <param name="pBranchID"></param>
    ''' <param name="pProductCode"></param>
    ''' <param name="pNoOfUnits"></param>
    ''' <param name="pUserID"></param>
    ''' <param name="pStockItem"></param>
    ''' <param name="pISOCurrencyCode"></param>
    ''' <param name="pValueGross"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function AllocateStock(ByVal pSQlConn As SqlConnection, ByVal pSqlTrans As SqlTransaction, ByVal pMovementType As String, ByVal pClientID As String, ByVal pBranchID As Integer,
                                  ByVal pProductCode As String, ByVal pNoOfUnits As Decimal, ByVal pUserID As String, ByVal pStockItem As Boolean,
                                  ByVal pISOCurrencyCode As String, ByRef pUnitsAllocated As Decimal, ByVal pComments As String,
                                  ByVal pValueNET As Decimal, ByVal pValueVAT As Decimal, ByVal pValueGross As Decimal, ByVal pLocation As String, ByVal pJobID As Integer, ByVal pExpenseID As Integer, ByVal pUnitPrice As Decimal, ByVal pVATRate As Decimal) As Decimal

        'Returns the new stock balance

        Dim lOpenedConn As Boolean
        ' Holds the new stock balance read from the @NewStockBalance output, and is the function's
        ' return value.
        Dim lReturn As Decimal

        ' When no connection is given, this call opens one and begins its own transaction. It
        ' commits or rolls back that transaction itself.
        If pSQlConn Is Nothing Then lOpenedConn = True : pSQlConn = New SqlConnection(gConn)

        If lOpenedConn Then
            pSQlConn.Open()
            pSqlTrans = pSQlConn.BeginTransaction
        End If

        Dim lSQLComm As SqlCommand = pSQlConn.CreateCommand
        lSQLComm.Transaction = pSqlTrans
        lSQLComm.CommandText = "uspAllocateStock"
        lSQLComm.CommandType = CommandType.StoredProcedure
        lSQLComm.Parameters.Add("@MovementType", SqlDbType.NVarChar, 10).Value = pMovementType

        ' A Nothing or empty ClientID is sent as NULL. A non-blank ID is passed as given.
        If pClientID = Nothing Then
            lSQLComm.Parameters.Add("@ClientID", SqlDbType.NVarChar, 10).Value = DBNull.Value
        Else
            lSQLComm.Parameters.Add("@ClientID", SqlDbType.NVarChar, 10).Value = pClientID
        End If
        lSQLComm.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID

        lSQLComm.Parameters.Add("@ProductCode", SqlDbType.NVarChar, 20).Value = pProductCode
        lSQLComm.Parameters.Add("@NoOfUnits", SqlDbType.Decimal).Value = pNoOfUnits

        ' Blank comments are stored as NULL rather than as an empty string.
        If pComments = Nothing Then
            lSQLComm.Parameters.Add("@Comments", SqlDbType.NVarChar, 254).Value = DBNull.Value
        Else
            lSQLComm.Parameters.Add("@Comments", SqlDbType.NVarChar, 254).Value = pComments
        End If

        lSQLComm.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        lSQLComm.Parameters.Add("@StockItem", SqlDbType.Bit).Value = pStockItem
        lSQLComm.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = pISOCurrencyCode

        lSQLComm.Parameters.Add("@ValueNET", SqlDbType.Money).Value = pValueNET
        lSQLComm.Parameters.Add("@ValueVAT", SqlDbType.Money).Value = pValueVAT
        lSQLComm.Parameters.Add("@ValueGross", SqlDbType.Money).Value = pValueGross
        lSQLComm.Parameters.Add("@UnitPrice", SqlDbType.Money).Value = pUnitPrice
        lSQLComm.Parameters.Add("@VATRate", SqlDbType.Decimal).Value = pVATRate

        ' The Is Nothing test catches a null reference, and the = Nothing test also catches "".
        ' Both are sent as NULL.
        If pLocation Is Nothing OrElse pLocation = Nothing Then
            lSQLComm.Parameters.Add("@Location", SqlDbType.NVarChar, 100).Value = DBNull.Value
        Else
            lSQLComm.Parameters.Add("@Location", SqlDbType.NVarChar, 100).Value = pLocation
        End If

        ' A JobID or ExpenseID of 0 means there is no link, so NULL is sent for it.
        If pJobID = Nothing Then
            lSQLComm.Parameters.Add("@JobID", SqlDbType.Int).Value = DBNull.Value
        Else
            lSQLComm.Parameters.Add("@JobID", SqlDbType.Int, 10).Value = pJobID
        End If

        If pExpenseID = Nothing Then
            lSQLComm.Parameters.Add("@ExpenseID", SqlDbType.Int).Value = DBNull.Value
        Else
            lSQLComm.Parameters.Add("@ExpenseID", SqlDbType.Int, 10).Value = pExpenseID
        End If

        ' Both outputs are declared with precision 7 and scale 2. That covers up to five whole
        ' digits and two decimals, so the largest magnitude is 99999.99.
        Dim lParam As SqlParameter = lSQLComm.Parameters.Add("@UnitsAllocated", SqlDbType.Decimal)
        lParam.Direction = ParameterDirection.Output
        lParam.Precision = 7
        lParam.Scale = 2

        lParam = lSQLComm.Parameters.Add("@NewStockBalance", SqlDbType.Decimal)
        lParam.Direction = ParameterDirection.Output
        lParam.Precision = 7
        lParam.Scale = 2

        Dim lRtn As Integer
        Try
            lRtn = lSQLComm.ExecuteNonQuery
            ' The procedure reports the units it actually allocated, and these are handed back
            ' through the ByRef pUnitsAllocated. If either output comes back NULL, the conversion
            ' to Decimal throws, and the Catch block runs.
            pUnitsAllocated = lSQLComm.Parameters("@UnitsAllocated").Value
            lReturn = lSQLComm.Parameters("@NewStockBalance").Value

            If lOpenedConn Then pSqlTrans.Commit()

        Catch myException As Exception
            If lOpenedConn Then pSqlTrans.Rollback()
            ' The caller's ByRef count is set to 0 before the exception is re-raised. This stops a
            ' partial value from surviving a failed allocation.
            pUnitsAllocated = 0
            Throw

        Finally
            ' The connection and transaction are disposed only when this call created them, and
            ' the command is always disposed.
            If lOpenedConn Then
                pSQlConn.Close()
                pSQlConn.Dispose()
                pSQlConn = Nothing

                pSqlTrans.Dispose()
                pSqlTrans = Nothing
            End If
            lSQLComm.Dispose()
            lSQLComm = Nothing

        End Try

        ' Returns the stock balance the procedure reported after the allocation.
        Return lReturn

    End Function

    Public Function ReturnStock(ByVal pSQlConn As SqlConnection, ByVal pSqlTrans As SqlTransaction, ByVal pMovementType As String, ByVal pClientID As String, ByVal pBranchID As Integer, ByVal pProductCode As String, ByVal pNoOfUnits As Decimal, ByVal pLocation As String, ByVal pUserID As String, ByVal pStockItem As Boolean, ByRef pUnitsReturned As Decimal, ByVal pComments As String,
                                ByVal pValueNET As Decimal, ByVal pValueVAT As Decimal, ByVal pValueGross As Decimal, ByVal pJobID As Integer, ByVal pExpenseID As Integer, ByVal pUnitPrice As Decimal, ByVal pVATRate As Decimal) As Decimal

        'Used to return stock to inventory.
        'Returns the new stock balance
        Dim lOpenedConn As Boolean
        Dim lRtn As Decimal
        Dim lReturn As Decimal

        ' As in AllocateStock, a Nothing connection leads to an owned connection and transaction,
        ' which are opened before the command is built.
        If pSQlConn Is Nothing Then lOpenedConn = True : pSQlConn = New SqlConnection(gConn)

        If lOpenedConn Then
            pSQlConn.Open()
            pSqlTrans = pSQlConn.BeginTransaction
        End If

        Dim lSQLComm As SqlCommand = pSQlConn.CreateCommand
        lSQLComm.Transaction = pSqlTrans
        lSQLComm.CommandText = "uspReturnStock"
        lSQLComm.CommandType = CommandType.StoredProcedure
        lSQLComm.Parameters.Add("@MovementType", SqlDbType.NVarChar, 10).Value = pMovementType
        ' ClientID is sent exactly as given. It is not mapped to NULL when blank, unlike in
        ' AllocateStock.
        lSQLComm.Parameters.Add("@ClientID", SqlDbType.NVarChar, 10).Value = pClientID
        lSQLComm.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        lSQLComm.Parameters.Add("@ProductCode", SqlDbType.NVarChar, 20).Value = pProductCode
        lSQLComm.Parameters.Add("@NoOfUnits", SqlDbType.Decimal).Value = pNoOfUnits

        ' A Nothing or empty location is sent as NULL.
        If pLocation Is Nothing OrElse pLocation = Nothing Then
            lSQLComm.Parameters.Add("@Location", SqlDbType.NVarChar, 100).Value = DBNull.Value
        Else
            lSQLComm.Parameters.Add("@Location", SqlDbType.NVarChar, 100).Value = pLocation
        End If

        ' Blank comments become NULL.
        If pComments = Nothing Then
            lSQLComm.Parameters.Add("@Comments", SqlDbType.NVarChar, 254).Value = DBNull.Value
        Else
            lSQLComm.Parameters.Add("@Comments", SqlDbType.NVarChar, 254).Value = pComments
        End If

        lSQLComm.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        lSQLComm.Parameters.Add("@StockItem", SqlDbType.Bit).Value = pStockItem

        lSQLComm.Parameters.Add("@ValueNET", SqlDbType.Money).Value = pValueNET
        lSQLComm.Parameters.Add("@ValueVAT", SqlDbType.Money).Value = pValueVAT
        lSQLComm.Parameters.Add("@ValueGross", SqlDbType.Money).Value = pValueGross
        lSQLComm.Parameters.Add("@UnitPrice", SqlDbType.Money).Value = pUnitPrice
        lSQLComm.Parameters.Add("@VATRate", SqlDbType.Decimal).Value = pVATRate

        ' A JobID or ExpenseID of 0 is sent as NULL.
        If pJobID = Nothing Then
            lSQLComm.Parameters.Add("@JobID", SqlDbType.Int).Value = DBNull.Value
        Else
            lSQLComm.Parameters.Add("@JobID", SqlDbType.Int, 10).Value = pJobID
        End If

        If pExpenseID = Nothing Then
            lSQLComm.Parameters.Add("@ExpenseID", SqlDbType.Int).Value = DBNull.Value
        Else
            lSQLComm.Parameters.Add("@ExpenseID", SqlDbType.Int, 10).Value = pExpenseID
        End If

        ' The outputs use precision 7 and scale 2, so the largest magnitude is 99999.99, the same
        ' as in AllocateStock.
        Dim lParam As SqlParameter = lSQLComm.Parameters.Add("@UnitsReturned", SqlDbType.Decimal)
        lParam.Direction = ParameterDirection.Output
        lParam.Precision = 7
        lParam.Scale = 2

        lParam = lSQLComm.Parameters.Add("@NewStockBalance", SqlDbType.Decimal)
        lParam.Direction = ParameterDirection.Output
        lParam.Precision = 7
        lParam.Scale = 2
        Try
            lRtn = lSQLComm.ExecuteNonQuery
            ' The units actually returned are handed back through the ByRef pUnitsReturned, and
            ' the new balance becomes the return value. A NULL output would fail the conversion
            ' and lead to the Catch block.
            pUnitsReturned = lSQLComm.Parameters("@UnitsReturned").Value
            lReturn = lSQLComm.Parameters("@NewStockBalance").Value

            If lOpenedConn Then pSqlTrans.Commit()

        Catch myException As Exception
            If lOpenedConn Then pSqlTrans.Rollback()
            ' pUnitsReturned is reset to 0 on failure so the caller does not keep a partial count.
            pUnitsReturned = 0
            Throw

        Finally
            ' The connection and transaction are disposed only when owned, and the command is
            ' always disposed.
            If lOpenedConn Then
                pSQlConn.Close()
                pSQlConn.Dispose()
                pSQlConn = Nothing

                pSqlTrans.Dispose()
                pSqlTrans = Nothing
            End If
            lSQLComm.Dispose()
            lSQLComm = Nothing

        End Try

        ' Returns the stock balance reported after the return.
        Return lReturn

    End Function

#End Region

End Module
