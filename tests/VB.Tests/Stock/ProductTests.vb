Imports System.Data.SqlClient
Imports System.Drawing

Namespace StockArea

    ''' <summary>I16: products, prices, suppliers, stock levels, audit, requests and links through InsightCommon.</summary>
    Public Class ProductTests

        Public Sub New()
            Connect()
        End Sub

        Private Shared Function NewProduct(pCode As String, Optional pCategory As String = "OIL", Optional pSub As String = Nothing, Optional pVATRateType As String = "S",
                                           Optional pStatus As String = "Active") As Product
            Dim p As New Product With {.ProductCode = pCode, .ShortDescription = "Oil 5W30", .LongDescription = "Engine oil 5W30", .CategoryID = pCategory,
                .SubCategoryID = pSub, .Status = pStatus, .VATRateType = pVATRateType, .Chargeable = True, .StockItem = True}
            p.AddUpdate(Nothing, Nothing, "SYSTEM")
            Return p
        End Function

        Private Shared Function StockRows(pCode As String) As (Integer, String, Decimal)()
            Dim rows As New List(Of (Integer, String, Decimal))
            Using c As New SqlConnection(gConn), cmd As New SqlCommand("SELECT ID, Location, StockLevel FROM tblProductStockLevel WHERE ProductCode = @p ORDER BY ID", c)
                cmd.Parameters.AddWithValue("@p", pCode)
                c.Open()
                Using r = cmd.ExecuteReader()
                    While r.Read()
                        rows.Add((r.GetInt32(0), r.GetString(1), r.GetDecimal(2)))
                    End While
                End Using
            End Using
            Return rows.ToArray
        End Function

        <Fact>
        Public Sub I16_ProductWithPriceSupplierAndStock_RoundTrips()
            Dim code = Key("P")
            Sql("INSERT IGNORE INTO tblExchangeRate (BaseISOCurrencyCode, ISOCurrencyCode, EffectiveDate, Rate) VALUES ('GBP', 'CHF', '2000-01-01', 1.25)")
            Dim p As New Product With {.ProductCode = code, .Size = "500ml", .ShortDescription = "Oil 5W30", .LongDescription = "Engine oil 5W30 500ml",
                .CategoryID = "OIL", .SubCategoryID = "SYN", .Status = "Active", .Manufacturer = "Castrol", .ReOrderLevel = 4.5D, .VATRateType = "S",
                .Chargeable = False, .StockItem = True, .WeightInGrams = 512.25D, .DimensionHeightInMM = 210.5D, .BarcodeNumber = "5012345678900",
                .AlternativeID = "CAS-5W30", .Thumbnail = New Bitmap(4, 3)}
            p.AddUpdate(Nothing, Nothing, "SYSTEM")
            Try
                Dim read As New Product With {.ProductCode = code}
                read.Read()
                Assert.Equal(("500ml", "Engine oil 5W30 500ml", "SYN", "Castrol", 4.5D, False, True), (read.Size, read.LongDescription, read.SubCategoryID, read.Manufacturer, read.ReOrderLevel, read.Chargeable, read.StockItem))
                Assert.Equal((512.25D, 210.5D, 0D, "5012345678900", "CAS-5W30", "SYSTEM"), (read.WeightInGrams, read.DimensionHeightInMM, read.DimensionDepthInMM, read.BarcodeNumber, read.AlternativeID, read.LastUpdatedUser))
                Assert.Equal((4, 3), (read.Thumbnail.Width, read.Thumbnail.Height))
                Assert.Null(read.Image)

                Dim price As New ProductPrice With {.ProductCode = code, .ISOCurrencyCode = "GBP", .SellingPrice = 12.99D, .MinimumCharge = 5D}
                price.AddUpdate(Nothing, Nothing, "SYSTEM", "GBP")
                price.SellingPrice = 13.49D : price.TaxIncludedInSellingPrice = True
                price.AddUpdate(Nothing, Nothing, "SYSTEM", "GBP")
                Assert.Equal("13.4900/5.0000/1", Sql("SELECT CONCAT_WS('/', SellingPrice, MinimumCharge, TaxIncludedInSellingPrice) FROM tblProductPrice WHERE ProductCode = @p0", code))

                Dim supplier As New ProductSupplier With {.ProductCode = code, .SupplierID = "ACME01", .CostPrice = 12.5D, .SupplierProductCode = "AC-1", .Notes = "Trade", .ISOCurrencyCode = "CHF"}
                supplier.AddUpdate(Nothing, Nothing, "SYSTEM", "GBP")
                Dim readSupplier As New ProductSupplier With {.ID = supplier.ID}
                readSupplier.Read()
                Assert.Equal((code, "Acme Trading Ltd", 12.5D, "AC-1", "CHF", 10D, "GBP"), (readSupplier.ProductCode, readSupplier.SupplierName, readSupplier.CostPrice, readSupplier.SupplierProductCode,
                    readSupplier.ISOCurrencyCode, readSupplier.BaseCurrencyCostPrice, readSupplier.BaseISOCurrencyCode))

                Dim stock As New ProductStockLevel With {.BranchID = 1, .ProductCode = code, .LocationPriority = 1, .Location = "Shelf A", .StockLevel = 7.5D}
                stock.AddUpdate("SYSTEM")
                Dim readStock As New ProductStockLevel With {.ID = StockRows(code).Single.Item1}
                readStock.Read()
                Assert.Equal((1, code, 1, "Shelf A", 7.5D), (readStock.BranchID, readStock.ProductCode, readStock.LocationPriority, readStock.Location, readStock.StockLevel))
            Finally
                p.Delete()
                Sql("DELETE FROM tblExchangeRate WHERE ISOCurrencyCode = 'CHF' AND EffectiveDate = '2000-01-01'")
            End Try
            Assert.Equal(0, CInt(Sql("SELECT (SELECT COUNT(*) FROM tblProduct WHERE ProductCode = @p0) + (SELECT COUNT(*) FROM tblProductPrice WHERE ProductCode = @p0)" &
                " + (SELECT COUNT(*) FROM tblProductSupplier WHERE ProductCode = @p0) + (SELECT COUNT(*) FROM tblProductStockLevel WHERE ProductCode = @p0)", code)))
        End Sub

        <Fact>
        Public Sub NewProductWithoutCode_GetsTheNextNumber_AndSavingAgainUpdatesIt()
            Dim first = NewProduct(Nothing), second = NewProduct(Nothing)
            Try
                Assert.Equal(CLng(first.ProductCode) + 1, CLng(second.ProductCode))
                second.ShortDescription = "Renamed"
                second.AddUpdate(Nothing, Nothing, "SYSTEM")
                Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM tblProduct WHERE ProductCode = @p0 AND ShortDescription = 'Renamed'", second.ProductCode)))
            Finally
                first.Delete() : second.Delete()
            End Try
        End Sub

        <Fact>
        Public Sub StockLevels_OneRowPerLocation_AndAZeroRowNeverOverwritesStock()
            Dim p = NewProduct(Key("P"))
            Try
                Dim shelf As New ProductStockLevel With {.BranchID = 1, .ProductCode = p.ProductCode, .LocationPriority = 1, .Location = "Shelf A", .StockLevel = 3D}
                shelf.AddUpdate("SYSTEM")
                shelf.StockLevel = 8D
                shelf.AddUpdate("SYSTEM")
                shelf.AddZeroProductStockLevel(Nothing, Nothing, "SYSTEM")
                Dim store As New ProductStockLevel With {.BranchID = 1, .ProductCode = p.ProductCode, .LocationPriority = 2, .Location = "Store"}
                store.AddZeroProductStockLevel(Nothing, Nothing, "SYSTEM")
                Dim rows = StockRows(p.ProductCode)
                Assert.Equal({("Shelf A", 8D), ("Store", 0D)}, rows.Select(Function(r) (r.Item2, r.Item3)).ToArray)
                Dim gone As New ProductStockLevel With {.ID = rows(1).Item1}
                gone.Delete()
                Assert.Equal({"Shelf A"}, StockRows(p.ProductCode).Select(Function(r) r.Item2).ToArray)
            Finally
                p.Delete()
            End Try
        End Sub

        <Fact>
        Public Sub I16_AllocateAndReturnStock_TakeFromTheLocationsInPriorityOrder()
            Dim p = NewProduct(Key("P"))
            For Each level In {("Store", 2, 5D), ("Shelf A", 1, 3D)}
                Dim s As New ProductStockLevel With {.BranchID = 1, .ProductCode = p.ProductCode, .Location = level.Item1, .LocationPriority = level.Item2, .StockLevel = level.Item3}
                s.AddUpdate("SYSTEM")
            Next
            Try
                Dim units As Decimal
                Assert.Equal(4D, CommonFormsubs.AllocateStock(Nothing, Nothing, "Sale", "C1", 1, p.ProductCode, 4D, "SYSTEM", True, "GBP", units, Nothing, 40D, 8D, 48D, Nothing, 0, 0, 10D, 20D))
                Assert.Equal(4D, units)
                Assert.Equal({("Store", 4D), ("Shelf A", 0D)}, StockRows(p.ProductCode).Select(Function(r) (r.Item2, r.Item3)).ToArray)
                Assert.Equal(0D, CommonFormsubs.AllocateStock(Nothing, Nothing, "Sale", "C1", 1, p.ProductCode, 10D, "SYSTEM", True, "GBP", units, Nothing, 0D, 0D, 0D, Nothing, 0, 0, 10D, 20D))
                Assert.Equal(4D, units)
                Assert.Equal(2D, CommonFormsubs.ReturnStock(Nothing, Nothing, "Return", "C1", 1, p.ProductCode, 2D, "Shelf A", "SYSTEM", True, units, "Damaged box", 0D, 0D, 0D, 0, 0, 10D, 20D))
                Assert.Equal({("Store", 0D), ("Shelf A", 2D)}, StockRows(p.ProductCode).Select(Function(r) (r.Item2, r.Item3)).ToArray)
                Assert.Equal("-4.0000,-4.0000,2.0000", Sql("SELECT GROUP_CONCAT(StockLevelAdjustment ORDER BY ID) FROM tblProductAudit WHERE ProductCode = @p0", p.ProductCode))
            Finally
                p.Delete()
                Sql("DELETE FROM tblProductAudit WHERE ProductCode = @p0", p.ProductCode)
            End Try
        End Sub

        <Fact>
        Public Sub LinkedProducts_ActiveLinksInSequence_WithPriceVATAndBranchStock()
            Dim cat = Key("C"), main = NewProduct(Key("L"), cat, "SUB")
            Dim a = NewProduct(Key("A"), pVATRateType:="S"), b = NewProduct(Key("B"), pVATRateType:="1"), c = NewProduct(Key("N"))
            Dim prices = {New ProductPrice With {.ProductCode = a.ProductCode, .ISOCurrencyCode = "EUR", .SellingPrice = 3D},
                          New ProductPrice With {.ProductCode = a.ProductCode, .ISOCurrencyCode = "GBP", .SellingPrice = 2.5D, .MinimumCharge = 1D}}
            For Each price In prices
                price.AddUpdate(Nothing, Nothing, "SYSTEM", "GBP")
            Next
            For Each level In {(1, 5D), (2, 4D)}
                Dim s As New ProductStockLevel With {.BranchID = level.Item1, .ProductCode = a.ProductCode, .Location = "Shelf", .StockLevel = level.Item2}
                s.AddUpdate("SYSTEM")
            Next
            Const Link As String = "INSERT INTO tblProductLink (Type, Status, Sequence, ProductCategoryID, ProductSubCategoryID, ProductCode, LinkedProductCode, DefaultQuantity)" &
                " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, 2); SELECT LAST_INSERT_ID()"
            Dim toA = CInt(Sql(Link, "C", "Active", 2, cat, Nothing, Nothing, a.ProductCode))
            Sql(Link, "P", "Active", 1, Nothing, Nothing, main.ProductCode, b.ProductCode)
            Sql(Link, "S", "Inactive", 3, cat, "SUB", Nothing, c.ProductCode)
            Sql(Link, "S", "Active", 1, cat, "OTHER", Nothing, c.ProductCode)
            Try
                Dim active = CommonFormsubs.ReadLinkedProductDetails(1, cat, "SUB", main.ProductCode, True).Tables(0).Rows.Cast(Of DataRow)
                Assert.Equal({(b.ProductCode, 0D, 5D, 0D, "GBP"), (a.ProductCode, 2.5D, 20D, 5D, "GBP")},
                             active.Select(Function(r) (CStr(r("ProductCode")), CDec(r("SellingPrice")), CDec(r("VATRate")), CDec(r("StockLevel")), CStr(r("ISOCurrencyCode")))).ToArray)
                Assert.Equal((1D, 2D, 1), (CDec(active(1)("MinimumCharge")), CDec(active(1)("DefaultQuantity")), CInt(active(1)("StockBranchID"))))
                Assert.Equal(3, CommonFormsubs.ReadLinkedProductDetails(1, cat, "SUB", main.ProductCode, False).Tables(0).Rows.Count)

                Dim links As New ProductLinks With {.ProductCategoryID = cat, .ProductSubCategoryID = "SUB", .ProductCode = main.ProductCode}
                links.Read(True)
                Assert.Equal((toA, "C"c, "Active", 2, cat, a.ProductCode), (links.ID, links.Type, links.Status, links.Sequence, links.ProductCategoryID, links.LinkedProductCode))
            Finally
                For Each p In {main, a, b, c}
                    p.Delete()
                Next
            End Try
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM tblProductLink WHERE ProductCategoryID = @p0", cat)))
        End Sub

        <Fact>
        Public Sub StockMovement_IsAudited_AndAProcessedRequestRecordsWhoAndWhen()
            Dim code = Key("M")
            Dim audit As New ProductAudit With {.ProductCode = code, .BranchID = 2, .MovementType = "Adjust", .StockLevelAdjustment = -2D, .Comments = "Breakage",
                .Quantity = 2D, .ValueNET = 10D, .ValueVAT = 2D, .ValueGross = 12D, .UnitPrice = 5D, .VATRate = 20D, .JobID = 0, .ExpenseID = 0}
            audit.AddUpdate("ANNA", True)
            audit.OldStockLevel = 9D : audit.NewStockLevel = 7D : audit.Location = "Store"
            audit.AddUpdate("ANNA", False)
            Dim request = CInt(Sql("INSERT INTO tblProductRequest (ClientID, ProductCode, Quantity, Status, RequestedDate) VALUES ('C1', @p0, 3, 'R', NOW()); SELECT LAST_INSERT_ID()", code))
            Try
                Assert.Equal({"Adjust/2/-2.0000/12.0000/ANNA/1", "Adjust/2/-2.0000/9.0000/7.0000/Store/12.0000/ANNA/0"},
                    {CStr(Sql("SELECT CONCAT_WS('/', MovementType, BranchID, StockLevelAdjustment, OldStockLevel, NewStockLevel, Location, JobID, ValueGross, UserID, ReturnNotReStocked) FROM tblProductAudit WHERE ProductCode = @p0 ORDER BY ID LIMIT 1", code)),
                     CStr(Sql("SELECT CONCAT_WS('/', MovementType, BranchID, StockLevelAdjustment, OldStockLevel, NewStockLevel, Location, JobID, ValueGross, UserID, ReturnNotReStocked) FROM tblProductAudit WHERE ProductCode = @p0 ORDER BY ID DESC LIMIT 1", code))})
                Dim r As New ProductRequest With {.ID = request, .Status = "P"c, .ProcessedComments = "Ordered"}
                r.Update("BOB")
                Assert.Equal("P/Ordered/BOB/1", Sql("SELECT CONCAT_WS('/', Status, ProcessedComments, ProcessedBy, ProcessedDate >= NOW() - INTERVAL 1 MINUTE) FROM tblProductRequest WHERE ID = @p0", request))
                Dim missing As New ProductRequest With {.ID = -request, .Status = "P"c}
                Assert.Contains("Product request not found", Assert.Throws(Of SqlException)(Sub() missing.Update("BOB")).Message)
            Finally
                Sql("DELETE FROM tblProductAudit WHERE ProductCode = @p0", code)
                Sql("DELETE FROM tblProductRequest WHERE ID = @p0", request)
            End Try
        End Sub

    End Class

End Namespace
