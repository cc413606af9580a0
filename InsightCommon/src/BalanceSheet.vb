' Loads one branch's balance sheet figures for a date range from a single stored procedure into
' lists of cost-centre rows grouped by section, and writes user-adjusted rows back as memo
' entries. The VAT scheme system parameter is turned into two flags and sent to the procedure
' along with BranchID, StartDate, EndDate and the caller's adjustments flag. The procedure's
' result sets are then read in a fixed order, and each set is routed into one of the lists. Read
' passes each set to CreateBalanceSheetEntries, which checks every row before adding it. The check
' either requires a code or rejects a cost-centre name already in the target list, found by
' FindCostCentreByName through the shared CostCentreToFind field. ReadOld does the same work
' inline over a shorter set sequence. Callers set BranchID and the dates before reading, and set
' UserUpdatedEntries before calling Update.
Option Explicit On
Imports SOLMELIN
Imports System.Collections.Generic

''' <summary>
''' Being a Structure, assigning a BalanceSheet copies its fields, so two copies share the same list
''' objects until Read or ReadOld runs on one of them and gives that copy alone fresh lists. Call
''' the methods on a variable rather than on a temporary copy, or the loaded lists are lost with the
''' copy.
''' </summary>
Public Structure BalanceSheet

    Public BranchID As Integer
    ''' <summary>
    ''' StartDate and EndDate are sent as the date range for the procedure; EndDate is also the date
    ''' given to each memo entry in Update.
    ''' </summary>
    Public StartDate As Date
    Public EndDate As Date

    Public Taxation As Decimal
    Public Dividends As Decimal

    ''' <summary>
    ''' Filled by Read from result sets 1, 4, 11, 17 and 19, and by ReadOld from sets 1, 4, 9, 14
    ''' and 16. In both, a row is refused when its cost-centre name is already in the same list.
    ''' </summary>
    Public UserFixedAssets As List(Of ProfitAndLossCostCentreInfo)
    Public UserCurrentAssets As List(Of ProfitAndLossCostCentreInfo)
    Public UserCurrentLiabilities As List(Of ProfitAndLossCostCentreInfo)
    Public UserLongTermLiabilities As List(Of ProfitAndLossCostCentreInfo)
    Public UserCapitalAndReservces As List(Of ProfitAndLossCostCentreInfo)

    ''' <summary>
    ''' Source for Update. Nothing in this structure fills it, so the caller must assign it before
    ''' calling Update.
    ''' </summary>
    Public UserUpdatedEntries As List(Of ProfitAndLossCostCentreInfo)

    ''' <summary>
    ''' In Read, FixedAssets takes sets 2 and 3, and every row there must carry a code.
    ''' CurrentAssets takes sets 5 to 10, CurrentLiabilities takes 12 to 16, LongTermLiabilities
    ''' takes 18 and CapitalAndReservces takes 20, all with the duplicate-name check, so a name
    ''' repeated across sets feeding one list is rejected.
    ''' </summary>
    Public FixedAssets As List(Of ProfitAndLossCostCentreInfo)
    Public CurrentAssets As List(Of ProfitAndLossCostCentreInfo)
    Public CurrentLiabilities As List(Of ProfitAndLossCostCentreInfo)
    Public LongTermLiabilities As List(Of ProfitAndLossCostCentreInfo)
    Public CapitalAndReservces As List(Of ProfitAndLossCostCentreInfo)

    ''' <summary>
    ''' Search key read by FindCostCentreByName. List.Find takes a one-argument predicate, so the
    ''' name is passed through this field and must be assigned just before each Find call.
    ''' </summary>
    Private CostCentreToFind As String

    ''' <summary>
    ''' Loads the same figures as Read, with each result set unrolled inline and no error reporting
    ''' of its own. It consumes 17 result sets where Read consumes 20, so the two methods route sets
    ''' differently and expect different procedure output.
    ''' </summary>
    Public Sub ReadOld(ByVal pIncludeAdjustments As Boolean)

        Dim lFlatRate As Boolean
        Dim lCashAccounting As Boolean
        Dim lVATScheme As String

        ' The VAT scheme comes from system parameters. Its trimmed text is sent unchanged as
        ' @VATScheme and also decides the two flags below.
        Dim lParms As New Parms
        lParms.Code = Parms.enumParameterType.VATScheme
        lParms.GetParmRecord(False)
        lVATScheme = lParms.CharValue.Trim

        ' For example, "FlatRateCashTurnover" gives FlatRate True and CashAccounting True, and
        ' "Cash" gives False and True. "Standard" and any unrecognised or empty text give False
        ' and False.
        If lParms.CharValue.Trim = "Standard" Then
            lFlatRate = False
            lCashAccounting = False
        ElseIf lParms.CharValue.Trim = "Cash" Then
            lFlatRate = False
            lCashAccounting = True
        ElseIf lParms.CharValue.Trim = "FlatRateBasicTurnover" Then
            lFlatRate = True
            lCashAccounting = False
        ElseIf lParms.CharValue.Trim = "FlatRateCashTurnover" Then
            lFlatRate = True
            lCashAccounting = True
        Else
            lFlatRate = False
            lCashAccounting = False
        End If

        ' All ten lists are replaced on every call, so a second call starts from empty lists
        ' instead of appending to earlier results.
        UserFixedAssets = New List(Of ProfitAndLossCostCentreInfo)
        UserCurrentAssets = New List(Of ProfitAndLossCostCentreInfo)
        UserCurrentLiabilities = New List(Of ProfitAndLossCostCentreInfo)
        UserLongTermLiabilities = New List(Of ProfitAndLossCostCentreInfo)
        UserCapitalAndReservces = New List(Of ProfitAndLossCostCentreInfo)

        FixedAssets = New List(Of ProfitAndLossCostCentreInfo)
        CurrentAssets = New List(Of ProfitAndLossCostCentreInfo)
        CurrentLiabilities = New List(Of ProfitAndLossCostCentreInfo)
        LongTermLiabilities = New List(Of ProfitAndLossCostCentreInfo)
        CapitalAndReservces = New List(Of ProfitAndLossCostCentreInfo)

        ' One holder is reused for every row of every set. Each row assigns all five fields, so no
        ' value from an earlier row carries into the next.
        Dim lCostCentreInfo As New ProfitAndLossCostCentreInfo

        Dim lConn As New Data.SqlClient.SqlConnection(gConn)
        Dim lComm As Data.SqlClient.SqlCommand = lConn.CreateCommand()

        ' The procedure returns many result sets, and their order alone decides which list each
        ' set feeds. Adding, removing or reordering sets in the procedure must be matched by the
        ' NextResult and read sequence here and in Read.
        lComm.CommandText = "uspGetBalanceSheetFigures"
        lComm.CommandType = Data.CommandType.StoredProcedure

        lComm.Parameters.Add("@BranchID", Data.SqlDbType.Int).Value = BranchID
        lComm.Parameters.Add("@StartDate", Data.SqlDbType.DateTime).Value = StartDate
        lComm.Parameters.Add("@EndDate", Data.SqlDbType.DateTime).Value = EndDate
        lComm.Parameters.Add("@FlatRate", Data.SqlDbType.Bit).Value = lFlatRate
        lComm.Parameters.Add("@VATScheme", Data.SqlDbType.VarChar, 50).Value = lVATScheme
        lComm.Parameters.Add("@VATScheme_CashAccounting", Data.SqlDbType.Bit).Value = lCashAccounting
        ' The caller's flag is passed straight through. What it includes is decided inside the
        ' procedure.
        lComm.Parameters.Add("@IncludeAdjustments", Data.SqlDbType.Bit).Value = pIncludeAdjustments

        Try

            lConn.Open()

            ' The reader starts positioned on result set 1.
            Dim lReader As Data.SqlClient.SqlDataReader = lComm.ExecuteReader

            While lReader.Read
                ' NULL text columns become "" and NULL money columns become 0. Columns 0 and 1
                ' must hold character data and columns 2 to 4 money, or the typed getters throw.
                If Not lReader.IsDBNull(0) Then lCostCentreInfo.Code = lReader.GetString(0) Else lCostCentreInfo.Code = ""
                If Not lReader.IsDBNull(1) Then lCostCentreInfo.CostCentre = lReader.GetString(1) Else lCostCentreInfo.CostCentre = ""
                If Not lReader.IsDBNull(2) Then lCostCentreInfo.Net = CDec(lReader.GetSqlMoney(2)) Else lCostCentreInfo.Net = 0.0
                If Not lReader.IsDBNull(3) Then lCostCentreInfo.VAT = CDec(lReader.GetSqlMoney(3)) Else lCostCentreInfo.VAT = 0.0
                If Not lReader.IsDBNull(4) Then lCostCentreInfo.Gross = CDec(lReader.GetSqlMoney(4)) Else lCostCentreInfo.Gross = 0.0

                ' The key must be set before the Find below, because the predicate reads it from
                ' this field.
                CostCentreToFind = lCostCentreInfo.CostCentre

                ' Set 1 feeds UserFixedAssets. A match means the name is already in that list, so
                ' two "Vehicles" rows in this set throw on the second. A stored row whose code was
                ' NULL holds "", which IsNot Nothing, so it still counts as a match.
                If UserFixedAssets.Find(AddressOf FindCostCentreByName).Code IsNot Nothing Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & vbCrLf & vbCrLf & "Cost Centre '" & lCostCentreInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & vbCrLf & vbCrLf & "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                Else
                    UserFixedAssets.Add(lCostCentreInfo)
                End If

            End While

            ' The Boolean from NextResult is not checked here; the next loop simply reads whatever
            ' set the reader is now on.
            lReader.NextResult()

            ' Sets 2 and 3 feed FixedAssets under a different rule. There is no duplicate-name
            ' check, but a row without a code stops the whole load with the SUB ID message.
            While lReader.Read
                If Not lReader.IsDBNull(0) Then lCostCentreInfo.Code = lReader.GetString(0) Else lCostCentreInfo.Code = ""
                If Not lReader.IsDBNull(1) Then lCostCentreInfo.CostCentre = lReader.GetString(1) Else lCostCentreInfo.CostCentre = ""
                If Not lReader.IsDBNull(2) Then lCostCentreInfo.Net = CDec(lReader.GetSqlMoney(2)) Else lCostCentreInfo.Net = 0.0
                If Not lReader.IsDBNull(3) Then lCostCentreInfo.VAT = CDec(lReader.GetSqlMoney(3)) Else lCostCentreInfo.VAT = 0.0
                If Not lReader.IsDBNull(4) Then lCostCentreInfo.Gross = CDec(lReader.GetSqlMoney(4)) Else lCostCentreInfo.Gross = 0.0

                ' A row whose code column is NULL was turned into "" above, so it throws here,
                ' naming its cost centre.
                If lCostCentreInfo.Code = "" Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & vbCrLf & vbCrLf & "Cost Centre '" & lCostCentreInfo.CostCentre & "' does not have a SUB ID setup in the System Parameters record type " & 10045.ToString & vbCrLf & vbCrLf & "Please add a unique SUB ID to the cost centre in system parameters and try again")
                Else
                    FixedAssets.Add(lCostCentreInfo)
                End If
            End While

            ' Set 3 follows the same code-required rule and also feeds FixedAssets.
            lReader.NextResult()

            While lReader.Read
                If Not lReader.IsDBNull(0) Then lCostCentreInfo.Code = lReader.GetString(0) Else lCostCentreInfo.Code = ""
                If Not lReader.IsDBNull(1) Then lCostCentreInfo.CostCentre = lReader.GetString(1) Else lCostCentreInfo.CostCentre = ""
                If Not lReader.IsDBNull(2) Then lCostCentreInfo.Net = CDec(lReader.GetSqlMoney(2)) Else lCostCentreInfo.Net = 0.0
                If Not lReader.IsDBNull(3) Then lCostCentreInfo.VAT = CDec(lReader.GetSqlMoney(3)) Else lCostCentreInfo.VAT = 0.0
                If Not lReader.IsDBNull(4) Then lCostCentreInfo.Gross = CDec(lReader.GetSqlMoney(4)) Else lCostCentreInfo.Gross = 0.0

                If lCostCentreInfo.Code = "" Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & vbCrLf & vbCrLf & "Cost Centre '" & lCostCentreInfo.CostCentre & "' does not have a SUB ID setup in the System Parameters record type " & 10045.ToString & vbCrLf & vbCrLf & "Please add a unique SUB ID to the cost centre in system parameters and try again")
                Else
                    FixedAssets.Add(lCostCentreInfo)
                End If
            End While

            lReader.NextResult()

            ' Set 4 feeds UserCurrentAssets with the duplicate-name check.
            While lReader.Read
                If Not lReader.IsDBNull(0) Then lCostCentreInfo.Code = lReader.GetString(0) Else lCostCentreInfo.Code = ""
                If Not lReader.IsDBNull(1) Then lCostCentreInfo.CostCentre = lReader.GetString(1) Else lCostCentreInfo.CostCentre = ""
                If Not lReader.IsDBNull(2) Then lCostCentreInfo.Net = CDec(lReader.GetSqlMoney(2)) Else lCostCentreInfo.Net = 0.0
                If Not lReader.IsDBNull(3) Then lCostCentreInfo.VAT = CDec(lReader.GetSqlMoney(3)) Else lCostCentreInfo.VAT = 0.0
                If Not lReader.IsDBNull(4) Then lCostCentreInfo.Gross = CDec(lReader.GetSqlMoney(4)) Else lCostCentreInfo.Gross = 0.0

                CostCentreToFind = lCostCentreInfo.CostCentre

                If UserCurrentAssets.Find(AddressOf FindCostCentreByName).Code IsNot Nothing Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & vbCrLf & vbCrLf & "Cost Centre '" & lCostCentreInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & vbCrLf & vbCrLf & "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                Else
                    UserCurrentAssets.Add(lCostCentreInfo)
                End If
            End While

            lReader.NextResult()

            ' Sets 5 to 8 all feed CurrentAssets. The check searches the whole list, so a name
            ' loaded in set 5 and repeated in set 7 throws at set 7.
            While lReader.Read
                If Not lReader.IsDBNull(0) Then lCostCentreInfo.Code = lReader.GetString(0) Else lCostCentreInfo.Code = ""
                If Not lReader.IsDBNull(1) Then lCostCentreInfo.CostCentre = lReader.GetString(1) Else lCostCentreInfo.CostCentre = ""
                If Not lReader.IsDBNull(2) Then lCostCentreInfo.Net = CDec(lReader.GetSqlMoney(2)) Else lCostCentreInfo.Net = 0.0
                If Not lReader.IsDBNull(3) Then lCostCentreInfo.VAT = CDec(lReader.GetSqlMoney(3)) Else lCostCentreInfo.VAT = 0.0
                If Not lReader.IsDBNull(4) Then lCostCentreInfo.Gross = CDec(lReader.GetSqlMoney(4)) Else lCostCentreInfo.Gross = 0.0

                CostCentreToFind = lCostCentreInfo.CostCentre

                If CurrentAssets.Find(AddressOf FindCostCentreByName).Code IsNot Nothing Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & vbCrLf & vbCrLf & "Cost Centre '" & lCostCentreInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & vbCrLf & vbCrLf & "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                Else
                    CurrentAssets.Add(lCostCentreInfo)
                End If
            End While
            lReader.NextResult()

            While lReader.Read
                If Not lReader.IsDBNull(0) Then lCostCentreInfo.Code = lReader.GetString(0) Else lCostCentreInfo.Code = ""
                If Not lReader.IsDBNull(1) Then lCostCentreInfo.CostCentre = lReader.GetString(1) Else lCostCentreInfo.CostCentre = ""
                If Not lReader.IsDBNull(2) Then lCostCentreInfo.Net = CDec(lReader.GetSqlMoney(2)) Else lCostCentreInfo.Net = 0.0
                If Not lReader.IsDBNull(3) Then lCostCentreInfo.VAT = CDec(lReader.GetSqlMoney(3)) Else lCostCentreInfo.VAT = 0.0
                If Not lReader.IsDBNull(4) Then lCostCentreInfo.Gross = CDec(lReader.GetSqlMoney(4)) Else lCostCentreInfo.Gross = 0.0

                CostCentreToFind = lCostCentreInfo.CostCentre

                If CurrentAssets.Find(AddressOf FindCostCentreByName).Code IsNot Nothing Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & vbCrLf & vbCrLf & "Cost Centre '" & lCostCentreInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & vbCrLf & vbCrLf & "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                Else
                    CurrentAssets.Add(lCostCentreInfo)
                End If
            End While

            lReader.NextResult()

            While lReader.Read
                If Not lReader.IsDBNull(0) Then lCostCentreInfo.Code = lReader.GetString(0) Else lCostCentreInfo.Code = ""
                If Not lReader.IsDBNull(1) Then lCostCentreInfo.CostCentre = lReader.GetString(1) Else lCostCentreInfo.CostCentre = ""
                If Not lReader.IsDBNull(2) Then lCostCentreInfo.Net = CDec(lReader.GetSqlMoney(2)) Else lCostCentreInfo.Net = 0.0
                If Not lReader.IsDBNull(3) Then lCostCentreInfo.VAT = CDec(lReader.GetSqlMoney(3)) Else lCostCentreInfo.VAT = 0.0
                If Not lReader.IsDBNull(4) Then lCostCentreInfo.Gross = CDec(lReader.GetSqlMoney(4)) Else lCostCentreInfo.Gross = 0.0

                CostCentreToFind = lCostCentreInfo.CostCentre

                If CurrentAssets.Find(AddressOf FindCostCentreByName).Code IsNot Nothing Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & vbCrLf & vbCrLf & "Cost Centre '" & lCostCentreInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & vbCrLf & vbCrLf & "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                Else
                    CurrentAssets.Add(lCostCentreInfo)
                End If
            End While

            lReader.NextResult()

            While lReader.Read
                If Not lReader.IsDBNull(0) Then lCostCentreInfo.Code = lReader.GetString(0) Else lCostCentreInfo.Code = ""
                If Not lReader.IsDBNull(1) Then lCostCentreInfo.CostCentre = lReader.GetString(1) Else lCostCentreInfo.CostCentre = ""
                If Not lReader.IsDBNull(2) Then lCostCentreInfo.Net = CDec(lReader.GetSqlMoney(2)) Else lCostCentreInfo.Net = 0.0
                If Not lReader.IsDBNull(3) Then lCostCentreInfo.VAT = CDec(lReader.GetSqlMoney(3)) Else lCostCentreInfo.VAT = 0.0
                If Not lReader.IsDBNull(4) Then lCostCentreInfo.Gross = CDec(lReader.GetSqlMoney(4)) Else lCostCentreInfo.Gross = 0.0

                CostCentreToFind = lCostCentreInfo.CostCentre

                If CurrentAssets.Find(AddressOf FindCostCentreByName).Code IsNot Nothing Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & vbCrLf & vbCrLf & "Cost Centre '" & lCostCentreInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & vbCrLf & vbCrLf & "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                Else
                    CurrentAssets.Add(lCostCentreInfo)
                End If
            End While

            lReader.NextResult()

            ' Set 9 feeds UserCurrentLiabilities with the duplicate-name check.
            While lReader.Read
                If Not lReader.IsDBNull(0) Then lCostCentreInfo.Code = lReader.GetString(0) Else lCostCentreInfo.Code = ""
                If Not lReader.IsDBNull(1) Then lCostCentreInfo.CostCentre = lReader.GetString(1) Else lCostCentreInfo.CostCentre = ""
                If Not lReader.IsDBNull(2) Then lCostCentreInfo.Net = CDec(lReader.GetSqlMoney(2)) Else lCostCentreInfo.Net = 0.0
                If Not lReader.IsDBNull(3) Then lCostCentreInfo.VAT = CDec(lReader.GetSqlMoney(3)) Else lCostCentreInfo.VAT = 0.0
                If Not lReader.IsDBNull(4) Then lCostCentreInfo.Gross = CDec(lReader.GetSqlMoney(4)) Else lCostCentreInfo.Gross = 0.0

                CostCentreToFind = lCostCentreInfo.CostCentre

                If UserCurrentLiabilities.Find(AddressOf FindCostCentreByName).Code IsNot Nothing Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & vbCrLf & vbCrLf & "Cost Centre '" & lCostCentreInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & vbCrLf & vbCrLf & "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                Else
                    UserCurrentLiabilities.Add(lCostCentreInfo)
                End If
            End While

            lReader.NextResult()

            ' Sets 10 to 13 all feed CurrentLiabilities, and the duplicate check spans all four
            ' sets.
            While lReader.Read
                If Not lReader.IsDBNull(0) Then lCostCentreInfo.Code = lReader.GetString(0) Else lCostCentreInfo.Code = ""
                If Not lReader.IsDBNull(1) Then lCostCentreInfo.CostCentre = lReader.GetString(1) Else lCostCentreInfo.CostCentre = ""
                If Not lReader.IsDBNull(2) Then lCostCentreInfo.Net = CDec(lReader.GetSqlMoney(2)) Else lCostCentreInfo.Net = 0.0
                If Not lReader.IsDBNull(3) Then lCostCentreInfo.VAT = CDec(lReader.GetSqlMoney(3)) Else lCostCentreInfo.VAT = 0.0
                If Not lReader.IsDBNull(4) Then lCostCentreInfo.Gross = CDec(lReader.GetSqlMoney(4)) Else lCostCentreInfo.Gross = 0.0

                CostCentreToFind = lCostCentreInfo.CostCentre

                If CurrentLiabilities.Find(AddressOf FindCostCentreByName).Code IsNot Nothing Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & vbCrLf & vbCrLf & "Cost Centre '" & lCostCentreInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & vbCrLf & vbCrLf & "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                Else
                    CurrentLiabilities.Add(lCostCentreInfo)
                End If
            End While

            lReader.NextResult()

            While lReader.Read
                If Not lReader.IsDBNull(0) Then lCostCentreInfo.Code = lReader.GetString(0) Else lCostCentreInfo.Code = ""
                If Not lReader.IsDBNull(1) Then lCostCentreInfo.CostCentre = lReader.GetString(1) Else lCostCentreInfo.CostCentre = ""
                If Not lReader.IsDBNull(2) Then lCostCentreInfo.Net = CDec(lReader.GetSqlMoney(2)) Else lCostCentreInfo.Net = 0.0
                If Not lReader.IsDBNull(3) Then lCostCentreInfo.VAT = CDec(lReader.GetSqlMoney(3)) Else lCostCentreInfo.VAT = 0.0
                If Not lReader.IsDBNull(4) Then lCostCentreInfo.Gross = CDec(lReader.GetSqlMoney(4)) Else lCostCentreInfo.Gross = 0.0

                CostCentreToFind = lCostCentreInfo.CostCentre

                If CurrentLiabilities.Find(AddressOf FindCostCentreByName).Code IsNot Nothing Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & vbCrLf & vbCrLf & "Cost Centre '" & lCostCentreInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & vbCrLf & vbCrLf & "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                Else
                    CurrentLiabilities.Add(lCostCentreInfo)
                End If
            End While

            lReader.NextResult()

            While lReader.Read
                If Not lReader.IsDBNull(0) Then lCostCentreInfo.Code = lReader.GetString(0) Else lCostCentreInfo.Code = ""
                If Not lReader.IsDBNull(1) Then lCostCentreInfo.CostCentre = lReader.GetString(1) Else lCostCentreInfo.CostCentre = ""
                If Not lReader.IsDBNull(2) Then lCostCentreInfo.Net = CDec(lReader.GetSqlMoney(2)) Else lCostCentreInfo.Net = 0.0
                If Not lReader.IsDBNull(3) Then lCostCentreInfo.VAT = CDec(lReader.GetSqlMoney(3)) Else lCostCentreInfo.VAT = 0.0
                If Not lReader.IsDBNull(4) Then lCostCentreInfo.Gross = CDec(lReader.GetSqlMoney(4)) Else lCostCentreInfo.Gross = 0.0

                CostCentreToFind = lCostCentreInfo.CostCentre

                If CurrentLiabilities.Find(AddressOf FindCostCentreByName).Code IsNot Nothing Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & vbCrLf & vbCrLf & "Cost Centre '" & lCostCentreInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & vbCrLf & vbCrLf & "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                Else
                    CurrentLiabilities.Add(lCostCentreInfo)
                End If
            End While

            lReader.NextResult()

            While lReader.Read
                If Not lReader.IsDBNull(0) Then lCostCentreInfo.Code = lReader.GetString(0) Else lCostCentreInfo.Code = ""
                If Not lReader.IsDBNull(1) Then lCostCentreInfo.CostCentre = lReader.GetString(1) Else lCostCentreInfo.CostCentre = ""
                If Not lReader.IsDBNull(2) Then lCostCentreInfo.Net = CDec(lReader.GetSqlMoney(2)) Else lCostCentreInfo.Net = 0.0
                If Not lReader.IsDBNull(3) Then lCostCentreInfo.VAT = CDec(lReader.GetSqlMoney(3)) Else lCostCentreInfo.VAT = 0.0
                If Not lReader.IsDBNull(4) Then lCostCentreInfo.Gross = CDec(lReader.GetSqlMoney(4)) Else lCostCentreInfo.Gross = 0.0

                CostCentreToFind = lCostCentreInfo.CostCentre

                If CurrentLiabilities.Find(AddressOf FindCostCentreByName).Code IsNot Nothing Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & vbCrLf & vbCrLf & "Cost Centre '" & lCostCentreInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & vbCrLf & vbCrLf & "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                Else
                    CurrentLiabilities.Add(lCostCentreInfo)
                End If
            End While

            lReader.NextResult()

            ' Set 14 feeds UserLongTermLiabilities.
            While lReader.Read
                If Not lReader.IsDBNull(0) Then lCostCentreInfo.Code = lReader.GetString(0) Else lCostCentreInfo.Code = ""
                If Not lReader.IsDBNull(1) Then lCostCentreInfo.CostCentre = lReader.GetString(1) Else lCostCentreInfo.CostCentre = ""
                If Not lReader.IsDBNull(2) Then lCostCentreInfo.Net = CDec(lReader.GetSqlMoney(2)) Else lCostCentreInfo.Net = 0.0
                If Not lReader.IsDBNull(3) Then lCostCentreInfo.VAT = CDec(lReader.GetSqlMoney(3)) Else lCostCentreInfo.VAT = 0.0
                If Not lReader.IsDBNull(4) Then lCostCentreInfo.Gross = CDec(lReader.GetSqlMoney(4)) Else lCostCentreInfo.Gross = 0.0

                CostCentreToFind = lCostCentreInfo.CostCentre

                If UserLongTermLiabilities.Find(AddressOf FindCostCentreByName).Code IsNot Nothing Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & vbCrLf & vbCrLf & "Cost Centre '" & lCostCentreInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & vbCrLf & vbCrLf & "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                Else
                    UserLongTermLiabilities.Add(lCostCentreInfo)
                End If
            End While

            lReader.NextResult()

            ' Set 15 feeds LongTermLiabilities.
            While lReader.Read
                If Not lReader.IsDBNull(0) Then lCostCentreInfo.Code = lReader.GetString(0) Else lCostCentreInfo.Code = ""
                If Not lReader.IsDBNull(1) Then lCostCentreInfo.CostCentre = lReader.GetString(1) Else lCostCentreInfo.CostCentre = ""
                If Not lReader.IsDBNull(2) Then lCostCentreInfo.Net = CDec(lReader.GetSqlMoney(2)) Else lCostCentreInfo.Net = 0.0
                If Not lReader.IsDBNull(3) Then lCostCentreInfo.VAT = CDec(lReader.GetSqlMoney(3)) Else lCostCentreInfo.VAT = 0.0
                If Not lReader.IsDBNull(4) Then lCostCentreInfo.Gross = CDec(lReader.GetSqlMoney(4)) Else lCostCentreInfo.Gross = 0.0

                CostCentreToFind = lCostCentreInfo.CostCentre

                If LongTermLiabilities.Find(AddressOf FindCostCentreByName).Code IsNot Nothing Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & vbCrLf & vbCrLf & "Cost Centre '" & lCostCentreInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & vbCrLf & vbCrLf & "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                Else
                    LongTermLiabilities.Add(lCostCentreInfo)
                End If
            End While

            lReader.NextResult()

            ' Set 16 feeds UserCapitalAndReservces.
            While lReader.Read
                If Not lReader.IsDBNull(0) Then lCostCentreInfo.Code = lReader.GetString(0) Else lCostCentreInfo.Code = ""
                If Not lReader.IsDBNull(1) Then lCostCentreInfo.CostCentre = lReader.GetString(1) Else lCostCentreInfo.CostCentre = ""
                If Not lReader.IsDBNull(2) Then lCostCentreInfo.Net = CDec(lReader.GetSqlMoney(2)) Else lCostCentreInfo.Net = 0.0
                If Not lReader.IsDBNull(3) Then lCostCentreInfo.VAT = CDec(lReader.GetSqlMoney(3)) Else lCostCentreInfo.VAT = 0.0
                If Not lReader.IsDBNull(4) Then lCostCentreInfo.Gross = CDec(lReader.GetSqlMoney(4)) Else lCostCentreInfo.Gross = 0.0

                CostCentreToFind = lCostCentreInfo.CostCentre

                If UserCapitalAndReservces.Find(AddressOf FindCostCentreByName).Code IsNot Nothing Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & vbCrLf & vbCrLf & "Cost Centre '" & lCostCentreInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & vbCrLf & vbCrLf & "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                Else
                    UserCapitalAndReservces.Add(lCostCentreInfo)
                End If
            End While

            lReader.NextResult()

            ' Set 17 feeds CapitalAndReservces and is the last set ReadOld consumes; any further
            ' sets are not read.
            While lReader.Read
                If Not lReader.IsDBNull(0) Then lCostCentreInfo.Code = lReader.GetString(0) Else lCostCentreInfo.Code = ""
                If Not lReader.IsDBNull(1) Then lCostCentreInfo.CostCentre = lReader.GetString(1) Else lCostCentreInfo.CostCentre = ""
                If Not lReader.IsDBNull(2) Then lCostCentreInfo.Net = CDec(lReader.GetSqlMoney(2)) Else lCostCentreInfo.Net = 0.0
                If Not lReader.IsDBNull(3) Then lCostCentreInfo.VAT = CDec(lReader.GetSqlMoney(3)) Else lCostCentreInfo.VAT = 0.0
                If Not lReader.IsDBNull(4) Then lCostCentreInfo.Gross = CDec(lReader.GetSqlMoney(4)) Else lCostCentreInfo.Gross = 0.0

                CostCentreToFind = lCostCentreInfo.CostCentre

                If CapitalAndReservces.Find(AddressOf FindCostCentreByName).Code IsNot Nothing Then
                    Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & vbCrLf & vbCrLf & "Cost Centre '" & lCostCentreInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & vbCrLf & vbCrLf & "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                Else
                    CapitalAndReservces.Add(lCostCentreInfo)
                End If
            End While

            ' Reached only when every set has loaded. On a throw this line is skipped, and the
            ' Finally block still closes and disposes the connection and command.
            lReader.Close()

        Catch ex As Exception
            ' The exception is rethrown with its original stack trace, so the caller sees the
            ' first failing row's message unchanged.
            Throw
        Finally
            ' Runs on both success and failure. Any rows added before a failure stay in the lists.
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lComm.Dispose()
            lComm = Nothing
        End Try


    End Sub

    ''' <summary>
    ''' Sends the same parameters as ReadOld, then hands each of 20 result sets to
    ''' CreateBalanceSheetEntries. The first bad row throws, the remaining sets are left unread, and
    ''' the lists keep only the rows loaded up to that point.
    ''' </summary>
    Public Sub Read(ByVal pIncludeAdjustments As Boolean)

        Dim lFlatRate As Boolean
        Dim lCashAccounting As Boolean
        Dim lVATScheme As String

        Dim lParms As New Parms
        lParms.Code = Parms.enumParameterType.VATScheme
        lParms.GetParmRecord(False)
        lVATScheme = lParms.CharValue.Trim

        ' Same mapping as in ReadOld. A change to the recognised scheme names has to be made in
        ' both methods.
        If lParms.CharValue.Trim = "Standard" Then
            lFlatRate = False
            lCashAccounting = False
        ElseIf lParms.CharValue.Trim = "Cash" Then
            lFlatRate = False
            lCashAccounting = True
        ElseIf lParms.CharValue.Trim = "FlatRateBasicTurnover" Then
            lFlatRate = True
            lCashAccounting = False
        ElseIf lParms.CharValue.Trim = "FlatRateCashTurnover" Then
            lFlatRate = True
            lCashAccounting = True
        Else
            lFlatRate = False
            lCashAccounting = False
        End If

        ' The lists are replaced before the query runs, so after a failure they hold only this
        ' call's rows up to the bad one, with nothing left from an earlier call.
        UserFixedAssets = New List(Of ProfitAndLossCostCentreInfo)
        UserCurrentAssets = New List(Of ProfitAndLossCostCentreInfo)
        UserCurrentLiabilities = New List(Of ProfitAndLossCostCentreInfo)
        UserLongTermLiabilities = New List(Of ProfitAndLossCostCentreInfo)
        UserCapitalAndReservces = New List(Of ProfitAndLossCostCentreInfo)

        FixedAssets = New List(Of ProfitAndLossCostCentreInfo)
        CurrentAssets = New List(Of ProfitAndLossCostCentreInfo)
        CurrentLiabilities = New List(Of ProfitAndLossCostCentreInfo)
        LongTermLiabilities = New List(Of ProfitAndLossCostCentreInfo)
        CapitalAndReservces = New List(Of ProfitAndLossCostCentreInfo)

        Dim lConn As New Data.SqlClient.SqlConnection(gConn)
        Dim lComm As Data.SqlClient.SqlCommand = lConn.CreateCommand()

        ' Same procedure as ReadOld, but this method expects 20 result sets in the order routed
        ' below.
        lComm.CommandText = "uspGetBalanceSheetFigures"
        lComm.CommandType = Data.CommandType.StoredProcedure

        lComm.Parameters.Add("@BranchID", Data.SqlDbType.Int).Value = BranchID
        lComm.Parameters.Add("@StartDate", Data.SqlDbType.DateTime).Value = StartDate
        lComm.Parameters.Add("@EndDate", Data.SqlDbType.DateTime).Value = EndDate
        lComm.Parameters.Add("@FlatRate", Data.SqlDbType.Bit).Value = lFlatRate
        lComm.Parameters.Add("@VATScheme", Data.SqlDbType.VarChar, 50).Value = lVATScheme
        lComm.Parameters.Add("@VATScheme_CashAccounting", Data.SqlDbType.Bit).Value = lCashAccounting
        lComm.Parameters.Add("@IncludeAdjustments", Data.SqlDbType.Bit).Value = pIncludeAdjustments

        Try

            lConn.Open()

            ' The reader starts positioned on result set 1.
            Dim lReader As Data.SqlClient.SqlDataReader = lComm.ExecuteReader

            ' The Boolean selects the check. True rejects a name already in the target list, and
            ' False requires a non-empty code. Set 1 feeds UserFixedAssets.
            CreateBalanceSheetEntries(lReader, True, UserFixedAssets)

            lReader.NextResult()
            ' Sets 2 and 3 feed FixedAssets. They are the only sets passed False, so only their
            ' rows need a code.
            CreateBalanceSheetEntries(lReader, False, FixedAssets)

            lReader.NextResult()
            CreateBalanceSheetEntries(lReader, False, FixedAssets)

            lReader.NextResult()
            ' Set 4 feeds UserCurrentAssets.
            CreateBalanceSheetEntries(lReader, True, UserCurrentAssets)

            lReader.NextResult()
            ' Sets 5 to 10 all feed CurrentAssets, so the duplicate-name check covers all six sets
            ' together.
            CreateBalanceSheetEntries(lReader, True, CurrentAssets)

            lReader.NextResult()
            CreateBalanceSheetEntries(lReader, True, CurrentAssets)

            lReader.NextResult()
            CreateBalanceSheetEntries(lReader, True, CurrentAssets)

            lReader.NextResult()
            CreateBalanceSheetEntries(lReader, True, CurrentAssets)

            lReader.NextResult()
            CreateBalanceSheetEntries(lReader, True, CurrentAssets)

            lReader.NextResult()
            CreateBalanceSheetEntries(lReader, True, CurrentAssets)

            lReader.NextResult()
            ' Set 11 feeds UserCurrentLiabilities.
            CreateBalanceSheetEntries(lReader, True, UserCurrentLiabilities)

            lReader.NextResult()
            ' Sets 12 to 16 all feed CurrentLiabilities, again with one duplicate check across the
            ' five sets.
            CreateBalanceSheetEntries(lReader, True, CurrentLiabilities)

            lReader.NextResult()
            CreateBalanceSheetEntries(lReader, True, CurrentLiabilities)

            lReader.NextResult()
            CreateBalanceSheetEntries(lReader, True, CurrentLiabilities)

            lReader.NextResult()
            CreateBalanceSheetEntries(lReader, True, CurrentLiabilities)

            lReader.NextResult()
            CreateBalanceSheetEntries(lReader, True, CurrentLiabilities)

            lReader.NextResult()
            ' Set 17 feeds UserLongTermLiabilities.
            CreateBalanceSheetEntries(lReader, True, UserLongTermLiabilities)

            lReader.NextResult()
            ' Set 18 feeds LongTermLiabilities.
            CreateBalanceSheetEntries(lReader, True, LongTermLiabilities)

            lReader.NextResult()
            ' Set 19 feeds UserCapitalAndReservces.
            CreateBalanceSheetEntries(lReader, True, UserCapitalAndReservces)

            lReader.NextResult()
            ' Set 20 feeds CapitalAndReservces and is the last set consumed.
            CreateBalanceSheetEntries(lReader, True, CapitalAndReservces)

            ' If CreateBalanceSheetEntries fails, the error has already been reported and is
            ' rethrown, so reading stops at that set.
            lReader.Close()
        Catch ex As Exception
            ' The error was already reported inside CreateBalanceSheetEntries. This rethrow passes
            ' it unchanged to Read's caller.
            Throw
        Finally
            ' Runs whether or not a set failed, so the connection is always closed and disposed.
            lConn.Close()
            lConn.Dispose()
            lConn = Nothing
            lComm.Dispose()
            lComm = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Reads every row of the reader's current result set into pEntries and validates each row
    ''' before adding it. If a row fails, the exception is reported and then rethrown. The reader is
    ''' left positioned inside that set.
    ''' </summary>
    Private Function CreateBalanceSheetEntries(ByVal pReader As Data.SqlClient.SqlDataReader, ByVal pUserEntry As Boolean, ByRef pEntries As List(Of ProfitAndLossCostCentreInfo)) As Boolean
        Try
            ' The holder is created per call and reused for each row of this set. All five fields
            ' are reassigned per row.
            Dim lCostCentreInfo As New ProfitAndLossCostCentreInfo
            ' Read returns False at the end of the current set, so the loop never crosses into the
            ' next set. The caller's NextResult moves it on.
            While pReader.Read
                If Not pReader.IsDBNull(0) Then lCostCentreInfo.Code = pReader.GetString(0) Else lCostCentreInfo.Code = ""
                If Not pReader.IsDBNull(1) Then lCostCentreInfo.CostCentre = pReader.GetString(1) Else lCostCentreInfo.CostCentre = ""
                If Not pReader.IsDBNull(2) Then lCostCentreInfo.Net = CDec(pReader.GetSqlMoney(2)) Else lCostCentreInfo.Net = 0.0
                If Not pReader.IsDBNull(3) Then lCostCentreInfo.VAT = CDec(pReader.GetSqlMoney(3)) Else lCostCentreInfo.VAT = 0.0
                If Not pReader.IsDBNull(4) Then lCostCentreInfo.Gross = CDec(pReader.GetSqlMoney(4)) Else lCostCentreInfo.Gross = 0.0

                ' Each row is checked before Add, so a rejected row never enters the list. The
                ' duplicate search also covers rows added to the same list by earlier sets.
                If pUserEntry Then
                    CostCentreToFind = lCostCentreInfo.CostCentre
                    ' For example, if pEntries already holds "Stock", a second "Stock" row throws.
                    ' A row with a NULL name is stored as "" and matches another row stored the
                    ' same way.
                    If pEntries.Find(AddressOf FindCostCentreByName).Code IsNot Nothing Then
                        Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & vbCrLf & vbCrLf & "Cost Centre '" & lCostCentreInfo.CostCentre & "' has been setup as an automatic entry (record type 16) and also as a Manual entry (record type 45) in the System Parameters" & vbCrLf & vbCrLf & "Please remove the Manual Entry or Automatic Entry settings in system parameters and try again")
                    End If
                Else
                    ' NULL codes were mapped to "" above, so this test catches both NULL and empty
                    ' codes.
                    If lCostCentreInfo.Code = "" Then
                        Throw New Exception("Profit and Loss Parameters not setup correctly in System Parameters. " & vbCrLf & vbCrLf & "Cost Centre '" & lCostCentreInfo.CostCentre & "' does not have a SUB ID setup in the System Parameters record type " & 10045.ToString & vbCrLf & vbCrLf & "Please add a unique SUB ID to the cost centre in system parameters and try again")
                    End If
                End If

                ' Added only after passing whichever check pUserEntry selected.
                pEntries.Add(lCostCentreInfo)
            End While
        Catch ex As Exception
            ' Errors are reported through the shared handler and then rethrown, so Read stops
            ' on a badly set-up cost centre.
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, gUser.ID, gAppName, gAppVersionMajor & "." & gAppVersionMinor, gCompanyName, Nothing, gSMTPServer, gSMTPServerPort, gSMTPServerUseSSL, gEmailUserName, gEmailPassword)
            ' Rethrowing without an argument keeps the original stack trace after the error has
            ' been reported.
            Throw
        End Try

        ' Reached only when every row of the set has loaded, since failures leave through the
        ' rethrow. Read ignores the value.
        Return True
    End Function

    ''' <summary>
    ''' The match is on name alone; Code, Net, VAT and Gross play no part. Two rows with the same
    ''' name and different codes therefore count as duplicates.
    ''' </summary>
    Private Function FindCostCentreByName(ByVal pProfitandLossCostCentreInfo As ProfitAndLossCostCentreInfo) As Boolean
        ' Implememts the search criteria in terms of the unique CostCentre value. 
        If pProfitandLossCostCentreInfo.CostCentre = CostCentreToFind Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Writes each entry of UserUpdatedEntries as a memo entry for this branch, dated EndDate.
    ''' UserUpdatedEntries must be assigned first, and an empty list writes nothing.
    ''' </summary>
    Public Sub Update()

        Dim lMemoEntry As MemoEntry
        Try

            ' One MemoEntry object is reused for every entry. The properties set below are
            ' reassigned on each pass before Update is called.
            lMemoEntry = New MemoEntry
            For Each lCostCentreInfo As ProfitAndLossCostCentreInfo In UserUpdatedEntries
                lMemoEntry.BranchID = BranchID
                ' The entry's code becomes the memo entry type, and its cost-centre name becomes
                ' the description.
                lMemoEntry.TypeOfEntry = lCostCentreInfo.Code
                lMemoEntry.EntryDate = EndDate
                lMemoEntry.NetAmount = lCostCentreInfo.Net
                lMemoEntry.VATAmount = lCostCentreInfo.VAT
                lMemoEntry.GrossAmount = lCostCentreInfo.Gross
                lMemoEntry.Description = lCostCentreInfo.CostCentre
                ' The default currency is used both for the property and for the Update argument
                ' below.
                lMemoEntry.ISOCurrencyCode = gDefault_ISOCurrencyCode

                ' Called once per entry, with the current user's ID.
                lMemoEntry.Update(gUser.ID, gDefault_ISOCurrencyCode)
            Next

        Catch ex As Exception
            ' This method undoes nothing: entries already passed to Update before an exception are
            ' left as Update left them, and the exception reaches the caller unchanged.
            Throw
        End Try


    End Sub

End Structure
