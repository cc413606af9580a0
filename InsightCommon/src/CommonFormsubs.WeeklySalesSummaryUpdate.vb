' Saves one branch's weekly sales summary. It copies a WeeklySalesSummaryData object into the
' parameters of the stored procedure uspUpdateWeeklySalesSummaryData and runs it on a connection
' built from gConn. Two flags choose which groups are sent: pEPOSImportedValuesonly drops payouts,
' cash in hand, the week totals, departments, notes and the lock flag, while pImportTillData only
' replaces the total sale with a database null. Each daily group is read from fixed indexes 0 to
' 6, so those arrays must hold at least seven entries before the call. The function returns True
' when the procedure runs without an exception, and False after a failure has been passed to the
' shared error handler.
Imports System.Data
Imports System.Data.SqlClient
Imports SOLMELIN.Sale
Imports SOLMELIN.Accounts
Imports SOLMELIN.Card
Imports SOLMELIN.Reports
Imports SOLMELIN.Security
Imports SOLMELIN.Banking
Imports SOLMELIN.Customer
Imports SOLMELIN.Employees
Imports InsightCommon.CommonUtils
Imports System.Data.SqlTypes
Imports System.Reflection.Assembly
Imports System.Resources
Imports System.Reflection
Imports DevExpress.XtraGrid
Imports SOLMELIN
Imports NorteVo
Imports System.Globalization.CultureInfo
Imports DevExpress.Spreadsheet
Imports DevExpress.Office.Utils
Imports DevExpress.Utils.Extensions
Imports SOLMELIN.CF3
Imports SOLMELIN.MerchantServices
Imports DevExpress.CodeParser
Imports DevExpress.XtraPrinting.BarCode
Imports DevExpress.XtraScheduler.Json
Imports DevExpress.XtraRichEdit.API.Native
Imports DevExpress.XtraPrinting
Imports DevExpress.XtraPrinting.Native

Partial Public Module CommonFormsubs

#Region "Enum Lists for CB"
#Region "Database Stuff"


    ''' <summary>
    ''' Every parameter is built before the Try block starts. Any failure while reading
    ''' pWeeklySalesSummaryData, such as an entry array that is Nothing or shorter than seven items,
    ''' is raised outside the Try and reaches the caller instead of producing False. The parameter
    ''' count depends on the flags: 104 when pEPOSImportedValuesonly is True, 141 when it is False
    ''' and DeptSaleEntries is Nothing, and 156 when departments are present.
    ''' </summary>
    Public Function UpdateWeeklySalesSummaryData(pWeeklySalesSummaryData As WeeklySalesSummaryData, pUserID As String, pISOCurrencyCode As String, pBaseISOCurrencyCode As String, pImportTillData As Boolean, pEPOSImportedValuesonly As Boolean) As Boolean
        ' The connection is created here but only opened inside the Try, so nothing reaches the
        ' database while the parameters are being built.
        Dim sqlconnection As New SqlConnection(gConn)
        ' CreateCommand returns a command already attached to this connection. Because the command
        ' runs as a stored procedure, the parameters below are matched by name, so each name must
        ' equal the procedure's own parameter name.
        Dim sqlcommand As SqlCommand = sqlconnection.CreateCommand

        ' BranchID and EndDate are sent whatever the flags are set to, as is the mode flag on the
        ' next line.
        sqlcommand.Parameters.Add("@BranchID", SqlDbType.Int).Value = pWeeklySalesSummaryData.BranchID
        sqlcommand.Parameters.Add("@WeekEndDate", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.EndDate
        ' The flag is passed to the procedure as a bit as well as steering the branch below, so
        ' the procedure receives the same mode that the parameter list was built for.
        sqlcommand.Parameters.Add("@EPOSImportedValuesonly", SqlDbType.Bit).Value = pEPOSImportedValuesonly
        ' The payout, cash-in-hand, week-total, note and lock parameters exist only when EPOS-only
        ' is False. For example, with pEPOSImportedValuesonly = True none of those 37 parameters,
        ' and none of the 15 department parameters, are added to the command.
        If pEPOSImportedValuesonly = False Then
            ' Each daily slot maps index n to suffix n+1, so PayoutEntries(0) fills
            ' @PayoutEntryDate1/@PayoutValue1 and PayoutEntries(6) fills
            ' @PayoutEntryDate7/@PayoutValue7. Each entry supplies its EntryDate as a DateTime and
            ' its NetAmount as Money, and any entry after the seventh is never read.
            sqlcommand.Parameters.Add("@PayoutEntryDate1", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.PayoutEntries(0).EntryDate
            sqlcommand.Parameters.Add("@PayoutValue1", SqlDbType.Money).Value = pWeeklySalesSummaryData.PayoutEntries(0).NetAmount
            sqlcommand.Parameters.Add("@PayoutEntryDate2", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.PayoutEntries(1).EntryDate
            sqlcommand.Parameters.Add("@PayoutValue2", SqlDbType.Money).Value = pWeeklySalesSummaryData.PayoutEntries(1).NetAmount
            sqlcommand.Parameters.Add("@PayoutEntryDate3", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.PayoutEntries(2).EntryDate
            sqlcommand.Parameters.Add("@PayoutValue3", SqlDbType.Money).Value = pWeeklySalesSummaryData.PayoutEntries(2).NetAmount
            sqlcommand.Parameters.Add("@PayoutEntryDate4", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.PayoutEntries(3).EntryDate
            sqlcommand.Parameters.Add("@PayoutValue4", SqlDbType.Money).Value = pWeeklySalesSummaryData.PayoutEntries(3).NetAmount
            sqlcommand.Parameters.Add("@PayoutEntryDate5", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.PayoutEntries(4).EntryDate
            sqlcommand.Parameters.Add("@PayoutValue5", SqlDbType.Money).Value = pWeeklySalesSummaryData.PayoutEntries(4).NetAmount
            sqlcommand.Parameters.Add("@PayoutEntryDate6", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.PayoutEntries(5).EntryDate
            sqlcommand.Parameters.Add("@PayoutValue6", SqlDbType.Money).Value = pWeeklySalesSummaryData.PayoutEntries(5).NetAmount
            sqlcommand.Parameters.Add("@PayoutEntryDate7", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.PayoutEntries(6).EntryDate
            sqlcommand.Parameters.Add("@PayoutValue7", SqlDbType.Money).Value = pWeeklySalesSummaryData.PayoutEntries(6).NetAmount
            ' Cash in hand uses the same seven-slot layout as payouts and, like payouts, is read
            ' only in this branch.
            sqlcommand.Parameters.Add("@CashInHandEntryDate1", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CashInHandEntries(0).EntryDate
            sqlcommand.Parameters.Add("@CashInHandValue1", SqlDbType.Money).Value = pWeeklySalesSummaryData.CashInHandEntries(0).NetAmount
            sqlcommand.Parameters.Add("@CashInHandEntryDate2", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CashInHandEntries(1).EntryDate
            sqlcommand.Parameters.Add("@CashInHandValue2", SqlDbType.Money).Value = pWeeklySalesSummaryData.CashInHandEntries(1).NetAmount
            sqlcommand.Parameters.Add("@CashInHandEntryDate3", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CashInHandEntries(2).EntryDate
            sqlcommand.Parameters.Add("@CashInHandValue3", SqlDbType.Money).Value = pWeeklySalesSummaryData.CashInHandEntries(2).NetAmount
            sqlcommand.Parameters.Add("@CashInHandEntryDate4", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CashInHandEntries(3).EntryDate
            sqlcommand.Parameters.Add("@CashInHandValue4", SqlDbType.Money).Value = pWeeklySalesSummaryData.CashInHandEntries(3).NetAmount
            sqlcommand.Parameters.Add("@CashInHandEntryDate5", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CashInHandEntries(4).EntryDate
            sqlcommand.Parameters.Add("@CashInHandValue5", SqlDbType.Money).Value = pWeeklySalesSummaryData.CashInHandEntries(4).NetAmount
            sqlcommand.Parameters.Add("@CashInHandEntryDate6", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CashInHandEntries(5).EntryDate
            sqlcommand.Parameters.Add("@CashInHandValue6", SqlDbType.Money).Value = pWeeklySalesSummaryData.CashInHandEntries(5).NetAmount
            sqlcommand.Parameters.Add("@CashInHandEntryDate7", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CashInHandEntries(6).EntryDate
            sqlcommand.Parameters.Add("@CashInHandValue7", SqlDbType.Money).Value = pWeeklySalesSummaryData.CashInHandEntries(6).NetAmount
            ' Each of these week-level amounts is the NetAmount of a single object, so
            ' CustomerAcc, Banked, ActCheques, ActAccount, ActCoupon and WEPayouts must all be set
            ' whenever this branch runs.
            sqlcommand.Parameters.Add("@CustomerAc", SqlDbType.Money).Value = pWeeklySalesSummaryData.CustomerAcc.NetAmount
            sqlcommand.Parameters.Add("@Banked", SqlDbType.Money).Value = pWeeklySalesSummaryData.Banked.NetAmount
            sqlcommand.Parameters.Add("@ActCheques", SqlDbType.Money).Value = pWeeklySalesSummaryData.ActCheques.NetAmount
            sqlcommand.Parameters.Add("@ActAccount", SqlDbType.Money).Value = pWeeklySalesSummaryData.ActAccount.NetAmount
            sqlcommand.Parameters.Add("@ActCoupon", SqlDbType.Money).Value = pWeeklySalesSummaryData.ActCoupon.NetAmount
            sqlcommand.Parameters.Add("@WEPayouts", SqlDbType.Money).Value = pWeeklySalesSummaryData.WEPayouts.NetAmount
            ' pImportTillData is only checked here, inside the non-EPOS branch. When
            ' pEPOSImportedValuesonly is True, it has no effect at all.
            If pImportTillData = True Then
                ' With till import on, @TotalSale is present but explicitly null.
                ' TotalSale.NetAmount is not read, so TotalSale may be Nothing in this case
                ' without causing an error here.
                sqlcommand.Parameters.Add("@TotalSale", SqlDbType.Money).Value = DBNull.Value
            Else
                ' Otherwise the total sale is taken from the object. For example, pImportTillData
                ' = False with TotalSale.NetAmount = 1250.00 sends 1250.00 as Money.
                sqlcommand.Parameters.Add("@TotalSale", SqlDbType.Money).Value = pWeeklySalesSummaryData.TotalSale.NetAmount
            End If
            ' When DeptSaleEntries is Nothing, the fifteen @DeptName/@DeptValue/@DeptAdjustment
            ' parameters are left off entirely rather than sent as nulls. When the array exists,
            ' it must hold at least five entries, at indexes 0 to 4.
            If pWeeklySalesSummaryData.DeptSaleEntries Is Nothing = False Then
                ' An empty name is sent as a database null. Visual Basic's = treats a Nothing
                ' string as equal to "", so a DeptName of Nothing also takes this branch, and only
                ' non-empty names are sent as text.
                If pWeeklySalesSummaryData.DeptSaleEntries(0).DeptName = "" Then
                    sqlcommand.Parameters.Add("@DeptName1", SqlDbType.VarChar, 50).Value = DBNull.Value
                Else
                    sqlcommand.Parameters.Add("@DeptName1", SqlDbType.VarChar, 50).Value = pWeeklySalesSummaryData.DeptSaleEntries(0).DeptName
                End If
                ' The value and adjustment are sent even when the name was nulled, so a slot with
                ' no name still carries its two amounts.
                sqlcommand.Parameters.Add("@DeptValue1", SqlDbType.Money).Value = pWeeklySalesSummaryData.DeptSaleEntries(0).ValueNet
                sqlcommand.Parameters.Add("@DeptAdjustment1", SqlDbType.Money).Value = pWeeklySalesSummaryData.DeptSaleEntries(0).Adjustment
                ' Slots 2 to 5 follow slot 1's rule: index 1 maps to @DeptName2, and so on up to
                ' index 4 and @DeptName5.
                If pWeeklySalesSummaryData.DeptSaleEntries(1).DeptName = "" Then
                    sqlcommand.Parameters.Add("@DeptName2", SqlDbType.VarChar, 50).Value = DBNull.Value
                Else
                    sqlcommand.Parameters.Add("@DeptName2", SqlDbType.VarChar, 50).Value = pWeeklySalesSummaryData.DeptSaleEntries(1).DeptName
                End If
                sqlcommand.Parameters.Add("@DeptValue2", SqlDbType.Money).Value = pWeeklySalesSummaryData.DeptSaleEntries(1).ValueNet
                sqlcommand.Parameters.Add("@DeptAdjustment2", SqlDbType.Money).Value = pWeeklySalesSummaryData.DeptSaleEntries(1).Adjustment
                If pWeeklySalesSummaryData.DeptSaleEntries(2).DeptName = "" Then
                    sqlcommand.Parameters.Add("@DeptName3", SqlDbType.VarChar, 50).Value = DBNull.Value
                Else
                    sqlcommand.Parameters.Add("@DeptName3", SqlDbType.VarChar, 50).Value = pWeeklySalesSummaryData.DeptSaleEntries(2).DeptName
                End If
                sqlcommand.Parameters.Add("@DeptValue3", SqlDbType.Money).Value = pWeeklySalesSummaryData.DeptSaleEntries(2).ValueNet
                sqlcommand.Parameters.Add("@DeptAdjustment3", SqlDbType.Money).Value = pWeeklySalesSummaryData.DeptSaleEntries(2).Adjustment
                If pWeeklySalesSummaryData.DeptSaleEntries(3).DeptName = "" Then
                    sqlcommand.Parameters.Add("@DeptName4", SqlDbType.VarChar, 50).Value = DBNull.Value
                Else
                    sqlcommand.Parameters.Add("@DeptName4", SqlDbType.VarChar, 50).Value = pWeeklySalesSummaryData.DeptSaleEntries(3).DeptName
                End If
                sqlcommand.Parameters.Add("@DeptValue4", SqlDbType.Money).Value = pWeeklySalesSummaryData.DeptSaleEntries(3).ValueNet
                sqlcommand.Parameters.Add("@DeptAdjustment4", SqlDbType.Money).Value = pWeeklySalesSummaryData.DeptSaleEntries(3).Adjustment
                If pWeeklySalesSummaryData.DeptSaleEntries(4).DeptName = "" Then
                    sqlcommand.Parameters.Add("@DeptName5", SqlDbType.VarChar, 50).Value = DBNull.Value
                Else
                    sqlcommand.Parameters.Add("@DeptName5", SqlDbType.VarChar, 50).Value = pWeeklySalesSummaryData.DeptSaleEntries(4).DeptName
                End If
                sqlcommand.Parameters.Add("@DeptValue5", SqlDbType.Money).Value = pWeeklySalesSummaryData.DeptSaleEntries(4).ValueNet
                sqlcommand.Parameters.Add("@DeptAdjustment5", SqlDbType.Money).Value = pWeeklySalesSummaryData.DeptSaleEntries(4).Adjustment
            End If
            ' Week notes and the lock flag are sent only with the non-EPOS groups, so an EPOS-only
            ' update sends neither.
            sqlcommand.Parameters.Add("@WeekNotes", SqlDbType.NVarChar, 1024).Value = pWeeklySalesSummaryData.WeekNotes
            sqlcommand.Parameters.Add("@WeekLocked", SqlDbType.Bit).Value = pWeeklySalesSummaryData.WeekLocked
        End If
        ' From here on, every group is sent in both modes. Cheques, account sales, account
        ' payments, coupons, cash sales, card sales and net sales each take seven slots, using the
        ' same index-to-suffix mapping as payouts.
        sqlcommand.Parameters.Add("@ChequeEntryDate1", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.ChequeEntries(0).EntryDate
        sqlcommand.Parameters.Add("@ChequeValue1", SqlDbType.Money).Value = pWeeklySalesSummaryData.ChequeEntries(0).NetAmount
        sqlcommand.Parameters.Add("@ChequeEntryDate2", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.ChequeEntries(1).EntryDate
        sqlcommand.Parameters.Add("@ChequeValue2", SqlDbType.Money).Value = pWeeklySalesSummaryData.ChequeEntries(1).NetAmount
        sqlcommand.Parameters.Add("@ChequeEntryDate3", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.ChequeEntries(2).EntryDate
        sqlcommand.Parameters.Add("@ChequeValue3", SqlDbType.Money).Value = pWeeklySalesSummaryData.ChequeEntries(2).NetAmount
        sqlcommand.Parameters.Add("@ChequeEntryDate4", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.ChequeEntries(3).EntryDate
        sqlcommand.Parameters.Add("@ChequeValue4", SqlDbType.Money).Value = pWeeklySalesSummaryData.ChequeEntries(3).NetAmount
        sqlcommand.Parameters.Add("@ChequeEntryDate5", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.ChequeEntries(4).EntryDate
        sqlcommand.Parameters.Add("@ChequeValue5", SqlDbType.Money).Value = pWeeklySalesSummaryData.ChequeEntries(4).NetAmount
        sqlcommand.Parameters.Add("@ChequeEntryDate6", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.ChequeEntries(5).EntryDate
        sqlcommand.Parameters.Add("@ChequeValue6", SqlDbType.Money).Value = pWeeklySalesSummaryData.ChequeEntries(5).NetAmount
        sqlcommand.Parameters.Add("@ChequeEntryDate7", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.ChequeEntries(6).EntryDate
        sqlcommand.Parameters.Add("@ChequeValue7", SqlDbType.Money).Value = pWeeklySalesSummaryData.ChequeEntries(6).NetAmount
        ' Account entries and the account payment entries below are two separate arrays, and each
        ' is read at indexes 0 to 6.
        sqlcommand.Parameters.Add("@AccountEntryDate1", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.AccountEntries(0).EntryDate
        sqlcommand.Parameters.Add("@AccountValue1", SqlDbType.Money).Value = pWeeklySalesSummaryData.AccountEntries(0).NetAmount
        sqlcommand.Parameters.Add("@AccountEntryDate2", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.AccountEntries(1).EntryDate
        sqlcommand.Parameters.Add("@AccountValue2", SqlDbType.Money).Value = pWeeklySalesSummaryData.AccountEntries(1).NetAmount
        sqlcommand.Parameters.Add("@AccountEntryDate3", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.AccountEntries(2).EntryDate
        sqlcommand.Parameters.Add("@AccountValue3", SqlDbType.Money).Value = pWeeklySalesSummaryData.AccountEntries(2).NetAmount
        sqlcommand.Parameters.Add("@AccountEntryDate4", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.AccountEntries(3).EntryDate
        sqlcommand.Parameters.Add("@AccountValue4", SqlDbType.Money).Value = pWeeklySalesSummaryData.AccountEntries(3).NetAmount
        sqlcommand.Parameters.Add("@AccountEntryDate5", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.AccountEntries(4).EntryDate
        sqlcommand.Parameters.Add("@AccountValue5", SqlDbType.Money).Value = pWeeklySalesSummaryData.AccountEntries(4).NetAmount
        sqlcommand.Parameters.Add("@AccountEntryDate6", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.AccountEntries(5).EntryDate
        sqlcommand.Parameters.Add("@AccountValue6", SqlDbType.Money).Value = pWeeklySalesSummaryData.AccountEntries(5).NetAmount
        sqlcommand.Parameters.Add("@AccountEntryDate7", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.AccountEntries(6).EntryDate
        sqlcommand.Parameters.Add("@AccountValue7", SqlDbType.Money).Value = pWeeklySalesSummaryData.AccountEntries(6).NetAmount
        sqlcommand.Parameters.Add("@AccountPaymentEntryDate1", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.AccountPaymentEntries(0).EntryDate
        sqlcommand.Parameters.Add("@AccountPaymentValue1", SqlDbType.Money).Value = pWeeklySalesSummaryData.AccountPaymentEntries(0).NetAmount
        sqlcommand.Parameters.Add("@AccountPaymentEntryDate2", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.AccountPaymentEntries(1).EntryDate
        sqlcommand.Parameters.Add("@AccountPaymentValue2", SqlDbType.Money).Value = pWeeklySalesSummaryData.AccountPaymentEntries(1).NetAmount
        sqlcommand.Parameters.Add("@AccountPaymentEntryDate3", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.AccountPaymentEntries(2).EntryDate
        sqlcommand.Parameters.Add("@AccountPaymentValue3", SqlDbType.Money).Value = pWeeklySalesSummaryData.AccountPaymentEntries(2).NetAmount
        sqlcommand.Parameters.Add("@AccountPaymentEntryDate4", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.AccountPaymentEntries(3).EntryDate
        sqlcommand.Parameters.Add("@AccountPaymentValue4", SqlDbType.Money).Value = pWeeklySalesSummaryData.AccountPaymentEntries(3).NetAmount
        sqlcommand.Parameters.Add("@AccountPaymentEntryDate5", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.AccountPaymentEntries(4).EntryDate
        sqlcommand.Parameters.Add("@AccountPaymentValue5", SqlDbType.Money).Value = pWeeklySalesSummaryData.AccountPaymentEntries(4).NetAmount
        sqlcommand.Parameters.Add("@AccountPaymentEntryDate6", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.AccountPaymentEntries(5).EntryDate
        sqlcommand.Parameters.Add("@AccountPaymentValue6", SqlDbType.Money).Value = pWeeklySalesSummaryData.AccountPaymentEntries(5).NetAmount
        sqlcommand.Parameters.Add("@AccountPaymentEntryDate7", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.AccountPaymentEntries(6).EntryDate
        sqlcommand.Parameters.Add("@AccountPaymentValue7", SqlDbType.Money).Value = pWeeklySalesSummaryData.AccountPaymentEntries(6).NetAmount
        ' Coupon entries are sent in both modes, even though the week-level ActCoupon total above
        ' is sent only outside EPOS-only mode.
        sqlcommand.Parameters.Add("@CouponEntryDate1", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CouponEntries(0).EntryDate
        sqlcommand.Parameters.Add("@CouponValue1", SqlDbType.Money).Value = pWeeklySalesSummaryData.CouponEntries(0).NetAmount
        sqlcommand.Parameters.Add("@CouponEntryDate2", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CouponEntries(1).EntryDate
        sqlcommand.Parameters.Add("@CouponValue2", SqlDbType.Money).Value = pWeeklySalesSummaryData.CouponEntries(1).NetAmount
        sqlcommand.Parameters.Add("@CouponEntryDate3", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CouponEntries(2).EntryDate
        sqlcommand.Parameters.Add("@CouponValue3", SqlDbType.Money).Value = pWeeklySalesSummaryData.CouponEntries(2).NetAmount
        sqlcommand.Parameters.Add("@CouponEntryDate4", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CouponEntries(3).EntryDate
        sqlcommand.Parameters.Add("@CouponValue4", SqlDbType.Money).Value = pWeeklySalesSummaryData.CouponEntries(3).NetAmount
        sqlcommand.Parameters.Add("@CouponEntryDate5", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CouponEntries(4).EntryDate
        sqlcommand.Parameters.Add("@CouponValue5", SqlDbType.Money).Value = pWeeklySalesSummaryData.CouponEntries(4).NetAmount
        sqlcommand.Parameters.Add("@CouponEntryDate6", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CouponEntries(5).EntryDate
        sqlcommand.Parameters.Add("@CouponValue6", SqlDbType.Money).Value = pWeeklySalesSummaryData.CouponEntries(5).NetAmount
        sqlcommand.Parameters.Add("@CouponEntryDate7", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CouponEntries(6).EntryDate
        sqlcommand.Parameters.Add("@CouponValue7", SqlDbType.Money).Value = pWeeklySalesSummaryData.CouponEntries(6).NetAmount
        ' The cash sale, card sale and net sales groups are always sent, so an EPOS-only update
        ' still needs all three arrays filled.
        sqlcommand.Parameters.Add("@CashSaleEntryDate1", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CashSaleEntries(0).EntryDate
        sqlcommand.Parameters.Add("@CashSaleValue1", SqlDbType.Money).Value = pWeeklySalesSummaryData.CashSaleEntries(0).NetAmount
        sqlcommand.Parameters.Add("@CashSaleEntryDate2", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CashSaleEntries(1).EntryDate
        sqlcommand.Parameters.Add("@CashSaleValue2", SqlDbType.Money).Value = pWeeklySalesSummaryData.CashSaleEntries(1).NetAmount
        sqlcommand.Parameters.Add("@CashSaleEntryDate3", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CashSaleEntries(2).EntryDate
        sqlcommand.Parameters.Add("@CashSaleValue3", SqlDbType.Money).Value = pWeeklySalesSummaryData.CashSaleEntries(2).NetAmount
        sqlcommand.Parameters.Add("@CashSaleEntryDate4", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CashSaleEntries(3).EntryDate
        sqlcommand.Parameters.Add("@CashSaleValue4", SqlDbType.Money).Value = pWeeklySalesSummaryData.CashSaleEntries(3).NetAmount
        sqlcommand.Parameters.Add("@CashSaleEntryDate5", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CashSaleEntries(4).EntryDate
        sqlcommand.Parameters.Add("@CashSaleValue5", SqlDbType.Money).Value = pWeeklySalesSummaryData.CashSaleEntries(4).NetAmount
        sqlcommand.Parameters.Add("@CashSaleEntryDate6", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CashSaleEntries(5).EntryDate
        sqlcommand.Parameters.Add("@CashSaleValue6", SqlDbType.Money).Value = pWeeklySalesSummaryData.CashSaleEntries(5).NetAmount
        sqlcommand.Parameters.Add("@CashSaleEntryDate7", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CashSaleEntries(6).EntryDate
        sqlcommand.Parameters.Add("@CashSaleValue7", SqlDbType.Money).Value = pWeeklySalesSummaryData.CashSaleEntries(6).NetAmount
        ' Card sales follow the same seven-slot mapping; CardSaleEntries(3), for example, fills
        ' @CardSaleEntryDate4 and @CardSaleValue4.
        sqlcommand.Parameters.Add("@CardSaleEntryDate1", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CardSaleEntries(0).EntryDate
        sqlcommand.Parameters.Add("@CardSaleValue1", SqlDbType.Money).Value = pWeeklySalesSummaryData.CardSaleEntries(0).NetAmount
        sqlcommand.Parameters.Add("@CardSaleEntryDate2", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CardSaleEntries(1).EntryDate
        sqlcommand.Parameters.Add("@CardSaleValue2", SqlDbType.Money).Value = pWeeklySalesSummaryData.CardSaleEntries(1).NetAmount
        sqlcommand.Parameters.Add("@CardSaleEntryDate3", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CardSaleEntries(2).EntryDate
        sqlcommand.Parameters.Add("@CardSaleValue3", SqlDbType.Money).Value = pWeeklySalesSummaryData.CardSaleEntries(2).NetAmount
        sqlcommand.Parameters.Add("@CardSaleEntryDate4", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CardSaleEntries(3).EntryDate
        sqlcommand.Parameters.Add("@CardSaleValue4", SqlDbType.Money).Value = pWeeklySalesSummaryData.CardSaleEntries(3).NetAmount
        sqlcommand.Parameters.Add("@CardSaleEntryDate5", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CardSaleEntries(4).EntryDate
        sqlcommand.Parameters.Add("@CardSaleValue5", SqlDbType.Money).Value = pWeeklySalesSummaryData.CardSaleEntries(4).NetAmount
        sqlcommand.Parameters.Add("@CardSaleEntryDate6", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CardSaleEntries(5).EntryDate
        sqlcommand.Parameters.Add("@CardSaleValue6", SqlDbType.Money).Value = pWeeklySalesSummaryData.CardSaleEntries(5).NetAmount
        sqlcommand.Parameters.Add("@CardSaleEntryDate7", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.CardSaleEntries(6).EntryDate
        sqlcommand.Parameters.Add("@CardSaleValue7", SqlDbType.Money).Value = pWeeklySalesSummaryData.CardSaleEntries(6).NetAmount
        ' Net sales is the last daily group. Together, the seven always-sent groups contribute 7 ×
        ' 7 × 2 = 98 parameters.
        sqlcommand.Parameters.Add("@NetSalesEntryDate1", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.NetSalesEntries(0).EntryDate
        sqlcommand.Parameters.Add("@NetSalesValue1", SqlDbType.Money).Value = pWeeklySalesSummaryData.NetSalesEntries(0).NetAmount
        sqlcommand.Parameters.Add("@NetSalesEntryDate2", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.NetSalesEntries(1).EntryDate
        sqlcommand.Parameters.Add("@NetSalesValue2", SqlDbType.Money).Value = pWeeklySalesSummaryData.NetSalesEntries(1).NetAmount
        sqlcommand.Parameters.Add("@NetSalesEntryDate3", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.NetSalesEntries(2).EntryDate
        sqlcommand.Parameters.Add("@NetSalesValue3", SqlDbType.Money).Value = pWeeklySalesSummaryData.NetSalesEntries(2).NetAmount
        sqlcommand.Parameters.Add("@NetSalesEntryDate4", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.NetSalesEntries(3).EntryDate
        sqlcommand.Parameters.Add("@NetSalesValue4", SqlDbType.Money).Value = pWeeklySalesSummaryData.NetSalesEntries(3).NetAmount
        sqlcommand.Parameters.Add("@NetSalesEntryDate5", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.NetSalesEntries(4).EntryDate
        sqlcommand.Parameters.Add("@NetSalesValue5", SqlDbType.Money).Value = pWeeklySalesSummaryData.NetSalesEntries(4).NetAmount
        sqlcommand.Parameters.Add("@NetSalesEntryDate6", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.NetSalesEntries(5).EntryDate
        sqlcommand.Parameters.Add("@NetSalesValue6", SqlDbType.Money).Value = pWeeklySalesSummaryData.NetSalesEntries(5).NetAmount
        sqlcommand.Parameters.Add("@NetSalesEntryDate7", SqlDbType.DateTime).Value = pWeeklySalesSummaryData.NetSalesEntries(6).EntryDate
        sqlcommand.Parameters.Add("@NetSalesValue7", SqlDbType.Money).Value = pWeeklySalesSummaryData.NetSalesEntries(6).NetAmount
        ' The user, currency and base currency come from the method's own arguments rather than
        ' from pWeeklySalesSummaryData, and they are sent in both modes.
        sqlcommand.Parameters.Add("@UserID", SqlDbType.NVarChar, 10).Value = pUserID
        ' Both currency codes are declared as fixed-width three-character NChar values, which
        ' matches the length of an ISO 4217 code such as "GBP".
        sqlcommand.Parameters.Add("@ISOCurrencyCode", SqlDbType.NChar, 3).Value = pISOCurrencyCode
        sqlcommand.Parameters.Add("@BaseISOCurrencyCode", SqlDbType.NChar, 3).Value = pBaseISOCurrencyCode
        ' Setting the command type and name after adding the parameters works because nothing is
        ' sent to the server until ExecuteNonQuery runs.
        sqlcommand.CommandType = CommandType.StoredProcedure
        sqlcommand.CommandText = "uspUpdateWeeklySalesSummaryData"
        Try
            ' Opening happens inside the Try, so a failure to connect is handled the same way as a
            ' failure of the procedure itself.
            sqlconnection.Open()
            ' The affected-row count returned here is discarded; success is judged only by the
            ' absence of an exception.
            sqlcommand.ExecuteNonQuery()
        Catch ex As Exception
            ' Any exception from opening or executing is passed to
            ' NorteVo.ErrorHandler.UnhandledExceptionHandler. It goes together with gDebug, the
            ' current user ID, the application name, a version built as "major.minor", the company
            ' name and the mail settings from InsightSettings.
            NorteVo.ErrorHandler.UnhandledExceptionHandler(ex, "", gDebug, True, InsightSettings.gUser.ID, InsightSettings.gAppName, gAppVersionMajor & "." & gAppVersionMinor,
                                                            InsightSettings.gCompanyName, Nothing, InsightSettings.gSMTPServer, InsightSettings.gSMTPServerPort, InsightSettings.gSMTPServerUseSSL,
                                                            InsightSettings.gEmailUserName, InsightSettings.gEmailPassword)
            ' Returning False here still runs the Finally block first, so the connection and
            ' command are released on the failure path too.
            Return False
        Finally
            ' Close is called even when Open failed or never ran. SqlConnection.Close on a
            ' connection that is not open does nothing, so this does not raise a second exception.
            sqlconnection.Close()
            sqlconnection.Dispose()
            sqlconnection = Nothing
            ' The command is disposed after its connection. Both local references are then
            ' cleared, and neither object is used again in this function.
            sqlcommand.Dispose()
            sqlcommand = Nothing
        End Try

        ' This line is reached only when Open and ExecuteNonQuery have both completed without an
        ' exception.
        Return True

    End Function

#End Region

#End Region

End Module
