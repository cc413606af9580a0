' Loads a branch's profit and loss figures for a date range from the uspGetProfitAndLossFigures
' stored procedure and writes adjusted figures back as memo entries. Read first turns the VAT
' scheme parameter record into two flags. It then walks twelve result sets that alternate between
' manually entered (User) and automatically derived figures for six categories. Along the way it
' checks that every manual entry has a code and that no cost centre appears both manually and
' automatically. The private CostCentreToFind field passes the searched name from Read to the Find
' predicate. Update posts Taxation, Dividends and each element of UserUpdatedEntries, which Read
' never fills.
Imports System.Data.SqlClient

''' <summary>
''' As a Structure, assigning it copies every field, but the List fields in a copy still refer to
''' the same lists. Read and Update change the instance they are called on, so call them on the
''' variable itself and not on a copy.
''' </summary>
Public Structure ProfitAndLoss

    ''' <summary>
    ''' BranchID, StartDate and EndDate are inputs to Read and go straight to the stored procedure.
    ''' Update also stamps every memo entry with BranchID and EndDate.
    ''' </summary>
    Public BranchID As Integer
    Public StartDate As Date
    Public EndDate As Date
    ''' <summary>
    ''' Taxation and Dividends are filled from output parameters at the end of Read, and Update
    ''' writes them back as the PLTaxation and PLDividend memo entries.
    ''' </summary>
    Public Taxation As Decimal
    Public Dividends As Decimal

    ''' <summary>
    ''' These hold the manually entered figures, one list per category. Read requires every row in
    ''' them to carry a non-empty Code, and replaces each list with a new one on every call.
    ''' </summary>
    Public UserTurnover As List(Of ProfitAndLossCostCentreInfo)
    Public UserCostOfSales As List(Of ProfitAndLossCostCentreInfo)
    Public UserAdministrativeExpenses As List(Of ProfitAndLossCostCentreInfo)
    Public UserOtherIncome As List(Of ProfitAndLossCostCentreInfo)
    Public UserOtherExpenses As List(Of ProfitAndLossCostCentreInfo)
    Public UserProfitShare As List(Of ProfitAndLossCostCentreInfo)
    ''' <summary>
    ''' Holds the entries Update posts. Read neither creates nor fills this list, so the caller must
    ''' assign it before Update runs.
    ''' </summary>
    Public UserUpdatedEntries As List(Of ProfitAndLossCostCentreInfo)

    ''' <summary>
    ''' These hold the automatically derived figures per category. Read rejects any row here whose
    ''' cost centre already appears in the matching User list.
    ''' </summary>
    Public Turnover As List(Of ProfitAndLossCostCentreInfo)
    Public CostOfSales As List(Of ProfitAndLossCostCentreInfo)
    Public AdministrativeExpenses As List(Of ProfitAndLossCostCentreInfo)
    Public OtherIncome As List(Of ProfitAndLossCostCentreInfo)
    Public OtherExpenses As List(Of ProfitAndLossCostCentreInfo)
    Public ProfitShare As List(Of ProfitAndLossCostCentreInfo)

    ''' <summary>
    ''' List.Find's predicate receives only the element, so the name to compare against travels
    ''' through this field. It must be set just before each Find.
    ''' </summary>
    Private CostCentreToFind As String

    ''' <summary>
    ''' Rebuilds all twelve category lists from the database and sets Taxation and Dividends. Any
    ''' configuration problem found in the rows is raised as an Exception naming the cost centre.
    ''' When that happens, the lists keep whatever rows were read before the failure.
    ''' </summary>
    Public Sub Read(pFullYear As Boolean, pCaterForOpeningClosingStock As Boolean, pIncludeAdjustments As Boolean)

        '   PROFIT AND LOSS PARAMETERS
        '   10044 General Ledger Code
        '   10045 Sub Code

        Dim lVAT_FlatRate As Boolean
        Dim lVAT_Scheme_UsesCashAccounting As Boolean
        Dim lVAT_Scheme As String
        Dim lParms As Parms

        ' The record starts empty and only its Code is set, which selects the VAT scheme parameter
        ' for GetParmRecord to load.
        lParms = Nothing
        lParms.Code = Parms.enumParameterType.VATScheme
        lParms.GetParmRecord(False)

        ' The trimmed scheme text is sent as @VATScheme even when it matches none of the cases
        ' below.
        lVAT_Scheme = lParms.CharValue.Trim

        ' Maps the scheme text to two flags: FlatRateCashTurnover gives flat rate True and cash
        ' accounting True, while Cash gives False and True. Any unrecognised text falls through to
        ' Else and is treated exactly like Standard, with both flags False.
        If lParms.CharValue.Trim = "Standard" Then
            lVAT_FlatRate = False
            lVAT_Scheme_UsesCashAccounting = False
        ElseIf lParms.CharValue.Trim = "Cash" Then
            lVAT_FlatRate = False
            lVAT_Scheme_UsesCashAccounting = True
        ElseIf lParms.CharValue.Trim = "FlatRateBasicTurnover" Then
            lVAT_FlatRate = True
            lVAT_Scheme_UsesCashAccounting = False
        ElseIf lParms.CharValue.Trim = "FlatRateCashTurnover" Then
            lVAT_FlatRate = True
            lVAT_Scheme_UsesCashAccounting = True
        Else
            lVAT_FlatRate = False
            lVAT_Scheme_UsesCashAccounting = False
        End If

        ' Fresh lists on every call, so figures from an earlier Read are discarded rather than
        ' appended to.
        UserTurnover = New List(Of ProfitAndLossCostCentreInfo)
        UserCostOfSales = New List(Of ProfitAndLossCostCentreInfo)
        UserAdministrativeExpenses = New List(Of ProfitAndLossCostCentreInfo)
        UserOtherIncome = New List(Of ProfitAndLossCostCentreInfo)
        UserOtherExpenses = New List(Of ProfitAndLossCostCentreInfo)
        UserProfitShare = New List(Of ProfitAndLossCostCentreInfo)

        Turnover = New List(Of ProfitAndLossCostCentreInfo)
        CostOfSales = New List(Of ProfitAndLossCostCentreInfo)
        AdministrativeExpenses = New List(Of ProfitAndLossCostCentreInfo)
        OtherIncome = New List(Of ProfitAndLossCostCentreInfo)
        OtherExpenses = New List(Of ProfitAndLossCostCentreInfo)
        ProfitShare = New List(Of ProfitAndLossCostCentreInfo)

        Dim lPLCCInfo As ProfitAndLossCostCentreInfo

        ' One working record is reused for every row of every result set. All five of its fields
        ' are reassigned on each row, so no value leaks from the previous row.
        lPLCCInfo = Nothing

        Dim lcnSelect As SqlConnection
        Dim lcmSelect As SqlCommand
        Dim lprmParameter As SqlParameter
        Dim lrdrDataReader As SqlDataReader

        ' gConn supplies the connection string. The connection is opened inside the Try so that
        ' Finally can close and dispose it whether or not the read succeeds.
        lcnSelect = New SqlConnection(gConn)
        lcmSelect = lcnSelect.CreateCommand

        lcmSelect.CommandText = "uspGetProfitAndLossFigures"
        lcmSelect.CommandType = CommandType.StoredProcedure

        'Input 
        lprmParameter = lcmSelect.Parameters.Add("@BranchID", SqlDbType.Int)
        lprmParameter.Value = BranchID

        ' Dates are sent as DateTime, so any time component on StartDate or EndDate reaches the
        ' procedure as well.
        lprmParameter = lcmSelect.Parameters.Add("@StartDate", SqlDbType.DateTime)
        lprmParameter.Value = StartDate

        lprmParameter = lcmSelect.Parameters.Add("@EndDate", SqlDbType.DateTime)
        lprmParameter.Value = EndDate

        ' The three caller flags pass through as bits with no processing here.
        lprmParameter = lcmSelect.Parameters.Add("@FullYear", SqlDbType.Bit)
        lprmParameter.Value = pFullYear

        lprmParameter = lcmSelect.Parameters.Add("@CaterForOpeningClosingStock", SqlDbType.Bit)
        lprmParameter.Value = pCaterForOpeningClosingStock

        ' Fixed at 0 on every call made from this method.
        lprmParameter = lcmSelect.Parameters.Add("@OnlyRetainedProfit", SqlDbType.Bit)
        lprmParameter.Value = 0

        ' All three VAT parameters derive from the single scheme record read above, so they are
        ' always consistent with one another.
        lprmParameter = lcmSelect.Parameters.Add("@FlatRate", SqlDbType.Bit)
        lprmParameter.Value = lVAT_FlatRate

        lprmParameter = lcmSelect.Parameters.Add("@VATScheme", SqlDbType.VarChar, 50)
        lprmParameter.Value = lVAT_Scheme

        lprmParameter = lcmSelect.Parameters.Add("@VATScheme_CashAccounting", SqlDbType.Bit)
        lprmParameter.Value = lVAT_Scheme_UsesCashAccounting

        lprmParameter = lcmSelect.Parameters.Add("@IncludeAdjustments", SqlDbType.Bit)
        lprmParameter.Value = pIncludeAdjustments

        'Output
        lprmParameter = lcmSelect.Parameters.Add("@Taxation", SqlDbType.Money)
        lprmParameter.Direction = ParameterDirection.Output

        lprmParameter = lcmSelect.Parameters.Add("@Dividends", SqlDbType.Money)
        lprmParameter.Direction = ParameterDirection.Output

        lprmParameter = lcmSelect.Parameters.Add("@RetainedProfit", SqlDbType.Money)
        lprmParameter.Direction = ParameterDirection.Output

        Try
            lcnSelect.Open()

            ' The procedure must return twelve result sets in a fixed order: manual then automatic
            ' turnover, cost of sales, administrative expenses, other income, other expenses and
            ' profit share. Each NextResult advances exactly one set. If that order changes, rows
            ' land in the wrong lists and the duplicate checks compare the wrong pairs.
            lrdrDataReader = lcmSelect.ExecuteReader

            ' First set: manual turnover. Columns are read by position: 0 Code, 1 CostCentre, 2
            ' Net, 3 VAT, 4 Gross.
            Do While lrdrDataReader.Read
                'Code
                If Not lrdrDataReader.IsDBNull(0) Then
                    ' Text columns that are NULL become an empty string and money columns become
                    ' zero, so later comparisons never see Nothing from the database.
                    lPLCCInfo.Code = lrdrDataReader.GetString(0)
                Else
                    lPLCCInfo.Code = ""
                End If

                'Cost Centre
                If Not lrdrDataReader.IsDBNull(1) Then
                    lPLCCInfo.CostCentre = lrdrDataReader.GetString(1)
                Else
                    lPLCCInfo.CostCentre = ""
                End If

                'Net
                If Not lrdrDataReader.IsDBNull(2) Then
                    lPLCCInfo.Net = lrdrDataReader.GetSqlMoney(2)
                Else
                    lPLCCInfo.Net = 0
                End If

                'VAT
                If Not lrdrDataReader.IsDBNull(3) Then
                    lPLCCInfo.VAT = lrdrDataReader.GetSqlMoney(3)
                Else
                    lPLCCInfo.VAT = 0
                End If

                'Gross
                If Not lrdrDataReader.IsDBNull(4) Then
                    lPLCCInfo.Gross = lrdrDataReader.GetSqlMoney(4)
                Else
                    lPLCCInfo.Gross = 0
                End If

                ' A manual entry without a code stops the whole read, and that includes one whose
                ' Code column was NULL, since it became an empty string above.
                If lPLCCInfo.Code = "" Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Cost Centre '" & lPLCCInfo.CostCentre & "' does not have a SUB ID setup in the System Parameters record type " & (10045).ToString & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Please add a unique SUB ID to the cost centre in system parameters and try again")
                End If

                ' Rows keep the order the procedure returns them in. Repeats of the same cost
                ' centre within this list are not rejected.
                UserTurnover.Add(lPLCCInfo)
            Loop

            ' Second set: automatic turnover. It is checked against the manual turnover list just
            ' built, which is why the manual set has to arrive first.
            lrdrDataReader.NextResult()

            Do While lrdrDataReader.Read
                'Code
                If Not lrdrDataReader.IsDBNull(0) Then
                    lPLCCInfo.Code = lrdrDataReader.GetString(0)
                Else
                    lPLCCInfo.Code = ""
                End If

                'Cost Centre
                If Not lrdrDataReader.IsDBNull(1) Then
                    lPLCCInfo.CostCentre = lrdrDataReader.GetString(1)
                Else
                    lPLCCInfo.CostCentre = ""
                End If

                'Net
                If Not lrdrDataReader.IsDBNull(2) Then
                    lPLCCInfo.Net = lrdrDataReader.GetSqlMoney(2)
                Else
                    lPLCCInfo.Net = 0
                End If

                'VAT
                If Not lrdrDataReader.IsDBNull(3) Then
                    lPLCCInfo.VAT = lrdrDataReader.GetSqlMoney(3)
                Else
                    lPLCCInfo.VAT = 0
                End If

                'Gross
                If Not lrdrDataReader.IsDBNull(4) Then
                    lPLCCInfo.Gross = lrdrDataReader.GetSqlMoney(4)
                Else
                    lPLCCInfo.Gross = 0
                End If

                ' Must be assigned before the AddressOf below. A delegate to a Structure's
                ' instance method is bound to a copy of the instance taken when the delegate is
                ' created, so the field has to hold the name by then.
                CostCentreToFind = lPLCCInfo.CostCentre

                ' Find returns the first match, or the type's default value when none matches, and
                ' that default has Code Nothing. Manual entries always have a non-empty Code, so a
                ' non-Nothing result means the cost centre is set up both ways. Example:
                ' UserTurnover holds Rent with code R1; an automatic row for Rent finds it, gets
                ' Code R1, and Read throws.
                If UserTurnover.Find(AddressOf FindProfitAndLossCostCentreByName).Code IsNot Nothing Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Cost Centre '" & lPLCCInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                End If

                Turnover.Add(lPLCCInfo)
            Loop

            ' Third set: manual cost of sales, with the same columns and the same missing-code
            ' check as manual turnover.
            lrdrDataReader.NextResult()

            Do While lrdrDataReader.Read
                'Code
                If Not lrdrDataReader.IsDBNull(0) Then
                    lPLCCInfo.Code = lrdrDataReader.GetString(0)
                Else
                    lPLCCInfo.Code = ""
                End If

                'Cost Centre
                If Not lrdrDataReader.IsDBNull(1) Then
                    lPLCCInfo.CostCentre = lrdrDataReader.GetString(1)
                Else
                    lPLCCInfo.CostCentre = ""
                End If

                'Net
                If Not lrdrDataReader.IsDBNull(2) Then
                    lPLCCInfo.Net = lrdrDataReader.GetSqlMoney(2)
                Else
                    lPLCCInfo.Net = 0
                End If

                'VAT
                If Not lrdrDataReader.IsDBNull(3) Then
                    lPLCCInfo.VAT = lrdrDataReader.GetSqlMoney(3)
                Else
                    lPLCCInfo.VAT = 0
                End If

                'Gross
                If Not lrdrDataReader.IsDBNull(4) Then
                    lPLCCInfo.Gross = lrdrDataReader.GetSqlMoney(4)
                Else
                    lPLCCInfo.Gross = 0
                End If

                ' This message names the cost centre but not the category, and it is identical in
                ' all six manual loops.
                If lPLCCInfo.Code = "" Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Cost Centre '" & lPLCCInfo.CostCentre & "' does not have a SUB ID setup in the System Parameters record type " & (10045).ToString & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Please add a unique SUB ID to the cost centre in system parameters and try again")
                End If

                UserCostOfSales.Add(lPLCCInfo)
            Loop

            ' Fourth set: automatic cost of sales, compared only with UserCostOfSales.
            lrdrDataReader.NextResult()

            Do While lrdrDataReader.Read
                'Code
                If Not lrdrDataReader.IsDBNull(0) Then
                    lPLCCInfo.Code = lrdrDataReader.GetString(0)
                Else
                    lPLCCInfo.Code = ""
                End If

                'Cost Centre
                If Not lrdrDataReader.IsDBNull(1) Then
                    lPLCCInfo.CostCentre = lrdrDataReader.GetString(1)
                Else
                    lPLCCInfo.CostCentre = ""
                End If

                'Net
                If Not lrdrDataReader.IsDBNull(2) Then
                    lPLCCInfo.Net = lrdrDataReader.GetSqlMoney(2)
                Else
                    lPLCCInfo.Net = 0
                End If

                'VAT
                If Not lrdrDataReader.IsDBNull(3) Then
                    lPLCCInfo.VAT = lrdrDataReader.GetSqlMoney(3)
                Else
                    lPLCCInfo.VAT = 0
                End If

                'Gross
                If Not lrdrDataReader.IsDBNull(4) Then
                    lPLCCInfo.Gross = lrdrDataReader.GetSqlMoney(4)
                Else
                    lPLCCInfo.Gross = 0
                End If

                CostCentreToFind = lPLCCInfo.CostCentre

                ' Same dual-entry rule as for turnover. A cost centre can appear manually in one
                ' category and automatically in another without being caught, because each check
                ' looks at one category only.
                If UserCostOfSales.Find(AddressOf FindProfitAndLossCostCentreByName).Code IsNot Nothing Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Cost Centre '" & lPLCCInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                End If

                CostOfSales.Add(lPLCCInfo)
            Loop

            ' Fifth set: manual administrative expenses.
            lrdrDataReader.NextResult()

            Do While lrdrDataReader.Read
                'Code
                If Not lrdrDataReader.IsDBNull(0) Then
                    lPLCCInfo.Code = lrdrDataReader.GetString(0)
                Else
                    lPLCCInfo.Code = ""
                End If

                'Cost Centre
                If Not lrdrDataReader.IsDBNull(1) Then
                    lPLCCInfo.CostCentre = lrdrDataReader.GetString(1)
                Else
                    lPLCCInfo.CostCentre = ""
                End If

                'Net
                If Not lrdrDataReader.IsDBNull(2) Then
                    lPLCCInfo.Net = lrdrDataReader.GetSqlMoney(2)
                Else
                    lPLCCInfo.Net = 0
                End If

                'VAT
                If Not lrdrDataReader.IsDBNull(3) Then
                    lPLCCInfo.VAT = lrdrDataReader.GetSqlMoney(3)
                Else
                    lPLCCInfo.VAT = 0
                End If

                'Gross
                If Not lrdrDataReader.IsDBNull(4) Then
                    lPLCCInfo.Gross = lrdrDataReader.GetSqlMoney(4)
                Else
                    lPLCCInfo.Gross = 0
                End If

                If lPLCCInfo.Code = "" Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Cost Centre '" & lPLCCInfo.CostCentre & "' does not have a SUB ID setup in the System Parameters record type " & (10045).ToString & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Please add a unique SUB ID to the cost centre in system parameters and try again")
                End If

                UserAdministrativeExpenses.Add(lPLCCInfo)
            Loop

            ' Sixth set: automatic administrative expenses, compared with
            ' UserAdministrativeExpenses.
            lrdrDataReader.NextResult()

            Do While lrdrDataReader.Read
                'Code
                If Not lrdrDataReader.IsDBNull(0) Then
                    lPLCCInfo.Code = lrdrDataReader.GetString(0)
                Else
                    lPLCCInfo.Code = ""
                End If

                'Cost Centre
                If Not lrdrDataReader.IsDBNull(1) Then
                    lPLCCInfo.CostCentre = lrdrDataReader.GetString(1)
                Else
                    lPLCCInfo.CostCentre = ""
                End If

                'Net
                If Not lrdrDataReader.IsDBNull(2) Then
                    lPLCCInfo.Net = lrdrDataReader.GetSqlMoney(2)
                Else
                    lPLCCInfo.Net = 0
                End If

                'VAT
                If Not lrdrDataReader.IsDBNull(3) Then
                    lPLCCInfo.VAT = lrdrDataReader.GetSqlMoney(3)
                Else
                    lPLCCInfo.VAT = 0
                End If

                'Gross
                If Not lrdrDataReader.IsDBNull(4) Then
                    lPLCCInfo.Gross = lrdrDataReader.GetSqlMoney(4)
                Else
                    lPLCCInfo.Gross = 0
                End If

                CostCentreToFind = lPLCCInfo.CostCentre

                If UserAdministrativeExpenses.Find(AddressOf FindProfitAndLossCostCentreByName).Code IsNot Nothing Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Cost Centre '" & lPLCCInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                End If

                AdministrativeExpenses.Add(lPLCCInfo)
            Loop

            ' Seventh set: manual other income.
            lrdrDataReader.NextResult()

            Do While lrdrDataReader.Read
                'Code
                If Not lrdrDataReader.IsDBNull(0) Then
                    lPLCCInfo.Code = lrdrDataReader.GetString(0)
                Else
                    lPLCCInfo.Code = ""
                End If

                'Cost Centre
                If Not lrdrDataReader.IsDBNull(1) Then
                    lPLCCInfo.CostCentre = lrdrDataReader.GetString(1)
                Else
                    lPLCCInfo.CostCentre = ""
                End If

                'Net
                If Not lrdrDataReader.IsDBNull(2) Then
                    lPLCCInfo.Net = lrdrDataReader.GetSqlMoney(2)
                Else
                    lPLCCInfo.Net = 0
                End If

                'VAT
                If Not lrdrDataReader.IsDBNull(3) Then
                    lPLCCInfo.VAT = lrdrDataReader.GetSqlMoney(3)
                Else
                    lPLCCInfo.VAT = 0
                End If

                'Gross
                If Not lrdrDataReader.IsDBNull(4) Then
                    lPLCCInfo.Gross = lrdrDataReader.GetSqlMoney(4)
                Else
                    lPLCCInfo.Gross = 0
                End If

                If lPLCCInfo.Code = "" Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Cost Centre '" & lPLCCInfo.CostCentre & "' does not have a SUB ID setup in the System Parameters record type " & (10045).ToString & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Please add a unique SUB ID to the cost centre in system parameters and try again")
                End If

                UserOtherIncome.Add(lPLCCInfo)
            Loop

            ' Eighth set: automatic other income, compared with UserOtherIncome.
            lrdrDataReader.NextResult()

            Do While lrdrDataReader.Read
                'Code
                If Not lrdrDataReader.IsDBNull(0) Then
                    lPLCCInfo.Code = lrdrDataReader.GetString(0)
                Else
                    lPLCCInfo.Code = ""
                End If

                'Cost Centre
                If Not lrdrDataReader.IsDBNull(1) Then
                    lPLCCInfo.CostCentre = lrdrDataReader.GetString(1)
                Else
                    lPLCCInfo.CostCentre = ""
                End If

                'Net
                If Not lrdrDataReader.IsDBNull(2) Then
                    lPLCCInfo.Net = lrdrDataReader.GetSqlMoney(2)
                Else
                    lPLCCInfo.Net = 0
                End If

                'VAT
                If Not lrdrDataReader.IsDBNull(3) Then
                    lPLCCInfo.VAT = lrdrDataReader.GetSqlMoney(3)
                Else
                    lPLCCInfo.VAT = 0
                End If

                'Gross
                If Not lrdrDataReader.IsDBNull(4) Then
                    lPLCCInfo.Gross = lrdrDataReader.GetSqlMoney(4)
                Else
                    lPLCCInfo.Gross = 0
                End If

                CostCentreToFind = lPLCCInfo.CostCentre

                If UserOtherIncome.Find(AddressOf FindProfitAndLossCostCentreByName).Code IsNot Nothing Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Cost Centre '" & lPLCCInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                End If

                OtherIncome.Add(lPLCCInfo)
            Loop

            ' Ninth set: manual other expenses.
            lrdrDataReader.NextResult()

            Do While lrdrDataReader.Read
                'Code
                If Not lrdrDataReader.IsDBNull(0) Then
                    lPLCCInfo.Code = lrdrDataReader.GetString(0)
                Else
                    lPLCCInfo.Code = ""
                End If

                'Cost Centre
                If Not lrdrDataReader.IsDBNull(1) Then
                    lPLCCInfo.CostCentre = lrdrDataReader.GetString(1)
                Else
                    lPLCCInfo.CostCentre = ""
                End If

                'Net
                If Not lrdrDataReader.IsDBNull(2) Then
                    lPLCCInfo.Net = lrdrDataReader.GetSqlMoney(2)
                Else
                    lPLCCInfo.Net = 0
                End If

                'VAT
                If Not lrdrDataReader.IsDBNull(3) Then
                    lPLCCInfo.VAT = lrdrDataReader.GetSqlMoney(3)
                Else
                    lPLCCInfo.VAT = 0
                End If

                'Gross
                If Not lrdrDataReader.IsDBNull(4) Then
                    lPLCCInfo.Gross = lrdrDataReader.GetSqlMoney(4)
                Else
                    lPLCCInfo.Gross = 0
                End If

                If lPLCCInfo.Code = "" Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Cost Centre '" & lPLCCInfo.CostCentre & "' does not have a SUB ID setup in the System Parameters record type " & (10045).ToString & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Please add a unique SUB ID to the cost centre in system parameters and try again")
                End If

                UserOtherExpenses.Add(lPLCCInfo)
            Loop

            ' Tenth set: automatic other expenses, compared with UserOtherExpenses.
            lrdrDataReader.NextResult()

            Do While lrdrDataReader.Read
                'Code
                If Not lrdrDataReader.IsDBNull(0) Then
                    lPLCCInfo.Code = lrdrDataReader.GetString(0)
                Else
                    lPLCCInfo.Code = ""
                End If

                'Cost Centre
                If Not lrdrDataReader.IsDBNull(1) Then
                    lPLCCInfo.CostCentre = lrdrDataReader.GetString(1)
                Else
                    lPLCCInfo.CostCentre = ""
                End If

                'Net
                If Not lrdrDataReader.IsDBNull(2) Then
                    lPLCCInfo.Net = lrdrDataReader.GetSqlMoney(2)
                Else
                    lPLCCInfo.Net = 0
                End If

                'VAT
                If Not lrdrDataReader.IsDBNull(3) Then
                    lPLCCInfo.VAT = lrdrDataReader.GetSqlMoney(3)
                Else
                    lPLCCInfo.VAT = 0
                End If

                'Gross
                If Not lrdrDataReader.IsDBNull(4) Then
                    lPLCCInfo.Gross = lrdrDataReader.GetSqlMoney(4)
                Else
                    lPLCCInfo.Gross = 0
                End If

                CostCentreToFind = lPLCCInfo.CostCentre

                If UserOtherExpenses.Find(AddressOf FindProfitAndLossCostCentreByName).Code IsNot Nothing Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Cost Centre '" & lPLCCInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                End If

                OtherExpenses.Add(lPLCCInfo)
            Loop

            ' Eleventh set: manual profit share.
            lrdrDataReader.NextResult()

            Do While lrdrDataReader.Read
                'Code
                If Not lrdrDataReader.IsDBNull(0) Then
                    lPLCCInfo.Code = lrdrDataReader.GetString(0)
                Else
                    lPLCCInfo.Code = ""
                End If

                'Cost Centre
                If Not lrdrDataReader.IsDBNull(1) Then
                    lPLCCInfo.CostCentre = lrdrDataReader.GetString(1)
                Else
                    lPLCCInfo.CostCentre = ""
                End If

                'Net
                If Not lrdrDataReader.IsDBNull(2) Then
                    lPLCCInfo.Net = lrdrDataReader.GetSqlMoney(2)
                Else
                    lPLCCInfo.Net = 0
                End If

                'VAT
                If Not lrdrDataReader.IsDBNull(3) Then
                    lPLCCInfo.VAT = lrdrDataReader.GetSqlMoney(3)
                Else
                    lPLCCInfo.VAT = 0
                End If

                'Gross
                If Not lrdrDataReader.IsDBNull(4) Then
                    lPLCCInfo.Gross = lrdrDataReader.GetSqlMoney(4)
                Else
                    lPLCCInfo.Gross = 0
                End If

                If lPLCCInfo.Code = "" Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Cost Centre '" & lPLCCInfo.CostCentre & "' does not have a SUB ID setup in the System Parameters record type " & (10045).ToString & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Please add a unique SUB ID to the cost centre in system parameters and try again")
                End If

                UserProfitShare.Add(lPLCCInfo)
            Loop

            ' Twelfth and last set: automatic profit share, compared with UserProfitShare.
            lrdrDataReader.NextResult()

            Do While lrdrDataReader.Read
                'Code
                If Not lrdrDataReader.IsDBNull(0) Then
                    lPLCCInfo.Code = lrdrDataReader.GetString(0)
                Else
                    lPLCCInfo.Code = ""
                End If

                'Cost Centre
                If Not lrdrDataReader.IsDBNull(1) Then
                    lPLCCInfo.CostCentre = lrdrDataReader.GetString(1)
                Else
                    lPLCCInfo.CostCentre = ""
                End If

                'Net
                If Not lrdrDataReader.IsDBNull(2) Then
                    lPLCCInfo.Net = lrdrDataReader.GetSqlMoney(2)
                Else
                    lPLCCInfo.Net = 0
                End If

                'VAT
                If Not lrdrDataReader.IsDBNull(3) Then
                    lPLCCInfo.VAT = lrdrDataReader.GetSqlMoney(3)
                Else
                    lPLCCInfo.VAT = 0
                End If

                'Gross
                If Not lrdrDataReader.IsDBNull(4) Then
                    lPLCCInfo.Gross = lrdrDataReader.GetSqlMoney(4)
                Else
                    lPLCCInfo.Gross = 0
                End If

                CostCentreToFind = lPLCCInfo.CostCentre

                If UserProfitShare.Find(AddressOf FindProfitAndLossCostCentreByName).Code IsNot Nothing Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Cost Centre '" & lPLCCInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & System.Environment.NewLine & System.Environment.NewLine & _
                                        "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                End If

                ProfitShare.Add(lPLCCInfo)
            Loop

            ' Moves past the last result set so every result has been consumed before the output
            ' parameter values are read below.
            lrdrDataReader.NextResult()

            ' Value is an Object, and it is converted to Decimal on assignment. A NULL returned in
            ' either output would fail that conversion and throw.
            Taxation = lcmSelect.Parameters("@Taxation").Value
            Dividends = lcmSelect.Parameters("@Dividends").Value
            Dim lRetainedProfit As Decimal = lcmSelect.Parameters("@RetainedProfit").Value

            lrdrDataReader.Close()

        Catch ex As System.Exception
            Throw
        Finally
            ' Runs on success and failure alike, releasing both the connection and the command.
            ' After a failure the category lists may be partly filled.
            lcnSelect.Close()

            lcnSelect.Dispose()
            lcnSelect = Nothing

            lcmSelect.Dispose()
            lcmSelect = Nothing
        End Try

    End Sub

    ''' <summary>
    ''' Predicate for List.Find that returns True when the element's cost centre equals
    ''' CostCentreToFind. An empty CostCentreToFind matches any element whose CostCentre column was
    ''' NULL, because both end up as empty strings.
    ''' </summary>
    Private Function FindProfitAndLossCostCentreByName(pProfitandLossCostCentreInfo As ProfitAndLossCostCentreInfo) As Boolean
        If pProfitandLossCostCentreInfo.CostCentre = CostCentreToFind Then
            FindProfitAndLossCostCentreByName = True
        Else
            FindProfitAndLossCostCentreByName = False
        End If
    End Function
   
    ''' <summary>
    ''' Writes the period's figures as memo entries dated EndDate for BranchID. Taxation goes first,
    ''' then dividends, then one entry per element of UserUpdatedEntries, each passed separately to
    ''' MemoEntry.Update with the current user's ID.
    ''' </summary>
    Public Sub Update()

        Try

            Dim lMemoEntry As MemoEntry

            ' One record is reused for every entry. All eight of its fields are set before each
            ' Update call, so none carry over from the previous entry.
            lMemoEntry = Nothing

            lMemoEntry.BranchID = BranchID
            ' Taxation carries no VAT, so gross equals net. For example, a Taxation of 1200 gives
            ' net 1200, VAT 0 and gross 1200.
            lMemoEntry.TypeOfEntry = "PLTaxation"
            lMemoEntry.EntryDate = EndDate
            lMemoEntry.NetAmount = Taxation
            lMemoEntry.VATAmount = 0
            lMemoEntry.GrossAmount = Taxation
            lMemoEntry.Description = "Taxation"
            lMemoEntry.ISOCurrencyCode = gDefault_ISOCurrencyCode

            ' Every entry is tagged with the default currency code, both on the record and in the
            ' Update call.
            lMemoEntry.Update(gUser.ID, gDefault_ISOCurrencyCode)

            lMemoEntry.BranchID = BranchID
            ' Dividends follow the same shape as taxation but use the PLDividend type, again with
            ' zero VAT and gross equal to net.
            lMemoEntry.TypeOfEntry = "PLDividend"
            lMemoEntry.EntryDate = EndDate
            lMemoEntry.NetAmount = Dividends
            lMemoEntry.VATAmount = 0
            lMemoEntry.GrossAmount = Dividends
            lMemoEntry.Description = "Dividends"
            lMemoEntry.ISOCurrencyCode = gDefault_ISOCurrencyCode

            lMemoEntry.Update(gUser.ID, gDefault_ISOCurrencyCode)

            ' Each updated entry's Code becomes the memo entry type and its cost centre becomes
            ' the description. Net, VAT and gross are copied as given, with no check that net plus
            ' VAT equals gross. UserUpdatedEntries must be assigned before this point, because For
            ' Each over Nothing throws.
            For Each lProfitAndLossCostCentreInfo As ProfitAndLossCostCentreInfo In UserUpdatedEntries

                lMemoEntry.BranchID = BranchID
                lMemoEntry.TypeOfEntry = lProfitAndLossCostCentreInfo.Code
                lMemoEntry.EntryDate = EndDate
                lMemoEntry.NetAmount = lProfitAndLossCostCentreInfo.Net
                lMemoEntry.VATAmount = lProfitAndLossCostCentreInfo.VAT
                lMemoEntry.GrossAmount = lProfitAndLossCostCentreInfo.Gross
                lMemoEntry.Description = lProfitAndLossCostCentreInfo.CostCentre
                lMemoEntry.ISOCurrencyCode = gDefault_ISOCurrencyCode

                lMemoEntry.Update(gUser.ID, gDefault_ISOCurrencyCode)

            Next lProfitAndLossCostCentreInfo

        Catch ex As System.Exception
            ' Rethrows unchanged. Entries already passed to MemoEntry.Update before the failure
            ' are not undone here.
            Throw

        End Try

    End Sub

End Structure
