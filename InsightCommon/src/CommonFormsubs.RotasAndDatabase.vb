' Shared form helpers that run stored procedures and SQL scripts against the database named by the
' gConn connection string and feed the results to DevExpress editors, ByRef outputs, data tables
' or globals. Rota routines fill combo boxes with dates, copy or delete a rota, and read absence
' hours and responsible pharmacist details. Some routines take an optional caller connection: when
' it is Nothing they open and dispose their own, otherwise they use the caller's connection and
' leave it open. The upgrade path reads the database version into gDatabaseVersion, then walks a
' fixed chain of updates, each one backing up the database, running an embedded script and
' restoring the backup if the script fails. Lookup lists are built from the cached gParameters
' collection rather than from a query.
Imports System.Text
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraEditors
Imports NorteVo

Partial Public Module CommonFormsubs

#Region "Rota Related Subroutines"

    Public Sub LoadClientSectionRotaDatesCBO(ByVal pUserID As String, ByVal pcboList As ComboBoxEdit, ByVal pClientSectionID As Integer)

        ' A fresh connection per call; the Finally block closes and disposes it even when the
        ' reader throws.
        Dim SQLconn As New SqlClient.SqlConnection(gConn)
        Dim SQLcmd As SqlClient.SqlCommand = SQLconn.CreateCommand
        ' Cleared before the query runs, so if the procedure fails the combo is left empty rather
        ' than holding dates from a previous section.
        pcboList.Properties.Items.Clear()

        SQLcmd.CommandText = "uspGetClientSectionRotaDates"

        SQLcmd.Parameters.Add("@ClientSectionID", SqlDbType.Int).Value = pClientSectionID
        SQLcmd.CommandType = CommandType.StoredProcedure

        Try
            SQLconn.Open()
            Dim SDR As SqlClient.SqlDataReader = SQLcmd.ExecuteReader()
            While SDR.Read
                ' Only the third result column (ordinal 2) is used, and NULL dates are skipped
                ' rather than added as blanks.
                If Not SDR.IsDBNull(2) Then
                    ' Items are stored as culture-formatted short date strings, so callers get
                    ' text back from the combo, not DateTime values.
                    pcboList.Properties.Items.Add(SDR.GetDateTime(2).ToShortDateString)
                End If
            End While
            SDR.Close()
            SDR = Nothing
        Catch ex As Exception
            Throw
        Finally

            ' Runs on success and on failure, selecting the first date when one was loaded; with
            ' no rows the selection is left alone.
            If pcboList.Properties.Items.Count > 0 Then pcboList.SelectedIndex = 0
            SQLconn.Close()
            SQLconn.Dispose()
            SQLconn = Nothing
            SQLcmd.Dispose()
            SQLcmd = Nothing
        End Try

    End Sub

    Public Sub LoadEmployeeRotaDatesCBO(ByVal pUserID As String, ByVal pcboList As ComboBoxEdit, ByVal pEmployeeID As String)

        Dim SQLconn As New SqlClient.SqlConnection(gConn)
        Dim SQLcmd As SqlClient.SqlCommand = SQLconn.CreateCommand
        pcboList.Properties.Items.Clear()

        SQLcmd.CommandText = "uspGetEmployeeRotaDates"

        SQLcmd.Parameters.Add("@EmployeeID", SqlDbType.NVarChar, 10).Value = pEmployeeID
        SQLcmd.CommandType = CommandType.StoredProcedure

        Try
            SQLconn.Open()
            Dim SDR As SqlClient.SqlDataReader = SQLcmd.ExecuteReader()
            While SDR.Read
                ' Unlike the client section version, the date is read from the first column
                ' (ordinal 0) of this procedure's result.
                If Not SDR.IsDBNull(0) Then
                    pcboList.Properties.Items.Add(SDR.GetDateTime(0).ToShortDateString)
                End If
            End While
            SDR.Close()
            SDR = Nothing
        Catch ex As Exception
            Throw
        Finally

            If pcboList.Properties.Items.Count > 0 Then pcboList.SelectedIndex = 0
            SQLconn.Close()
            SQLconn.Dispose()
            SQLconn = Nothing
            SQLcmd.Dispose()
            SQLcmd = Nothing
        End Try

    End Sub

    Public Function CopyRotaToNewEffectiveDate(ByVal pSqlConn As SqlClient.SqlConnection, ByVal pUserID As String, ByVal pClientSectionId As Integer, ByVal pEffectiveFrom As Date) As Boolean
        Dim ConnClose As Boolean
        ' A Nothing connection means this call owns the connection: it opens it here and closes
        ' and disposes it in Finally. A caller-supplied connection must already be open, because
        ' it is never opened here.
        If pSqlConn Is Nothing Then ConnClose = True
        If pSqlConn Is Nothing Then pSqlConn = New SqlClient.SqlConnection(gConn)
        Dim SQLcmd As SqlClient.SqlCommand = pSqlConn.CreateCommand
        SQLcmd.Parameters.Add("@ClientSectionId", SqlDbType.Int).Value = pClientSectionId
        SQLcmd.Parameters.Add("@EffectiveFrom", SqlDbType.DateTime).Value = pEffectiveFrom
        SQLcmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        SQLcmd.CommandText = "uspCopyRotaToNewEffectiveDate"
        SQLcmd.CommandType = CommandType.StoredProcedure

        Try
            If ConnClose Then pSqlConn.Open()
            SQLcmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            If ConnClose Then pSqlConn.Close()
            If ConnClose Then pSqlConn.Dispose()
            If ConnClose Then pSqlConn = Nothing
            SQLcmd.Dispose()
            SQLcmd = Nothing
        End Try

        ' Reached only when the procedure ran without error, so True means success and any failure
        ' surfaces as an exception instead.
        Return True

    End Function

    Public Function DeleteRotaByDate(ByVal pBranchID As Integer, ByVal pUserID As String, ByVal pClientSectionId As Integer, ByVal pEffectiveFrom As Date) As Boolean

        ' Always opens its own connection, so the delete cannot share a caller's connection.
        Dim SQLconn As New SqlClient.SqlConnection(gConn)
        Dim SQLcmd As SqlClient.SqlCommand = SQLconn.CreateCommand

        SQLcmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        SQLcmd.Parameters.Add("@ClientSectionId", SqlDbType.Int).Value = pClientSectionId
        SQLcmd.Parameters.Add("@EffectiveFrom", SqlDbType.DateTime).Value = pEffectiveFrom
        SQLcmd.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        SQLcmd.CommandText = "uspDeleteRotaByDate"
        SQLcmd.CommandType = CommandType.StoredProcedure

        Try
            SQLconn.Open()
            SQLcmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw ex
        Finally
            SQLconn.Close()
            SQLconn.Dispose()
            SQLconn = Nothing
            SQLcmd.Dispose()
            SQLcmd = Nothing
        End Try

        Return True

    End Function

    Public Function GetEmployeeAbsenceHours(ByVal pSqlConn As SqlClient.SqlConnection, ByVal pEmployeeID As String, ByVal pStartDate As Date, ByVal pEndDate As Date, ByRef pHoursWorked As Decimal, ByRef pHoursPaidHolidaysTaken As Decimal, ByRef pHoursUnpaidHolidaysTaken As Decimal, ByRef pHoursSicknessTaken As Decimal, ByRef pHoursMaternityTaken As Decimal, ByRef pHoursWorkedL12W As Decimal, ByRef pHoursSicknessTakenL12W As Decimal, ByRef pHoursMaternityTakenL12W As Decimal, ByVal pLastxWeeksBaseDate As Date, ByVal pxWeeksForHolidayCalcs As Decimal) As Boolean
        Dim ConnClose As Boolean
        If pSqlConn Is Nothing Then ConnClose = True
        If pSqlConn Is Nothing Then pSqlConn = New SqlClient.SqlConnection(gConn)


        ' Only these five totals are reset. The three L12W outputs keep whatever value the caller
        ' passed in when the procedure returns no rows or NULL in those columns.
        pHoursWorked = 0
        pHoursPaidHolidaysTaken = 0
        pHoursUnpaidHolidaysTaken = 0
        pHoursSicknessTaken = 0
        pHoursMaternityTaken = 0

        Dim SQLcmd As SqlClient.SqlCommand = pSqlConn.CreateCommand

        SQLcmd.Parameters.Add("@ID", SqlDbType.NVarChar, 10).Value = pEmployeeID
        SQLcmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = pStartDate
        SQLcmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = pEndDate
        SQLcmd.Parameters.Add("@LastxWeeksBaseDate", SqlDbType.DateTime).Value = pLastxWeeksBaseDate
        SQLcmd.Parameters.Add("@xWeeksForHolidayCalcs", SqlDbType.Decimal).Value = pxWeeksForHolidayCalcs
        SQLcmd.CommandText = "uspGetEmployeeAbsenceHours"
        SQLcmd.CommandType = CommandType.StoredProcedure

        Try
            If ConnClose Then pSqlConn.Open()
            Dim SDR As SqlClient.SqlDataReader = SQLcmd.ExecuteReader()

            ' Column 0 is not read. If several rows come back, each non-NULL column overwrites the
            ' output, so the last row's values win.
            While SDR.Read
                If Not SDR.IsDBNull(1) Then pHoursWorked = SDR.GetDecimal(1)
                If Not SDR.IsDBNull(2) Then pHoursPaidHolidaysTaken = SDR.GetDecimal(2)
                If Not SDR.IsDBNull(3) Then pHoursUnpaidHolidaysTaken = SDR.GetDecimal(3)
                If Not SDR.IsDBNull(4) Then pHoursSicknessTaken = SDR.GetDecimal(4)
                If Not SDR.IsDBNull(5) Then pHoursMaternityTaken = SDR.GetDecimal(5)
                If Not SDR.IsDBNull(6) Then pHoursWorkedL12W = SDR.GetDecimal(6)
                If Not SDR.IsDBNull(7) Then pHoursSicknessTakenL12W = SDR.GetDecimal(7)
                If Not SDR.IsDBNull(8) Then pHoursMaternityTakenL12W = SDR.GetDecimal(8)
            End While
            SDR.Close()
            SDR = Nothing

        Catch ex As Exception
            Throw ex
        Finally
            If ConnClose Then pSqlConn.Close()
            If ConnClose Then pSqlConn.Dispose()
            If ConnClose Then pSqlConn = Nothing
            SQLcmd.Dispose()
            SQLcmd = Nothing
        End Try

        Return True

    End Function

    Public Function GetRespPharamacistStatus(ByVal pSqlConn As SqlClient.SqlConnection, ByVal pBranchID As Integer, ByRef pRespPharmacistRPID As String, ByRef pRespPharmacistID As Integer, ByRef pRespPharmacistStartTime As Date, ByRef pRespPharmacistEndTime As Date, ByRef pRespPharmacistAbsenceID As Integer, ByRef pRespPharmacistAbsenceStart As Date, ByRef pRespPharmacistAbsenceEnd As Date, ByRef pRespPharmacistAbsenceReason As String) As Boolean
        ' Same ownership rule as CopyRotaToNewEffectiveDate: a caller's connection must be open
        ' and is left open.
        Dim ConnClose As Boolean
        If pSqlConn Is Nothing Then ConnClose = True
        If pSqlConn Is Nothing Then pSqlConn = New SqlClient.SqlConnection(gConn)


        Dim SQLcmd As SqlClient.SqlCommand = pSqlConn.CreateCommand
        SQLcmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        SQLcmd.CommandText = "uspGetRespPharmacistStatus"
        SQLcmd.CommandType = CommandType.StoredProcedure

        Try
            If ConnClose Then pSqlConn.Open()
            Dim SDR As SqlClient.SqlDataReader = SQLcmd.ExecuteReader()

            ' No output is reset before reading, so any NULL column, or an empty result, leaves
            ' that ByRef argument at the caller's value. For example, a NULL absence reason keeps
            ' whatever string the caller supplied.
            While SDR.Read
                If Not SDR.IsDBNull(0) Then pRespPharmacistRPID = SDR.GetString(0)
                If Not SDR.IsDBNull(1) Then pRespPharmacistID = SDR.GetInt32(1)
                If Not SDR.IsDBNull(2) Then pRespPharmacistStartTime = SDR.GetDateTime(2)
                If Not SDR.IsDBNull(3) Then pRespPharmacistEndTime = SDR.GetDateTime(3)
                If Not SDR.IsDBNull(4) Then pRespPharmacistAbsenceID = SDR.GetInt32(4)
                If Not SDR.IsDBNull(5) Then pRespPharmacistAbsenceStart = SDR.GetDateTime(5)
                If Not SDR.IsDBNull(6) Then pRespPharmacistAbsenceEnd = SDR.GetDateTime(6)
                If Not SDR.IsDBNull(7) Then pRespPharmacistAbsenceReason = SDR.GetString(7)
            End While
            SDR.Close()
            SDR = Nothing

        Catch ex As Exception
            Throw ex
        Finally
            If ConnClose Then pSqlConn.Close()
            If ConnClose Then pSqlConn.Dispose()
            If ConnClose Then pSqlConn = Nothing
            SQLcmd.Dispose()
            SQLcmd = Nothing
        End Try

        Return True

    End Function

#End Region

#Region "System Settings"

    Public Sub LoadYourCompanyID()
        Try
            ' Reads the company details parameter record with code Parm_YourCompanyDetails and ID
            ' "YOURCOMP" and copies its text value into gYourCompanyOrgID.
            Dim TmpParm As New Parms
            TmpParm.Initialise()
            TmpParm.Code = SOLMELIN.MyEnums.Parm_YourCompanyDetails
            TmpParm.ID = "YOURCOMP"
            TmpParm.GetParmRecord(False)
            ' A missing record or empty value stops startup with a descriptive exception, which
            ' the Catch rethrows unchanged.
            If TmpParm.CharValue Is Nothing Then Throw New Exception("Your Company Details not setup in Systems Parameters")
            gYourCompanyOrgID = TmpParm.CharValue
            If gYourCompanyOrgID = Nothing Then gYourCompanyOrgID = ""
            TmpParm = Nothing
        Catch ex As Exception
            Throw
        End Try
    End Sub

#End Region

#Region "Account Transctions Reports"

    Public Function GetTransactionsDataTable(ByVal pStoredProcedure As String, ByVal pStartDate As Date, ByVal pEndDate As Date, ByVal pViewAdjustments As Boolean, ByVal pPropertyID As Integer, ByVal pUsePaymentDate As Boolean) As DataTable

        Dim Dt As New DataTable
        Dim SQLConn As New SqlClient.SqlConnection(gConn)
        Dim SQLCmd As SqlClient.SqlCommand = SQLConn.CreateCommand
        ' The procedure name comes from the caller, so any procedure used here must accept exactly
        ' these five parameters.
        SQLCmd.CommandText = pStoredProcedure
        SQLCmd.Parameters.Add("@StartDate", SqlDbType.DateTime).Value = pStartDate
        SQLCmd.Parameters.Add("@EndDate", SqlDbType.DateTime).Value = pEndDate
        SQLCmd.Parameters.Add("@ViewAdjustments", SqlDbType.Bit).Value = pViewAdjustments
        ' A property ID of 0 is sent as SQL NULL rather than as the number 0.
        If pPropertyID = 0 Then
            SQLCmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = DBNull.Value
        Else
            SQLCmd.Parameters.Add("@PropertyID", SqlDbType.Int).Value = pPropertyID
        End If
        SQLCmd.Parameters.Add("@UsePaymentDate", SqlDbType.Bit).Value = pUsePaymentDate
        SQLCmd.CommandType = CommandType.StoredProcedure
        Dim DA As New SqlClient.SqlDataAdapter(SQLCmd)
        Try
            SQLConn.Open()
            ' With no rows, Fill still returns an empty table.
            DA.Fill(Dt)
        Catch ex As SqlClient.SqlException
            Throw
        Finally
            SQLConn.Close()
            SQLConn.Dispose()
            SQLConn = Nothing
            DA.Dispose()
            DA = Nothing
            SQLCmd.Dispose()
            SQLCmd = Nothing
        End Try

        Return Dt
    End Function

#End Region

#Region "SQL Database Updates"

    Public Function TestSQLConnectionAndCheckDBVersion(ByVal pApplicationVersion As String) As Boolean
        Dim Pass As Boolean = False
        Dim DBVersion As Decimal = 0
        Dim AppVersion As Decimal = 0
        ' An unparseable application version becomes 0, so any positive database version then
        ' compares as newer and the check fails.
        If Decimal.TryParse(pApplicationVersion, AppVersion) = False Then AppVersion = 0

        Dim SQLconn As New SqlClient.SqlConnection(gConn)
        Dim SQLcmd As SqlClient.SqlCommand = SQLconn.CreateCommand
        SQLcmd.CommandText = "uspGetDatabaseVersion"
        SQLcmd.CommandType = CommandType.StoredProcedure
        SQLcmd.Parameters.Add("@Version", SqlDbType.VarChar, 10).Direction = ParameterDirection.Output
        Try
            SQLconn.Open()
            SQLcmd.ExecuteNonQuery()
            ' The VarChar output is converted to Decimal, so "5.1" and "5.10" compare as equal
            ' versions.
            If SQLcmd.Parameters("@Version").Value IsNot DBNull.Value Then DBVersion = CType(SQLcmd.Parameters("@Version").Value, Decimal)
            ' Stored before the comparison so later code (for example the call that supplies
            ' PerformDBUpdates' starting version) can read the database version even when this
            ' check fails.
            gDatabaseVersion = DBVersion

            ' Only a database newer than the application fails. Example: app "5.12" with database
            ' 5.11 passes, so an update can follow, while app "5.11" with database 5.12 returns
            ' False.
            If DBVersion > AppVersion Then
                'Database is more recent than Application
                Pass = False
            ElseIf DBVersion < AppVersion Then
                'Database is less recent than Application
                Pass = True
            ElseIf DBVersion = AppVersion Then
                'Their equal
                Pass = True
            End If
        Catch ex As Exception
            Throw
        Finally
            SQLconn.Close()
            SQLconn.Dispose()
            SQLconn = Nothing
            SQLcmd.Dispose()
            SQLcmd = Nothing
        End Try

        Return Pass

    End Function

    Public Function PerformDBUpdates(ByVal pVersionFrom As Decimal, ByVal pVersionTo As Decimal) As Boolean

        ' Each entry maps a from version to a to version and names the embedded SQL script. The
        ' list order matters because the loop below chains entries.
        Dim DBUpdates As New List(Of DBUpdateInfo)
        DBUpdates.Add(New DBUpdateInfo(5.1D, 5.11D, "DB_510_511", True))
        DBUpdates.Add(New DBUpdateInfo(5.11D, 5.12D, "DB_511_512", True))

        Dim UpdateExists As Boolean = False
        ' After a successful update pVersionFrom moves to that entry's ToVersion, so a later entry
        ' starting there runs in the same pass. Example: starting at 5.1, DB_510_511 runs and
        ' moves the version to 5.11, then DB_511_512 matches and runs, ending at 5.12.
        For Each DBUp As DBUpdateInfo In DBUpdates
            If DBUp.FromVersion = pVersionFrom Then
                UpdateExists = True
                If DBUp.WarnUsers Then
                    'Update Database Required version from
                    If MessageBox.Show("This new version of " + gAppName + " requires a database upgrade" + Environment.NewLine +
                                    "Please ask all other users to exit " + gAppName + " to avoid losing their work before proceeding with the database upgrade" + Environment.NewLine + Environment.NewLine +
                                    "Proceed with Upgrade now?", "Database Upgrade Required Now. Please ask all other users to exit", MessageBoxButtons.YesNo, MessageBoxIcon.Warning) = DialogResult.Yes Then
                        ' Backup comes first so that UpdateDatabase has a .bak file to restore
                        ' from if its script fails.
                        If BackupDatabase(DBUp.ResourceFile) Then
                            If UpdateDatabase(DBUp.ResourceFile) Then
                                pVersionFrom = DBUp.ToVersion
                            End If
                        End If
                    Else
                        ' Declining the prompt aborts with an exception rather than letting the
                        ' application run against an older schema.
                        Throw New Exception("Unable to start " + gAppName + Environment.NewLine + "Please update database before proceeding")
                        'application will exit
                    End If
                End If
            End If
        Next

        ' pVersionTo only appears in this message. The chain is driven entirely by matching
        ' FromVersion values.
        If UpdateExists = False Then
            'Error No Update subroutine to update from pVersionFrom to pVersionTo
            Throw New Exception("No Option exists to update Database from version " + pVersionFrom.ToString + " to " + pVersionTo.ToString)
        End If

        Return True

    End Function

    Public Function BackupDatabase(ByVal pDBUpdateResourceFileName As String) As Boolean
        ' The backup file name joins the system path, the script name and the database name. For
        ' example, script DB_510_511 and database MyDb give "...\DBUpdate_DB_510_511MyDb.bak".
        ' RestoreDatabase rebuilds the same name, so both must be called with the same script
        ' name.
        If IO.File.Exists(gInsightSystemPath + "\DBUpdate_" + pDBUpdateResourceFileName + gSQLDatabaseName + ".bak") Then
            IO.File.Delete(gInsightSystemPath + "\DBUpdate_" + pDBUpdateResourceFileName + gSQLDatabaseName + ".bak")
        End If

        ' Closing brackets are doubled for use inside [ ] identifiers, and single quotes are
        ' doubled for use inside N'...' literals, because these values are concatenated into the
        ' script text.
        Dim SafeDBName As String = Replace(gSQLDatabaseName, "]", "]]")
        Dim SafeDBText As String = Replace(gSQLDatabaseName, "'", "''")
        Dim SafeBackupFile As String = Replace(gInsightSystemPath + "\DBUpdate_" + pDBUpdateResourceFileName + gSQLDatabaseName + ".bak", "'", "''")

        ' Single-user mode with rollback immediate disconnects other sessions and rolls back their
        ' open work so the backup sees a quiet database. Multi-user mode is switched back at the
        ' end. BACKUP runs on the server, so the path must be valid from the SQL Server side as
        ' well as for the local File.Exists check.
        Dim SQLCode As String = "USE Master" + Environment.NewLine +
                                "Alter database [" + SafeDBName + "] " +
                                " set single_user with rollback immediate " + vbCrLf +
                                "BACKUP DATABASE [" + SafeDBName + "] TO  DISK = N'" + SafeBackupFile + "' WITH NOFORMAT, INIT, " +
                                " NAME = N'" + SafeDBText + "-Upgrade DB Backup', SKIP, NOREWIND, NOUNLOAD" + Environment.NewLine +
                                "Alter database [" + SafeDBName + "] " +
                                " set multi_user" + Environment.NewLine

        Dim SQLconn As New SqlClient.SqlConnection(gConn)
        ' Clears this application's pooled connections for the same connection string so idle
        ' pooled sessions do not hold the database open.
        SqlClient.SqlConnection.ClearPool(SQLconn)
        Dim SQLcmd As SqlClient.SqlCommand = SQLconn.CreateCommand
        SQLcmd.CommandType = CommandType.Text
        SQLcmd.CommandText = SQLCode
        Try
            SQLconn.Open()
            SQLcmd.ExecuteNonQuery()
        Catch ex As Exception
            ' Any failure is rewrapped with the inner message when present, and the upgrade stops
            ' before the update script runs.
            Throw New Exception("Unable to Backup Database" + Environment.NewLine + If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message) + Environment.NewLine + "Please Contact " + gAppName + " Support to resolve this issue before continuing with the upgrade")
        Finally
            SQLconn.Close()
            SQLconn.Dispose()
            SQLconn = Nothing
        End Try

        Return True
    End Function

    Public Function RestoreDatabase(ByVal pDBUpdateResourceFileName As String) As Boolean

        ' Restore needs the file written by BackupDatabase for the same script name; without it
        ' nothing is attempted.
        If Not IO.File.Exists(gInsightSystemPath + "\DBUpdate_" + pDBUpdateResourceFileName + gSQLDatabaseName + ".bak") Then
            Throw New Exception("Problem Restoring Database. Unable to locate SQL Backup File :" + gInsightSystemPath + "\DBUpdate_" + pDBUpdateResourceFileName + gSQLDatabaseName + ".bak")
        End If

        Dim SafeDBName As String = Replace(gSQLDatabaseName, "]", "]]")
        Dim SafeBackupFile As String = Replace(gInsightSystemPath + "\DBUpdate_" + pDBUpdateResourceFileName + gSQLDatabaseName + ".bak", "'", "''")

        ' FILE = 1 picks the first backup set in the file. The backup is written WITH INIT, so
        ' that set is the one just taken. REPLACE lets it overwrite the existing database.
        Dim SQLcode As String = "USE Master" + Environment.NewLine +
                        "Alter database [" + SafeDBName + "] " +
                        " set single_user with rollback immediate" + Environment.NewLine +
                        "RESTORE DATABASE [" + SafeDBName + "] FROM  DISK = N'" + SafeBackupFile + "' WITH FILE = 1,  NOUNLOAD,  REPLACE" + Environment.NewLine +
                        "Alter database [" + SafeDBName + "] " +
                        " set multi_user" + Environment.NewLine

        Dim SQLconn As New SqlClient.SqlConnection(gConn)
        SqlClient.SqlConnection.ClearPool(SQLconn)
        Dim SQLcmd As SqlClient.SqlCommand = SQLconn.CreateCommand
        SQLcmd.CommandType = CommandType.Text
        SQLcmd.CommandText = SQLcode
        Try
            SQLconn.Open()
            SQLcmd.ExecuteNonQuery()
        Catch ex As Exception
            Throw New Exception("Unable to Restore Database" + Environment.NewLine + Environment.NewLine + If(ex.InnerException IsNot Nothing, ex.InnerException.Message, ex.Message) + Environment.NewLine + "Please Contact " + gAppName + " Support to resolve this issue before continuing with the upgrade")
        Finally
            SQLconn.Close()
            SQLconn.Dispose()
            SQLconn = Nothing
        End Try
        Return True

    End Function

    Public Function UpdateDatabase(ByVal pResourceFileName As String) As Boolean

        Dim SQLCode As String
        Try
            ' A missing resource makes GetObject return Nothing, so ToString throws and the Catch
            ' turns it into the "Unable to locate" message.
            SQLCode = My.Resources.ResourceManager.GetObject(pResourceFileName).ToString
        Catch ex As Exception
            Throw New Exception("Unable to locate SQL Update Resource File :" + pResourceFileName)
        End Try
        If SQLCode Is Nothing Then
            Throw New Exception("Unable to locate SQL Update Resource File :" + pResourceFileName)
        End If

        Dim SQLconn As New SqlClient.SqlConnection(gConn)
        SqlClient.SqlConnection.ClearPool(SQLconn)
        Dim SQLcmd As SqlClient.SqlCommand = SQLconn.CreateCommand
        SQLcmd.CommandType = CommandType.Text
        ' The whole script is sent as one command, so it must be valid as a single batch.
        ' SqlCommand does not split on GO separators.
        SQLcmd.CommandText = SQLCode
        Try
            SQLconn.Open()
            SQLcmd.ExecuteNonQuery()
        Catch ex As Exception
            ' A failed script restores the backup taken just before it, returning the database to
            ' its pre-update state. The new exception is then thrown, carrying both inner and
            ' outer messages.
            Call RestoreDatabase(pResourceFileName) ' - Upgrade failed
            Throw New Exception("Unable to update Database using " + pResourceFileName + Environment.NewLine + If(ex.InnerException IsNot Nothing, ex.InnerException.Message, "") + Environment.NewLine + ex.Message + Environment.NewLine + "Please Contact " + gAppName + " Support to resolve this issue")
        Finally
            SQLconn.Close()
            SQLconn.Dispose()
            SQLconn = Nothing
        End Try

        Return True
    End Function

#End Region

    Public Sub LoadCodeLookUpList(ByVal pParmCodeType As Integer, ByVal pLookUpList As LookUpEdit, ByVal pRILookUpList As RepositoryItemLookUpEdit, ByVal pIncludeAllOptionID0 As Boolean, ByVal pIncludeAllOptionStar As Boolean, ByVal pDefaultToFirst As Boolean)
        Try
            ' Builds Code/Description pairs from the cached gParameters, so no database round trip
            ' happens here.
            Dim CL As New List(Of SOLMELIN.CodeList)

            'Load Codes List
            If pIncludeAllOptionStar Then CL.Add(New SOLMELIN.CodeList("*", "All"))
            For Each L As Parms In (From Pr In gParameters Where Pr.Code = pParmCodeType).ToList
                ' Rows whose ID is "0" are left out unless pIncludeAllOptionID0 is set. The "*"
                ' entry, when requested, always comes first.
                If L.ID <> "0" OrElse (pIncludeAllOptionID0 And L.ID = "0") Then
                    CL.Add(New SOLMELIN.CodeList(L.ID.Trim, L.CharValue))
                End If
            Next

            'Set the Properties of the Lookup
            Dim LookUpProperties As RepositoryItemLookUpEdit = Nothing
            If pLookUpList IsNot Nothing Then LookUpProperties = pLookUpList.Properties
            ' When both a LookUpEdit and a repository item are given, the repository item is the
            ' one configured. With neither, the With block fails and the error goes to the handler
            ' below.
            If pRILookUpList IsNot Nothing Then LookUpProperties = pRILookUpList

            With LookUpProperties
                .ValueMember = "Code"
                .DisplayMember = "Description"

                .DataSource = CL
                'Configure RepItem LUE like Combobox without a dropdown
                .ShowHeader = False
                .ForceInitialize()
                ' PopulateColumns makes one column per public property of CodeList, and the code
                ' indexes up to column 8. Column 1 is the only one left visible, so the lookup
                ' behaves like a plain dropdown of descriptions.
                .PopulateColumns()
                .Columns(0).Visible = False 'Code
                .Columns(2).Visible = False
                .Columns(3).Visible = False
                .Columns(4).Visible = False
                .Columns(5).Visible = False
                .Columns(6).Visible = False
                .Columns(7).Visible = False
                .Columns(8).Visible = False
            End With

            'Default Selected Value
            If pLookUpList IsNot Nothing Then
                If pDefaultToFirst Then
                    ' Defaults to the first code when nothing is selected yet, and forces it
                    ' whenever the list has exactly one entry. For example, with the "*" option on
                    ' and no matching parameters, the list holds only "*" and EditValue becomes
                    ' "*".
                    If ((CL.Count > 0 AndAlso pLookUpList.EditValue Is Nothing) Or CL.Count = 1) Then
                        pLookUpList.EditValue = CL(0).Code
                    End If
                End If
            End If

        Catch ex As Exception
            ' Errors are reported through the shared handler rather than rethrown, so the caller
            ' continues even if the lookup was left unconfigured.
            ErrorHandler.UnhandledExceptionHandler(ex, "",
                                                       gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
        End Try
    End Sub

End Module
