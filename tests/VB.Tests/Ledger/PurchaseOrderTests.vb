Namespace Ledger

    ''' <summary>I7: purchase orders with their lines, attachments and linked expense through InsightCommon.PurchaseOrder.</summary>
    Public Class PurchaseOrderTests

        <Fact>
        Public Sub I7_PurchaseOrder_WithLinkedExpense_SavesReadsCompletesAndDeletes()
            LedgerDb.Connect()
            Dim supplier As New InsightCommon.Org With {.Name = "Ledger Supplies Ltd", .VATNo = "GB999"}
            Dim order As New PurchaseOrder With {.BranchID = 1, .Status = "1"c, .PurchaseType = "Stock", .OrgID = "LGS" & New Random().Next(9999999),
                .OurReference = LedgerDb.NewRef("PO"), .YourReference = "Q-17", .Description = "Paper", .TransactionDate = New Date(2024, 4, 2), .PaymentTerms = 30,
                .RequestedBy = "SYSTEM", .ISOCurrencyCode = "GBP", .BaseISOCurrencyCode = "GBP",
                .PurchaseOrderDetails = New List(Of PurchaseOrderDetail) From {
                    New PurchaseOrderDetail With {.Description = "A4 paper", .Quantity = 10D, .UnitPrice = 4D, .VATRate = 20D, .ValueNet = 40D, .ValueVAT = 8D,
                        .ValueGross = 48D, .Status = "Ordered"}},
                .Attachments = New List(Of JobFiles) From {New JobFiles With {.FileName = "quote.pdf", .FullFilePath = "/tmp/quote.pdf"}}}
            order.Type = "S"c
            Dim id = order.AddUpdate("SYSTEM", Nothing, supplier, 40D, 8D, 48D, 1, True)
            Try
                Assert.True(id > 0)
                Dim read As New PurchaseOrder With {.ID = id}
                read.Read("SYSTEM", Nothing)
                Assert.Equal(order.OurReference, read.OurReference)
                Assert.Equal(New Date(2024, 4, 2), read.TransactionDate)
                Assert.Equal("A4 paper", read.PurchaseOrderDetails.Single().Description)
                Assert.Equal(48D, read.PurchaseOrderDetails.Single().ValueGross)
                Assert.Equal("quote.pdf", read.Attachments.Single().FileName)
                Assert.True(read.LinkedExpenseID > 0)

                Dim expense As New Expense With {.ID = read.LinkedExpenseID}
                expense.Read()
                Assert.Equal("Purchase Order " & id & " Ref-" & order.OurReference, expense.Ref)
                Assert.Equal(48D, expense.ValueGross)
                Assert.Equal("O"c, expense.PaymentStatus)
                expense.PaymentStatus = "P"c
                expense.AddUpdate("SYSTEM", Nothing, "Single", "Supplier", "GBP", Nothing)
                read.Read("SYSTEM", Nothing)
                Assert.Equal("9"c, read.Status)
                read.Delete(Nothing, Nothing, False, False)
                Assert.Equal(0L, Sql("SELECT COUNT(*) FROM tblPurchaseOrderHeader WHERE ID = @p0", id))
                Assert.Equal(0L, Sql("SELECT COUNT(*) FROM tblPurchaseOrderDetail WHERE HeaderID = @p0", id))
                Assert.Equal(0L, Sql("SELECT COUNT(*) FROM tblExpense WHERE ID = @p0", read.LinkedExpenseID))
            Finally
                Sql("DELETE FROM tblExpense WHERE Notes = @p0", "Purchase Order " & id & " Ref-" & order.OurReference)
                Sql("DELETE FROM tblPurchaseOrderDetail WHERE HeaderID = @p0", id)
                Sql("DELETE FROM tblPurchaseOrderFiles WHERE HeaderID = @p0", id)
                Sql("DELETE FROM tblPurchaseOrderHeader WHERE ID = @p0", id)
                Sql("DELETE FROM tblOrgLastEntry WHERE OrgID = @p0", order.OrgID)
            End Try
        End Sub

    End Class

End Namespace
