' Loads one day's sale entries for a branch into six numbered slots, each with a cheque account,
' coupon, cash and card line, and keeps running totals per payment kind plus VAT. ReadSaleEntries
' calls uspReadSalesEntries and reads each returned row into working variables. The row's control
' text then picks the slot and kind it fills, and its amount is added to the matching total. Rows
' whose control text matches no case are skipped. The structure is both the input key holder and
' the result, so callers read the public fields after the call.
Imports System.Data.SqlClient

Public Structure SaleEntries
    Public ChequeAccount1ID As Integer
    Public Coupon1ID As Integer
    Public Cash1ID As Integer
    Public Card1ID As Integer
    Public ChequeAccount2ID As Integer
    Public Coupon2ID As Integer
    Public Cash2ID As Integer
    Public Card2ID As Integer
    Public ChequeAccount3ID As Integer
    Public Coupon3ID As Integer
    Public Cash3ID As Integer
    Public Card3ID As Integer
    Public ChequeAccount4ID As Integer
    Public Coupon4ID As Integer
    Public Cash4ID As Integer
    Public Card4ID As Integer
    Public ChequeAccount5ID As Integer
    Public Coupon5ID As Integer
    Public Cash5ID As Integer
    Public Card5ID As Integer
    Public ChequeAccount6ID As Integer
    Public Coupon6ID As Integer
    Public Cash6ID As Integer
    Public Card6ID As Integer

    Public Department1 As String
    Public ChequeAccount1Amount As Decimal
    Public Coupon1Amount As Decimal
    Public Cash1Amount As Decimal
    Public Card1Amount As Decimal
    Public VAT1Amount As Decimal
    Public Ref1 As String
    Public Department2 As String
    Public ChequeAccount2Amount As Decimal
    Public Coupon2Amount As Decimal
    Public Cash2Amount As Decimal
    Public Card2Amount As Decimal
    Public VAT2Amount As Decimal
    Public Ref2 As String
    Public Department3 As String
    Public ChequeAccount3Amount As Decimal
    Public Coupon3Amount As Decimal
    Public Cash3Amount As Decimal
    Public Card3Amount As Decimal
    Public VAT3Amount As Decimal
    Public Ref3 As String
    Public Department4 As String
    Public ChequeAccount4Amount As Decimal
    Public Coupon4Amount As Decimal
    Public Cash4Amount As Decimal
    Public Card4Amount As Decimal
    Public VAT4Amount As Decimal
    Public Ref4 As String
    Public Department5 As String
    Public ChequeAccount5Amount As Decimal
    Public Coupon5Amount As Decimal
    Public Cash5Amount As Decimal
    Public Card5Amount As Decimal
    Public VAT5Amount As Decimal
    Public Ref5 As String
    Public Department6 As String
    Public ChequeAccount6Amount As Decimal
    Public Coupon6Amount As Decimal
    Public Cash6Amount As Decimal
    Public Card6Amount As Decimal
    Public VAT6Amount As Decimal
    Public Ref6 As String

    Public TotalChequeAccountAmount As Decimal
    Public TotalCouponAmount As Decimal
    Public TotalCashAmount As Decimal
    Public TotalCardAmount As Decimal
    Public TotalVATAmount As Decimal

    ''' <summary>
    ''' Fills the fields of the instance it is called on; calling it on a copy leaves the original
    ''' untouched. Errors are rethrown to the caller after the connection is closed.
    ''' </summary>
    Public Sub ReadSaleEntries(pBranchID As Integer, pDate As Date)
        Dim InsightCon As New SqlConnection(gConn)
        Dim InsightCmd As SqlCommand = InsightCon.CreateCommand

        InsightCmd.Parameters.Add("@BranchID", SqlDbType.Int).Value = pBranchID
        InsightCmd.Parameters.Add("@ClientID", SqlDbType.NVarChar, 10).Value = "SALES  001"
        ' Only the date part is sent, so any time on pDate has no effect on which day's entries
        ' are returned.
        InsightCmd.Parameters.Add("@Date", SqlDbType.DateTime).Value = pDate.Date
        InsightCmd.CommandText = "uspReadSalesEntries"
        InsightCmd.CommandType = CommandType.StoredProcedure

        Dim wType As Integer
        Dim wDepartment As String = ""
        Dim wControl As String = ""
        Dim wNet As Decimal
        Dim wAmount As Decimal
        Dim wVAT As Decimal
        Dim wRef As String = ""

        ' Only the IDs and totals are cleared before reading. Slot amounts, departments and
        ' references are written only when a matching row arrives, so a slot with no row keeps
        ' whatever the instance held before the call.
        ChequeAccount1ID = 0
        Coupon1ID = 0
        Cash1ID = 0
        Card1ID = 0
        ChequeAccount2ID = 0
        Coupon2ID = 0
        Cash2ID = 0
        Card2ID = 0
        ChequeAccount3ID = 0
        Coupon3ID = 0
        Cash3ID = 0
        Card3ID = 0
        ChequeAccount4ID = 0
        Coupon4ID = 0
        Cash4ID = 0
        Card4ID = 0
        ChequeAccount5ID = 0
        Coupon5ID = 0
        Cash5ID = 0
        Card5ID = 0
        ChequeAccount6ID = 0
        Coupon6ID = 0
        Cash6ID = 0
        Card6ID = 0

        ' Totals must start at zero because each matching row adds to them rather than setting
        ' them.
        TotalChequeAccountAmount = 0
        TotalCouponAmount = 0
        TotalCashAmount = 0
        TotalCardAmount = 0
        TotalVATAmount = 0

        Try
            InsightCon.Open()

            Dim objReader As SqlDataReader = InsightCmd.ExecuteReader

            Do While objReader.Read
                ' Working values are reset for each row, so a NULL column gives 0 or an empty
                ' string rather than the previous row's value.
                wType = 0
                wDepartment = ""
                wControl = ""
                wVAT = 0
                wAmount = 0
                wRef = ""
                ' Columns are read by position: 0 type ID, 1 department, 2 control text, 3 net, 4
                ' VAT, 5 amount, 6 reference.
                If Not objReader.IsDBNull(0) Then
                    wType = objReader.GetInt32(0)
                End If
                If Not objReader.IsDBNull(1) Then
                    wDepartment = objReader.GetString(1)
                End If
                If Not objReader.IsDBNull(2) Then
                    wControl = objReader.GetString(2)
                End If
                If Not objReader.IsDBNull(3) Then
                    ' Money columns are read as SqlMoney and converted to Decimal for the fields.
                    wNet = CDec(objReader.GetSqlMoney(3))
                End If
                If Not objReader.IsDBNull(4) Then
                    wVAT = CDec(objReader.GetSqlMoney(4))
                End If
                If Not objReader.IsDBNull(5) Then
                    wAmount = CDec(objReader.GetSqlMoney(5))
                End If
                If Not objReader.IsDBNull(6) Then
                    wRef = objReader.GetString(6)
                End If

                ' The control text decides where a row goes, and matching is exact and
                ' case-sensitive. For example, rows "SaleEntryBox=txtCash1" with amount 100 and
                ' VAT 20 and "SaleEntryBox=txtCash2" with 50 and 10 give TotalCashAmount 150 and
                ' TotalVATAmount 30. If the same control appears twice, say txtCard1 with 30 then
                ' 20, Card1Amount ends as 20 but TotalCardAmount is 50.
                Select Case wControl
                    ' Department and reference are recorded only for cheque-account rows; other
                    ' kinds ignore those columns.
                    Case "SaleEntryBox=txtChequeAccount1"
                        ChequeAccount1ID = wType
                        Department1 = wDepartment
                        ChequeAccount1Amount = wAmount
                        Ref1 = wRef
                        TotalChequeAccountAmount += wAmount
                    Case "SaleEntryBox=txtCoupon1"
                        Coupon1ID = wType
                        Coupon1Amount = wAmount
                        TotalCouponAmount += wAmount
                    ' VAT is taken only from cash rows. A txtTotalSales row is treated as slot 1
                    ' cash, so it overwrites Cash1Amount and adds to the cash and VAT totals.
                    Case "SaleEntryBox=txtCash1", "SaleEntryBox=txtTotalSales"
                        Cash1ID = wType
                        Cash1Amount = wAmount
                        VAT1Amount = wVAT
                        TotalCashAmount += wAmount
                        TotalVATAmount += wVAT
                    Case "SaleEntryBox=txtCard1"
                        Card1ID = wType
                        Card1Amount = wAmount
                        TotalCardAmount += wAmount
                    Case "SaleEntryBox=txtChequeAccount2"
                        ChequeAccount2ID = wType
                        Department2 = wDepartment
                        ChequeAccount2Amount = wAmount
                        Ref2 = wRef
                        TotalChequeAccountAmount += wAmount
                    Case "SaleEntryBox=txtCoupon2"
                        Coupon2ID = wType
                        Coupon2Amount = wAmount
                        TotalCouponAmount += wAmount
                    Case "SaleEntryBox=txtCash2"
                        Cash2ID = wType
                        Cash2Amount = wAmount
                        VAT2Amount = wVAT
                        TotalCashAmount += wAmount
                        TotalVATAmount += wVAT
                    Case "SaleEntryBox=txtCard2"
                        Card2ID = wType
                        Card2Amount = wAmount
                        TotalCardAmount += wAmount
                    Case "SaleEntryBox=txtChequeAccount3"
                        ChequeAccount3ID = wType
                        Department3 = wDepartment
                        ChequeAccount3Amount = wAmount
                        Ref3 = wRef
                        TotalChequeAccountAmount += wAmount
                    Case "SaleEntryBox=txtCoupon3"
                        Coupon3ID = wType
                        Coupon3Amount = wAmount
                        TotalCouponAmount += wAmount
                    Case "SaleEntryBox=txtCash3"
                        Cash3ID = wType
                        Cash3Amount = wAmount
                        VAT3Amount = wVAT
                        TotalCashAmount += wAmount
                        TotalVATAmount += wVAT
                    Case "SaleEntryBox=txtCard3"
                        Card3ID = wType
                        Card3Amount = wAmount
                        TotalCardAmount += wAmount
                    Case "SaleEntryBox=txtChequeAccount4"
                        ChequeAccount4ID = wType
                        Department4 = wDepartment
                        ChequeAccount4Amount = wAmount
                        Ref4 = wRef
                        TotalChequeAccountAmount += wAmount
                    Case "SaleEntryBox=txtCoupon4"
                        Coupon4ID = wType
                        Coupon4Amount = wAmount
                        TotalCouponAmount += wAmount
                    Case "SaleEntryBox=txtCash4"
                        Cash4ID = wType
                        Cash4Amount = wAmount
                        VAT4Amount = wVAT
                        TotalCashAmount += wAmount
                        TotalVATAmount += wVAT
                    Case "SaleEntryBox=txtCard4"
                        Card4ID = wType
                        Card4Amount = wAmount
                        TotalCardAmount += wAmount
                    Case "SaleEntryBox=txtChequeAccount5"
                        ChequeAccount5ID = wType
                        Department5 = wDepartment
                        ChequeAccount5Amount = wAmount
                        Ref5 = wRef
                        TotalChequeAccountAmount += wAmount
                    Case "SaleEntryBox=txtCoupon5"
                        Coupon5ID = wType
                        Coupon5Amount = wAmount
                        TotalCouponAmount += wAmount
                    Case "SaleEntryBox=txtCash5"
                        Cash5ID = wType
                        Cash5Amount = wAmount
                        VAT5Amount = wVAT
                        TotalCashAmount += wAmount
                        TotalVATAmount += wVAT
                    Case "SaleEntryBox=txtCard5"
                        Card5ID = wType
                        Card5Amount = wAmount
                        TotalCardAmount += wAmount
                    Case "SaleEntryBox=txtChequeAccount6"
                        ChequeAccount6ID = wType
                        Department6 = wDepartment
                        ChequeAccount6Amount = wAmount
                        Ref6 = wRef
                        TotalChequeAccountAmount += wAmount
                    Case "SaleEntryBox=txtCoupon6"
                        Coupon6ID = wType
                        Coupon6Amount = wAmount
                        TotalCouponAmount += wAmount
                    Case "SaleEntryBox=txtCash6"
                        Cash6ID = wType
                        Cash6Amount = wAmount
                        VAT6Amount = wVAT
                        TotalCashAmount += wAmount
                        TotalVATAmount += wVAT
                    Case "SaleEntryBox=txtCard6"
                        Card6ID = wType
                        Card6Amount = wAmount
                        TotalCardAmount += wAmount
                End Select
            Loop
            ' Closing the reader before the Finally block lets the connection close with no open
            ' reader.
            objReader.Close()
        Catch ex As Exception
            ' Rethrows unchanged, so the caller sees the original error after the Finally block
            ' releases the connection.
            Throw
        Finally
            InsightCon.Close()
            InsightCon.Dispose()
            InsightCon = Nothing
            InsightCmd.Dispose()
            InsightCmd = Nothing
        End Try
    End Sub
End Structure
