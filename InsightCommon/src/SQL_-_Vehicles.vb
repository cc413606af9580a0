' Three structures each map rows from SQL Server stored procedures onto their public fields and
' write those fields back. Every method opens its own connection from gConn, fills parameters from
' the current field values, runs one named procedure and closes the connection in Finally; only
' AddZeroProductStockLevel can instead join a connection and transaction the caller supplies. The
' key fields must be set before Read: Registration for Vehicle, ID for ProductStockLevel, and the
' category, subcategory and product code for ProductLinks. Vehicle also keeps a per-vehicle
' folder, whose full path it stores in Dir, and keeps the global gVehicles list in step when
' gEnableVehicleManagement is set. Because these are structures, Read and Initialise change only
' the variable they are called on; a copy keeps its own values.
Imports System.Data.SqlClient
Imports System.IO
Imports NorteVo

''' <summary>
''' One vehicle record, keyed by Registration, with its dates, costs, insurance, purchase, sale and
''' lease details and the maintenance rows that Read loads with it.
''' </summary>
Public Structure Vehicle
    ''' <summary>
    ''' Every procedure call finds the vehicle by this value, which is sent as NVarChar of size 10.
    ''' </summary>
    Public Registration As String '(Key)
    Public Status As String
    Public BranchID As Integer

    Public Type As String
    Public VIN As String
    Public Make As String 'manufacturer
    Public Model As String
    Public Colour As String
    Public EngineSize As Integer
    Public FuelType As String
    Public Emissions As Integer
    Public YearofManufacture As Integer
    Public RegisteredOwner As String

    ''' <summary>
    ''' A date left at Nothing equals Date.MinValue, and AddUpdate sends DBNull for it instead of
    ''' that value.
    ''' </summary>
    Public MOTExpireDate As Date
    Public TaxExpireDate As Date
    ''' <summary>
    ''' Read stores 0 here when the column is null, so a null money value in the database comes back
    ''' as 0.
    ''' </summary>
    Public AnnualVEDRate As Decimal '(money)
    ''' <summary>
    ''' Read fills this from a string column; assigning a string to a Char keeps its first
    ''' character.
    ''' </summary>
    Public InsurancePolicyType As Char '(nchar)
    Public InsuranceExpireDate As Date
    Public InsurancyPolicyNumber As String
    Public InsuranceCompayDetails As String

    Public CurrentValue As Decimal '(money)
    Public ValuationDate As Date
    Public PurchaseType As String
    Public PurchasePrice As Decimal '(money)
    Public PurchaseDate As Date
    Public PurchaseNotes As String
    Public SalePrice As Decimal '(money)
    Public SaleDate As Date
    Public SaleNotes As String
    Public LeaseStart As Date
    Public LeaseEnd As Date
    Public LeaseCostPCM As Decimal '(money)
    Public LeaseNotes As String

    Public Notes As String

    ''' <summary>
    ''' Set only by CreateDirectory, and only when it receives a non-empty base path; AddUpdate
    ''' never sends it to the database.
    ''' </summary>
    Public Dir As String

    Public DepreciationType As Char
    Public DepreciationRate As Decimal

    ''' <summary>
    ''' Read replaces this with a new list built from the second result set of uspRetrieveVehicle.
    ''' </summary>
    Public VehicleMaintenanceRecord As List(Of VehicleMaintenance)

    ''' <summary>
    ''' Resets fields to their type defaults: Nothing for strings and the list, 0 for numbers,
    ''' Date.MinValue for dates and Chr(0) for chars. Calling it before Read matters because Read
    ''' leaves a field unchanged when its column is null.
    ''' </summary>
    Public Sub Initialise()
        Registration = Nothing
        BranchID = Nothing
        Status = Nothing
        Type = Nothing
        VIN = Nothing
        Make = Nothing
        Model = Nothing
        Colour = Nothing
        EngineSize = Nothing

        FuelType = Nothing
        Emissions = Nothing
        YearofManufacture = Nothing
        RegisteredOwner = Nothing

        MOTExpireDate = Nothing
        TaxExpireDate = Nothing
        AnnualVEDRate = Nothing
        InsurancePolicyType = Nothing
        InsuranceExpireDate = Nothing
        InsurancyPolicyNumber = Nothing
        InsuranceCompayDetails = Nothing

        CurrentValue = Nothing
        ValuationDate = Nothing
        PurchaseType = Nothing
        PurchasePrice = Nothing
        PurchaseDate = Nothing
        PurchaseNotes = Nothing
        SalePrice = Nothing
        SaleDate = Nothing
        SaleNotes = Nothing
        LeaseStart = Nothing
        LeaseEnd = Nothing
        LeaseCostPCM = Nothing
        LeaseNotes = Nothing

        Notes = Nothing

        VehicleMaintenanceRecord = Nothing

        DepreciationType = Nothing
        DepreciationRate = Nothing
    End Sub
    ''' <summary>
    ''' Loads the vehicle whose Registration is already set, then its maintenance rows, then makes
    ''' sure its folder exists. Most fields are written only when their column is not null, so stale
    ''' values survive unless Initialise ran first. The money fields and PurchaseDate are the
    ''' exceptions and are reset on null. Columns 0, 34 and 35 are not read.
    ''' </summary>
    Public Sub Read(ByVal pInsightPathCurrent As String)
        Dim cn As New SqlConnection(gConn)
        Dim cm As SqlCommand = cn.CreateCommand

        cm.Parameters.Add("@Registration", SqlDbType.NVarChar, 10).Value = Registration

        cm.CommandText = "uspRetrieveVehicle"
        cm.CommandType = Data.CommandType.StoredProcedure

        Try

            cn.Open()
            Dim rst As SqlClient.SqlDataReader = cm.ExecuteReader()

            ' If the procedure returns more than one row, each row overwrites the fields and the
            ' last row wins. With no rows the fields stay as they were, but maintenance is still
            ' read.
            While rst.Read

                If Not rst.IsDBNull(1) Then Status = rst.GetString(1)
                If Not rst.IsDBNull(2) Then Type = rst.GetString(2)
                If Not rst.IsDBNull(3) Then VIN = rst.GetString(3)

                If Not rst.IsDBNull(4) Then Make = rst.GetString(4)
                If Not rst.IsDBNull(5) Then Model = rst.GetString(5)
                If Not rst.IsDBNull(6) Then Colour = rst.GetString(6)
                If Not rst.IsDBNull(7) Then EngineSize = rst.GetInt32(7)
                If Not rst.IsDBNull(8) Then FuelType = rst.GetString(8)
                If Not rst.IsDBNull(9) Then Emissions = rst.GetInt32(9)
                If Not rst.IsDBNull(10) Then YearofManufacture = rst.GetInt32(10)
                If Not rst.IsDBNull(11) Then RegisteredOwner = rst.GetString(11)
                If Not rst.IsDBNull(12) Then MOTExpireDate = rst.GetDateTime(12)
                If Not rst.IsDBNull(13) Then TaxExpireDate = rst.GetDateTime(13)
                ' GetSqlMoney returns a SqlMoney, which is converted to the Decimal field on
                ' assignment.
                If Not rst.IsDBNull(14) Then AnnualVEDRate = rst.GetSqlMoney(14) Else AnnualVEDRate = 0
                If Not rst.IsDBNull(15) Then InsurancePolicyType = rst.GetString(15)
                If Not rst.IsDBNull(16) Then InsuranceExpireDate = rst.GetDateTime(16)
                If Not rst.IsDBNull(17) Then InsurancyPolicyNumber = rst.GetString(17)
                If Not rst.IsDBNull(18) Then InsuranceCompayDetails = rst.GetString(18)
                If Not rst.IsDBNull(19) Then CurrentValue = rst.GetSqlMoney(19) Else CurrentValue = 0
                If Not rst.IsDBNull(20) Then ValuationDate = rst.GetDateTime(20)
                If Not rst.IsDBNull(21) Then PurchaseType = rst.GetString(21)
                If Not rst.IsDBNull(22) Then PurchasePrice = rst.GetSqlMoney(22) Else PurchasePrice = 0
                ' Unlike the other dates, PurchaseDate is cleared on null, so AddUpdate will later
                ' send DBNull for it.
                If Not rst.IsDBNull(23) Then PurchaseDate = rst.GetDateTime(23) Else PurchaseDate = Nothing
                If Not rst.IsDBNull(24) Then PurchaseNotes = rst.GetString(24)
                If Not rst.IsDBNull(25) Then SalePrice = rst.GetSqlMoney(25) Else SalePrice = 0
                If Not rst.IsDBNull(26) Then SaleDate = rst.GetDateTime(26)
                If Not rst.IsDBNull(27) Then SaleNotes = rst.GetString(27)
                If Not rst.IsDBNull(28) Then LeaseStart = rst.GetDateTime(28)
                If Not rst.IsDBNull(29) Then LeaseEnd = rst.GetDateTime(29)
                If Not rst.IsDBNull(30) Then LeaseCostPCM = rst.GetSqlMoney(30) Else LeaseCostPCM = 0
                If Not rst.IsDBNull(31) Then LeaseNotes = rst.GetString(31)

                If Not rst.IsDBNull(32) Then Notes = rst.GetString(32)
                If Not rst.IsDBNull(33) Then BranchID = rst.GetInt32(33)
                ' Columns 34 and 35 are skipped.
                If Not rst.IsDBNull(36) Then DepreciationType = rst.GetString(36)
                If Not rst.IsDBNull(37) Then DepreciationRate = rst.GetDecimal(37)
            End While

            ' Moves to the second result set, which holds the maintenance rows. If the procedure
            ' returns no second set, the loop below does not run and the list stays empty.
            rst.NextResult()

            Dim vm As New VehicleMaintenance : vm = Nothing
            Dim vmList As New List(Of VehicleMaintenance)

            While rst.Read

                ' Clears every field of vm for each row, so a null column cannot keep the previous
                ' row's value. Column 1 is not read.
                vm = Nothing

                If Not rst.IsDBNull(0) Then vm.ID = rst.GetInt32(0)
                If Not rst.IsDBNull(2) Then vm.MaintenanceDate = rst.GetDateTime(2)
                If Not rst.IsDBNull(3) Then vm.Description = rst.GetString(3)
                If Not rst.IsDBNull(4) Then vm.Mileage = rst.GetInt32(4)
                If Not rst.IsDBNull(5) Then vm.Location = rst.GetString(5)
                If Not rst.IsDBNull(6) Then vm.Notes = rst.GetString(6)
                If Not rst.IsDBNull(7) Then vm.FileName = rst.GetString(7)
                ' Explicitly 0 on null so the test below does not depend on what was left in vm.
                If Not rst.IsDBNull(8) Then vm.ExpenseID = rst.GetInt32(8) Else vm.ExpenseID = 0

                ' Only rows with a positive expense ID load their expense entry. Each such row
                ' triggers its own Read on that entry while this reader is still open.
                If vm.ExpenseID > 0 Then
                    vm.ExpenseEntry = Nothing
                    vm.ExpenseEntry.ID = vm.ExpenseID
                    vm.ExpenseEntry.Read()
                End If

                vmList.Add(vm)
            End While

            ' Assigned only after every row is read; if an exception is thrown, the previous list
            ' stays.
            VehicleMaintenanceRecord = vmList

            rst.Close()

            ' Runs only after both result sets were read without an exception; on success it sets
            ' Dir.
            CreateDirectory(pInsightPathCurrent)

        Catch ex As Exception
            ' Rethrows with the original stack trace, after Finally has closed and disposed the
            ' connection and command.
            Throw
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            cm.Dispose()
            cm = Nothing
        End Try

    End Sub
    ''' <summary>
    ''' Writes every persisted field to uspUpdateVehicle, then ensures the folder exists and
    ''' registers the vehicle in gVehicles. LastUpdated-style values are not fields here; the user
    ''' is passed in as pUserID.
    ''' </summary>
    Public Sub AddUpdate(ByVal pUserID As String, ByVal pInsightPathCurrent As String)

        Dim cn As New SqlConnection(gConn)
        Dim cm As SqlCommand = cn.CreateCommand

        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "uspUpdateVehicle"

        cm.Parameters.Add("@Registration", SqlDbType.NVarChar, 10).Value = Registration
        cm.Parameters.Add("@Status", SqlDbType.NVarChar, 10).Value = Status
        cm.Parameters.Add("@BranchID", SqlDbType.Int).Value = BranchID
        cm.Parameters.Add("@Type", SqlDbType.NVarChar, 10).Value = Type
        cm.Parameters.Add("@VIN", SqlDbType.NVarChar, 17).Value = VIN
        cm.Parameters.Add("@Make", SqlDbType.NVarChar, 20).Value = Make
        cm.Parameters.Add("@Model", SqlDbType.NVarChar, 20).Value = Model
        cm.Parameters.Add("@Colour", SqlDbType.NVarChar, 20).Value = Colour
        cm.Parameters.Add("@EngineSize", SqlDbType.Int).Value = EngineSize
        cm.Parameters.Add("@FuelType", SqlDbType.NVarChar, 15).Value = FuelType
        cm.Parameters.Add("@Emissions", SqlDbType.Int).Value = Emissions
        cm.Parameters.Add("@YearofManufacture", SqlDbType.Int).Value = YearofManufacture
        cm.Parameters.Add("@RegisteredOwner", SqlDbType.NVarChar, 50).Value = RegisteredOwner
        ' Each date parameter starts as DBNull and is overwritten only when the field differs from
        ' Nothing. For example, an unset MOTExpireDate equals Date.MinValue, so DBNull is sent.
        ' Integer and money fields have no such check, so an unset one is sent as 0.
        cm.Parameters.Add("@MOTExpireDate", SqlDbType.DateTime).Value = DBNull.Value
        ' For a Date, comparing with Nothing means comparing with Date.MinValue.
        If MOTExpireDate <> Nothing Then cm.Parameters(cm.Parameters.IndexOf("@MOTExpireDate")).Value = MOTExpireDate
        cm.Parameters.Add("@TaxExpireDate", SqlDbType.DateTime).Value = DBNull.Value
        If TaxExpireDate <> Nothing Then cm.Parameters(cm.Parameters.IndexOf("@TaxExpireDate")).Value = TaxExpireDate
        cm.Parameters.Add("@AnnualVEDRate", SqlDbType.Money).Value = AnnualVEDRate
        ' Sent as a single NChar; Read fills it from column 15.
        cm.Parameters.Add("@InsurancePolicyType", SqlDbType.NChar, 1).Value = InsurancePolicyType
        cm.Parameters.Add("@InsuranceExpireDate", SqlDbType.DateTime).Value = DBNull.Value
        If InsuranceExpireDate <> Nothing Then cm.Parameters(cm.Parameters.IndexOf("@InsuranceExpireDate")).Value = InsuranceExpireDate
        cm.Parameters.Add("@InsurancyPolicyNumber", SqlDbType.NVarChar, 20).Value = InsurancyPolicyNumber
        cm.Parameters.Add("@InsuranceCompayDetails", SqlDbType.NVarChar, 2048).Value = InsuranceCompayDetails

        cm.Parameters.Add("@CurrentValue", SqlDbType.Money).Value = CurrentValue
        cm.Parameters.Add("@ValuationDate", SqlDbType.DateTime).Value = DBNull.Value
        If ValuationDate <> Nothing Then cm.Parameters(cm.Parameters.IndexOf("@ValuationDate")).Value = ValuationDate
        cm.Parameters.Add("@PurchaseType", SqlDbType.NVarChar, 20).Value = PurchaseType
        cm.Parameters.Add("@PurchasePrice", SqlDbType.Money).Value = PurchasePrice
        cm.Parameters.Add("@PurchaseDate", SqlDbType.DateTime).Value = DBNull.Value
        If PurchaseDate <> Nothing Then cm.Parameters(cm.Parameters.IndexOf("@PurchaseDate")).Value = PurchaseDate
        cm.Parameters.Add("@PurchaseNotes", SqlDbType.NVarChar, 2048).Value = PurchaseNotes
        cm.Parameters.Add("@SalePrice", SqlDbType.Money).Value = SalePrice
        cm.Parameters.Add("@SaleDate", SqlDbType.DateTime).Value = DBNull.Value
        If SaleDate <> Nothing Then cm.Parameters(cm.Parameters.IndexOf("@SaleDate")).Value = SaleDate
        cm.Parameters.Add("@SaleNotes", SqlDbType.NVarChar, 2048).Value = SaleNotes
        cm.Parameters.Add("@LeaseStart", SqlDbType.DateTime).Value = DBNull.Value
        If LeaseStart <> Nothing Then cm.Parameters(cm.Parameters.IndexOf("@LeaseStart")).Value = LeaseStart
        cm.Parameters.Add("@LeaseEnd", SqlDbType.DateTime).Value = DBNull.Value
        If LeaseEnd <> Nothing Then cm.Parameters(cm.Parameters.IndexOf("@LeaseEnd")).Value = LeaseEnd
        cm.Parameters.Add("@LeaseCostPCM", SqlDbType.Money).Value = LeaseCostPCM
        cm.Parameters.Add("@LeaseNotes", SqlDbType.NVarChar, 2048).Value = LeaseNotes

        cm.Parameters.Add("@Notes", SqlDbType.NVarChar, 2048).Value = Notes

        cm.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        ' Sent as Char(1), unlike InsurancePolicyType, which is NChar.
        cm.Parameters.Add("@DepreciationType", SqlDbType.Char, 1).Value = DepreciationType
        ' No precision or scale is set on this Decimal parameter.
        cm.Parameters.Add("@DepreciationRate", SqlDbType.Decimal).Value = DepreciationRate

        Try
            cn.Open()
            cm.ExecuteNonQuery()

            ' Runs only after the procedure succeeds, so a failed write creates no folder.
            CreateDirectory(pInsightPathCurrent)

            If gEnableVehicleManagement Then
                ' The Contains check stops a repeated save of the same registration from adding it
                ' to gVehicles twice.
                If Not gVehicles.Contains(Registration) Then gVehicles.Add(Registration)
            End If

        Catch ex As Exception
            Throw
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            cm.Dispose()
            cm = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Builds "&lt;base&gt;\Vehicle &lt;Registration&gt;". For example, base C:\Insight and
    ''' Registration AB12CDE give C:\Insight\Vehicle AB12CDE. It creates the folder if missing and
    ''' stores its full path in Dir. An empty or Nothing base path does nothing and leaves Dir
    ''' unchanged.
    ''' </summary>
    Private Sub CreateDirectory(ByVal pInsightPathCurrent As String)

        If Not String.IsNullOrEmpty(pInsightPathCurrent) Then

            Dim dirPath As String = pInsightPathCurrent & "\Vehicle " & Registration
            Dim di As DirectoryInfo = New DirectoryInfo(dirPath)

            ' Create is called only when the folder is absent, so an existing folder and its files
            ' are left alone.
            If Not di.Exists Then di.Create()

            Dir = di.FullName

        End If

    End Sub
    ''' <summary>
    ''' Removes the vehicle by Registration through uspDeleteVehicle. A failure in the procedure
    ''' call is reported through ErrorHandler and not rethrown, so the removal from gVehicles below
    ''' still runs. Failures in opening the connection do reach the caller.
    ''' </summary>
    Public Function Delete() As Integer

        Try

            Dim cn As New SqlConnection(gConn)
            cn.Open()

            Dim cm As SqlCommand = cn.CreateCommand

            cm.Parameters.Add("@Registration", SqlDbType.NVarChar, 10).Value = Registration
            cm.CommandText = "uspDeleteVehicle"
            cm.CommandType = Data.CommandType.StoredProcedure

            Try
                cm.ExecuteNonQuery()

            Catch ex As Exception
                ' Reports the error with the current user and application name; execution
                ' continues into Finally and then past this block.
                ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName)
            Finally
                cn.Close()
                cn.Dispose()
                cn = Nothing
                cm.Dispose()
                cm = Nothing
            End Try

            ' Runs whether or not the procedure call succeeded.
            If gEnableVehicleManagement Then gVehicles.Remove(Registration)

        Catch ex As Exception
            Throw
        End Try

        ' Nothing converts to 0 for an Integer, so each call that returns normally returns 0.
        Return Nothing
    End Function
End Structure


''' <summary>
''' One stock quantity for a product at a named location within a branch, keyed by ID.
''' </summary>
Public Structure ProductStockLevel
    Public ID As Integer
    Public BranchID As Integer
    Public ProductCode As String
    ''' <summary>
    ''' LocationPriority is stored and sent unchanged; nothing here orders by it.
    ''' </summary>
    Public LocationPriority As Integer
    Public Location As String
    Public StockLevel As Decimal
    Public LastUpdatedUser As String
    Public LastUpdatedTime As Date

    ''' <summary>
    ''' Loads the row for the ID already set. Column 0 is not read, a null column leaves its field
    ''' unchanged, and if several rows come back the last one wins.
    ''' </summary>
    Public Sub Read()

        Dim cn As New SqlConnection(gConn)
        Dim cm As SqlCommand = cn.CreateCommand

        cm.Parameters.Add("@ID", SqlDbType.Int).Value = ID

        cm.CommandText = "uspRetrieveProductStockLevel"
        cm.CommandType = Data.CommandType.StoredProcedure

        Try

            cn.Open()
            Dim rst As SqlClient.SqlDataReader = cm.ExecuteReader()

            While rst.Read

                If Not rst.IsDBNull(1) Then BranchID = rst.GetInt32(1)
                If Not rst.IsDBNull(2) Then ProductCode = rst.GetString(2)
                If Not rst.IsDBNull(3) Then LocationPriority = rst.GetInt32(3)
                If Not rst.IsDBNull(4) Then Location = rst.GetString(4)
                If Not rst.IsDBNull(5) Then StockLevel = rst.GetDecimal(5)
                If Not rst.IsDBNull(6) Then LastUpdatedUser = rst.GetString(6)
                If Not rst.IsDBNull(7) Then LastUpdatedTime = rst.GetDateTime(7)

            End While

            rst.Close()

        Catch ex As Exception
            Throw
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            cm.Dispose()
            cm = Nothing
        End Try
    End Sub
    Public Sub AddUpdate(ByVal pUserID As String)

        Dim cn As New SqlConnection(gConn)
        Dim cm As SqlCommand = cn.CreateCommand

        cm.CommandType = CommandType.StoredProcedure
        cm.CommandText = "uspUpdateProductStockLevel"

        cm.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        cm.Parameters.Add("@BranchID", SqlDbType.Int).Value = BranchID
        cm.Parameters.Add("@ProductCode", SqlDbType.NVarChar, 20).Value = ProductCode
        cm.Parameters.Add("@LocationPriority", SqlDbType.Int).Value = LocationPriority
        cm.Parameters.Add("@Location", SqlDbType.NVarChar, 100).Value = Location
        cm.Parameters.Add("@StockLevel", SqlDbType.Decimal).Value = StockLevel
        cm.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        Try
            cn.Open()
            cm.ExecuteNonQuery()

        Catch ex As Exception
            Throw
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            cm.Dispose()
            cm = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Runs uspAddZeroProductStockLevel either on its own or inside a caller's work. With pSQlConn
    ''' Nothing, it opens its own connection and transaction, then commits or rolls back and
    ''' disposes them itself. With a connection passed in, the caller must have opened it and must
    ''' pass the transaction running on it. The caller then owns commit, rollback and disposal.
    ''' StockLevel is not sent.
    ''' </summary>
    Public Sub AddZeroProductStockLevel(ByVal pSQlConn As SqlConnection, ByVal pSqlTrans As SqlTransaction, ByVal pUserID As String)

        Dim bOwnConnection As Boolean
        If pSQlConn Is Nothing Then
            bOwnConnection = True
            ' pSQlConn is ByVal, so replacing it here does not change the caller's variable.
            pSQlConn = New SqlConnection(gConn)
        End If

        If bOwnConnection Then
            pSQlConn.Open()
            pSqlTrans = pSQlConn.BeginTransaction
        End If

        Dim cm As SqlCommand
        cm = pSQlConn.CreateCommand
        cm.CommandType = CommandType.StoredProcedure
        ' Setting this is required when the connection has a pending transaction; with a caller's
        ' connection it must be that connection's transaction.
        cm.Transaction = pSqlTrans
        cm.CommandText = "uspAddZeroProductStockLevel"

        cm.Parameters.Add("@ID", SqlDbType.Int).Value = ID
        cm.Parameters.Add("@BranchID", SqlDbType.Int).Value = BranchID
        cm.Parameters.Add("@ProductCode", SqlDbType.NVarChar, 20).Value = ProductCode
        cm.Parameters.Add("@LocationPriority", SqlDbType.Int).Value = LocationPriority
        cm.Parameters.Add("@Location", SqlDbType.NVarChar, 100).Value = Location
        cm.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID

        Try
            cm.ExecuteNonQuery()

            ' A caller-supplied transaction is never committed here, so several calls can share
            ' one commit.
            If bOwnConnection Then pSqlTrans.Commit()

        Catch ex As Exception
            ' Rolls back only a transaction this method began; for a caller's transaction the
            ' exception is rethrown and the caller decides.
            If bOwnConnection Then pSqlTrans.Rollback()
            Throw
        Finally
            ' Only objects created here are closed and disposed; a caller's connection and
            ' transaction stay open for further work.
            If bOwnConnection Then
                pSQlConn.Close()
                pSQlConn.Dispose()
                pSQlConn = Nothing
                pSqlTrans.Dispose()
                pSqlTrans = Nothing
            End If
            cm.Dispose()
            cm = Nothing
        End Try
    End Sub
    ''' <summary>
    ''' Deletes the row with the current ID through uspDeleteProductStockLevel. A procedure failure
    ''' is reported through ErrorHandler and not rethrown, and the return value is always 0 when the
    ''' call returns.
    ''' </summary>
    Public Function Delete() As Integer

        Try

            Dim cn As New SqlConnection(gConn)
            cn.Open()

            Dim cm As SqlCommand = cn.CreateCommand

            cm.Parameters.Add("@ID", SqlDbType.Int).Value = ID
            cm.CommandText = "uspDeleteProductStockLevel"
            cm.CommandType = Data.CommandType.StoredProcedure

            Try
                cm.ExecuteNonQuery()

            Catch ex As Exception
                ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName)
            Finally
                cn.Close()
                cn.Dispose()
                cn = Nothing
                cm.Dispose()
                cm = Nothing
            End Try

        Catch ex As Exception
            Throw
        End Try


        Return Nothing
    End Function
End Structure

''' <summary>
''' One link between ProductCode and LinkedProductCode, filtered by category, subcategory and
''' product.
''' </summary>
Public Structure ProductLinks
    Public ID As Integer
    Public Type As Char
    Public Status As String
    Public Sequence As Integer
    Public ProductCategoryID As String
    Public ProductSubCategoryID As String
    Public ProductCode As String
    Public LinkedProductCode As String
    Public LastUpdatedUser As String
    Public LastUpdatedTime As Date
    ''' <summary>
    ''' Queries uspGetProductLinks using the current ProductCategoryID, ProductSubCategoryID and
    ''' ProductCode as filters, and pActiveOnly as a bit. Each returned row overwrites the fields,
    ''' including those filters, so afterwards the structure holds only the last row.
    ''' </summary>
    Public Sub Read(ByVal pActiveOnly As Boolean)

        Dim cn As New SqlConnection(gConn)
        Dim cm As SqlCommand = cn.CreateCommand

        cm.Parameters.Add("@CategoryID", SqlDbType.NVarChar, 10).Value = ProductCategoryID
        cm.Parameters.Add("@SubCategoryID", SqlDbType.NVarChar, 10).Value = ProductSubCategoryID
        ' Sent as NVarChar of size 10, while ProductStockLevel sends ProductCode with size 20.
        cm.Parameters.Add("@ProductCode", SqlDbType.NVarChar, 10).Value = ProductCode
        cm.Parameters.Add("@ActiveOnly", SqlDbType.Bit).Value = pActiveOnly
        cm.CommandText = "uspGetProductLinks"
        cm.CommandType = Data.CommandType.StoredProcedure

        Try

            cn.Open()
            Dim rst As SqlClient.SqlDataReader = cm.ExecuteReader()

            While rst.Read

                If Not rst.IsDBNull(0) Then ID = rst.GetInt32(0)
                If Not rst.IsDBNull(1) Then Type = rst.GetString(1)
                If Not rst.IsDBNull(2) Then Status = rst.GetString(2)
                If Not rst.IsDBNull(3) Then Sequence = rst.GetInt32(3)
                If Not rst.IsDBNull(4) Then ProductCategoryID = rst.GetString(4)
                If Not rst.IsDBNull(5) Then ProductSubCategoryID = rst.GetString(5)
                If Not rst.IsDBNull(6) Then ProductCode = rst.GetString(6)
                If Not rst.IsDBNull(7) Then LastUpdatedUser = rst.GetString(7)
                If Not rst.IsDBNull(8) Then LastUpdatedTime = rst.GetDateTime(8)
                ' Column 9 holds the linked code and is read after the audit columns 7 and 8.
                If Not rst.IsDBNull(9) Then LinkedProductCode = rst.GetString(9)

            End While

            rst.Close()

        Catch ex As Exception
            Throw
        Finally
            cn.Close()
            cn.Dispose()
            cn = Nothing
            cm.Dispose()
            cm = Nothing
        End Try
    End Sub
End Structure
