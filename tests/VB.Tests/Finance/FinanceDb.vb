Namespace Finance

    ''' <summary>Points InsightCommon at the test database as the batch user, with a branch of its own per test so that sums see only its rows.</summary>
    Friend Module FinanceDb

        Private ReadOnly Rnd As New Random()

        Friend Function Connect() As Integer
            gConn = BatchRun.Conn
            gUser.ID = "SYSTEM"
            gDefault_ISOCurrencyCode = "GBP"
            SyncLock Rnd
                Return Rnd.Next(100000, 999999)
            End SyncLock
        End Function

        Friend Function NewIncome(pBranch As Integer, pType As String, pDate As Date, pNet As Decimal, pPaid As Boolean) As Integer
            Dim i As New Income With {.BranchID = pBranch, .BankAccountID = 1, .TypeOfIncome = "V"c, .IncomeType = pType, .Ref = "FIN", .InvoiceDate = pDate,
                .ClientName = "Finance Test", .VATRate = 20, .ValueNet = pNet, .ValueVAT = pNet / 5, .ValueGross = pNet * 1.2D, .PaymentStatus = If(pPaid, "P"c, "O"c),
                .PaymentDate = If(pPaid, pDate.AddDays(40), Nothing), .PaymentMethod = "B"c, .AdjustmentType = " "c, .ISOCurrencyCode = "GBP", .Department = "Shop"}
            Return i.Add("SYSTEM", Nothing, "Single", "GBP", "Client")
        End Function

        Friend Function NewExpense(pBranch As Integer, pType As String, pDate As Date, pNet As Decimal, pPaid As Boolean) As Integer
            Dim e As New Expense With {.BranchID = pBranch, .BankAccountID = 1, .TypeOfExpense = "V"c, .PurchaseType = pType, .Ref = "FIN", .InvoiceDate = pDate,
                .SupplierName = "Finance Test", .VATRate = 20, .ValueNet = pNet, .ValueVAT = pNet / 5, .ValueGross = pNet * 1.2D, .PaymentStatus = If(pPaid, "P"c, "O"c),
                .PaymentDate = If(pPaid, pDate, Nothing), .PaymentMethod = "B"c, .AdjustmentType = " "c, .ISOCurrencyCode = "GBP", .Department = "Shop"}
            e.AddUpdate("SYSTEM", Nothing, "Single", "Supplier", "GBP", Nothing)
            Return e.ID
        End Function

        ''' <summary>Removes what a test made for its branch.</summary>
        Friend Sub Clean(pBranch As Integer)
            For Each t In {"tblIncome", "tblExpense", "tblMemoEntry", "tblDeptSale", "tblWeeklySalesSummary"}
                BatchRun.Sql("DELETE FROM " & t & " WHERE BranchID = @p0", pBranch)
            Next
            BatchRun.Sql("DELETE r, v FROM tblVATReturn v LEFT JOIN tblVATReturnEntry r ON r.VATReturnID = v.ID WHERE v.BranchID = @p0", pBranch)
        End Sub

    End Module

End Namespace
