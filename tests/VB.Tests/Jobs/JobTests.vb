''' <summary>I3: jobs, quotations, contracts and sales invoicing through InsightCommon's Job and CommonFormsubs, against the database.</summary>
Public Class JobTests

    Private Shared ReadOnly Rnd As New Random()

    Public Sub New()
        gConn = BatchRun.Conn & ";MultipleActiveResultSets=true"
        gUser.ID = "SYSTEM"
    End Sub

    Friend Shared Function NewClient() As String
        Return "J" & Rnd.Next(10000000, 99999999).ToString
    End Function

    ''' <summary>A job of the type with one section holding one line of 2 x 50.00 + 20% VAT.</summary>
    Friend Shared Function NewJob(pType As Char, pClient As String) As Job
        Dim line As New JobDetail With {.Status = "A", .InvoiceRef = "Line 1", .Quantity = 2, .UnitPrice = 50D, .ValueNet = 100D, .VATRate = 20D,
            .ValueVAT = 20D, .ValueGross = 120D, .PrintLine = True, .FilesOut = New List(Of JobFiles) From {New JobFiles With {.FileName = "out.txt", .FullFilePath = "/tmp/out.txt"}}}
        Return New Job With {.BranchID = 1, .TypeOfJob = pType, .Ref = "Test " & pType, .OrgId = pClient, .ISOCurrencyCode = "GBP", .BaseISOCurrencyCode = "GBP",
            .VATRate = 20D, .FilesIn = New List(Of JobFiles) From {New JobFiles With {.FileName = "in.txt", .FullFilePath = "/tmp/in.txt"}},
            .JobSections = New List(Of JobSection) From {New JobSection With {.Narrative = "Section 1", .JobDetails = New List(Of JobDetail) From {line}}}}
    End Function

    Friend Shared Sub Remove(pID As Integer)
        Dim job As New Job With {.Id = pID}
        If pID > 0 Then job.Delete("SYSTEM", False, True, True)
    End Sub

    <Fact>
    Public Sub I3_Job_AddReadPayAndDelete()
        Dim client = NewClient()
        Dim id = NewJob("P"c, client).Add("SYSTEM", Nothing, "Single", False)
        Try
            Dim job As New Job With {.Id = id}
            job.Read("SYSTEM", Nothing)
            Assert.Equal(("Test P", client, "Active", 1), (job.Ref, job.OrgId, job.Status, job.BranchID))
            Assert.Equal("in.txt", job.FilesIn.Single.FileName)
            Dim line = job.JobSections.Single.JobDetails.Single
            Assert.Equal((120D, 2D, "out.txt"), (line.ValueGross, line.Quantity, line.FilesOut.Single.FileName))

            job.JobPayments = New List(Of JobPayment) From {New JobPayment With {.PaymentDate = Today, .ValueNet = 50D, .ValueVAT = 10D, .ValueGross = 60D, .PaymentMethod = "C"c, .PaymentStatus = "P"c}}
            job.Update("SYSTEM", Nothing, True, False)
            Assert.True(job.JobPayments.Single.ID > 0)
            Dim listed = CommonFormsubs.GetJobsByClient(client, False).Single
            Assert.Equal((id, 120D, 60D, 60D), (listed.ID, listed.GrossValue, listed.PaymentValue, listed.OSAmount))
            Dim deleted = job.JobSections.Single.JobDetails.Single
            deleted.RecDeleted = True
            job.Update("SYSTEM", Nothing, True, False)
            Assert.Equal(0L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM tblJobFiles WHERE JobDetailID = @p0", deleted.ID)))

            job.DeletedReason = "Raised in error"
            job.Delete("SYSTEM", False, False, False)
            Assert.Empty(CommonFormsubs.GetJobsByClient(client, False))
            Assert.True(CommonFormsubs.GetJobsByClient(client, True).Single.Deleted)
        Finally
            Remove(id)
        End Try
        Assert.Equal(0L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM tblJobSection WHERE JobHeaderID = @p0", id)))
    End Sub

    <Fact>
    Public Sub I3_InvoiceNumbers_NeverGoBackAndCreditNotesCanBePeeked()
        Dim id = NewJob("P"c, NewClient()).Add("SYSTEM", Nothing, "Single", False)
        Try
            Dim number = CommonFormsubs.GetNextInvoiceNumber()
            CommonFormsubs.UpdateJobwithInvoiceNumber(id, number + 5, Today)
            Assert.Equal(number + 6, CommonFormsubs.GetNextInvoiceNumber())
            Dim job As New Job With {.Id = id}
            job.Read("SYSTEM", Nothing)
            Assert.Equal((number + 5, Today), (job.InvoiceDetails.Number, job.InvoiceDetails.Date))
        Finally
            Remove(id)
        End Try
        Dim peek = CommonFormsubs.GetNextCreditNoteNumber("R"c)
        Assert.Equal(peek, CommonFormsubs.GetNextCreditNoteNumber("R"c))
        Assert.Equal(peek, CommonFormsubs.GetNextCreditNoteNumber("U"c))
        Assert.Equal(peek + 1, CommonFormsubs.GetNextCreditNoteNumber("R"c))
    End Sub

    <Fact>
    Public Sub I3_MultiInvoice_PutsAClientsJobsOnOneInvoice()
        Dim client = NewClient()
        Dim ids = {NewJob("P"c, client).Add("SYSTEM", Nothing, "Single", False), NewJob("P"c, client).Add("SYSTEM", Nothing, "Single", False)}
        Try
            Dim before = CommonFormsubs.GetNextInvoiceNumber()
            Assert.True(CommonFormsubs.CreateMultiInvoiceTables(1, Today, String.Join(",", ids), "I"c, "SYSTEM", True))
            Dim listed = CommonFormsubs.GetJobsByClient(client, False)
            Assert.Equal(2, listed.Count)
            Assert.All(listed, Sub(j) Assert.Equal((before + 1, Today), (j.InvoiceNumber, j.InvoiceDate)))
        Finally
            Remove(ids(0)) : Remove(ids(1))
        End Try
    End Sub

    <Fact>
    Public Sub I3_Contract_RaisesOneActiveInvoiceCopyingItsLines()
        Dim client = NewClient()
        Dim contract = NewJob("X"c, client)
        contract.NextBillingDate = New Date(2031, 3, 1)
        Dim contractID = contract.Add("SYSTEM", Nothing, "Single", False)
        Dim invoiceID As Integer
        Try
            Dim sale As New Job With {.BranchID = 1, .OrgId = client, .LinkedJobID = contractID}
            CommonFormsubs.CreateNewActiveInvoice(sale, Nothing, 30)
            invoiceID = CommonFormsubs.GetActiveInvoiceJobNumber(1, client, Nothing, contractID, 0)
            Assert.NotEqual(0, invoiceID)
            CommonFormsubs.CreateNewActiveInvoice(sale, Nothing, 30)
            Assert.Equal(invoiceID, CommonFormsubs.GetActiveInvoiceJobNumber(1, client, Nothing, contractID, 0))

            Dim invoice As New Job With {.Id = invoiceID}
            invoice.Read("SYSTEM", Nothing)
            Assert.Equal((gDefaultJobType, contractID, 30), (invoice.TypeOfJob, invoice.LinkedJobID, invoice.PaymentTerms))
            Dim line = invoice.JobSections.Single.JobDetails.Single
            Assert.Equal((120D, New Date(2031, 3, 1)), (line.ValueGross, line.InvoiceDate))
            Assert.Equal(New Integer() {contractID}, CommonFormsubs.GetContractsByClient(1, client).Select(Function(c) c.ID).ToArray)

            CommonFormsubs.UpdateJobwithInvoiceNumber(invoiceID, CommonFormsubs.GetNextInvoiceNumber(), Today)
            Assert.Equal(0, CommonFormsubs.GetActiveInvoiceJobNumber(1, client, Nothing, contractID, 0))
        Finally
            Remove(invoiceID)
            Remove(contractID)
        End Try
    End Sub

    <Fact>
    Public Sub I3_SpecHeaders_KeepTheirLinesUntilDeleted()
        Dim id = NewJob("Q"c, NewClient()).Add("SYSTEM", Nothing, "Single", False)
        Try
            Dim sectionID = CommonFormsubs.ReadJobSections(Nothing, id, "Q"c).Single.ID
            Dim header As New JobSectionSpecHeader With {.JobSectionID = sectionID, .Narrative = "Kitchen", .Notes = "Weekly clean"}
            header.AddUpdate(Nothing, Nothing, "SYSTEM")
            Dim lines As New List(Of JobSectionSpecDetail) From {
                New JobSectionSpecDetail With {.SpecHeaderID = header.ID, .Group = "Floors", .Frequency = "W", .Details = "Mop", .UpdateType = "Add"},
                New JobSectionSpecDetail With {.SpecHeaderID = header.ID, .Group = "Floors", .Frequency = "D", .Details = "Sweep", .UpdateType = "Add"}}
            CommonFormsubs.UpdateJobSectionSpecDetails("SYSTEM", Nothing, Nothing, header.ID, lines)
            lines(0).UpdateType = "Delete"
            lines(1).Details = "Sweep and mop"
            lines(1).UpdateType = "Update"
            CommonFormsubs.UpdateJobSectionSpecDetails("SYSTEM", Nothing, Nothing, header.ID, lines)

            Assert.Equal("Kitchen", CommonFormsubs.ReadJobSectionSpecHeaders(Nothing, sectionID).Single.Narrative)
            Dim stored = CommonFormsubs.ReadJobSectionSpecDetail(Nothing, header.ID).Single
            Assert.Equal((lines(1).ID, "Floors", "D", "Sweep and mop"), (stored.ID, stored.Group, stored.Frequency, stored.Details))
            header.Delete(Nothing, Nothing)
            Assert.Empty(CommonFormsubs.ReadJobSectionSpecHeaders(Nothing, sectionID))
            Assert.Empty(CommonFormsubs.ReadJobSectionSpecDetail(Nothing, header.ID))
        Finally
            Remove(id)
        End Try
    End Sub

    <Fact>
    Public Sub I3_StockLines_AllocateWhatIsHeldAndReturnToStock()
        Dim product = NewClient()
        Sql("INSERT INTO tblProductStockLevel (BranchID, ProductCode, LocationPriority, Location, StockLevel) VALUES (1, @p0, 0, 'Shelf', 2), (1, @p0, 1, 'Store', 1)", product)
        Dim job As New Job With {.Id = 1, .TypeOfJob = "P"c, .OrgId = "C1", .ISOCurrencyCode = "GBP"}
        Try
            Assert.Equal(-3D, CommonFormsubs.UpdateStockLevelsonGridViewsandDB(product, -5D, True, 1, job, Nothing, Nothing, Nothing, "Sold", False, 50D, 10D, 60D, 10D, 20D))
            Assert.Equal(0D, Convert.ToDecimal(Sql("SELECT SUM(StockLevel) FROM tblProductStockLevel WHERE ProductCode = @p0", product)))
            Assert.Equal(2D, CommonFormsubs.UpdateStockLevelsonGridViewsandDB(product, 2D, True, 1, job, Nothing, Nothing, Nothing, "Voided", False, 20D, 4D, 24D, 10D, 20D))
            Assert.Equal(2D, Convert.ToDecimal(Sql("SELECT StockLevel FROM tblProductStockLevel WHERE ProductCode = @p0 AND Location = 'Shelf'", product)))
            Assert.Equal("Sale -3.0000 Void 2.0000", Sql("SELECT GROUP_CONCAT(MovementType, ' ', StockLevelAdjustment ORDER BY ID SEPARATOR ' ') FROM tblProductAudit WHERE ProductCode = @p0", product))
        Finally
            Sql("DELETE FROM tblProductStockLevel WHERE ProductCode = @p0", product)
            Sql("DELETE FROM tblProductAudit WHERE ProductCode = @p0", product)
        End Try
    End Sub

    <Fact>
    Public Sub I3_ForeignCurrencyPayment_IsConvertedToTheBaseCurrency()
        Dim job = NewJob("P"c, NewClient())
        job.ISOCurrencyCode = "EUR"
        Dim id = job.Add("SYSTEM", Nothing, "Single", False)
        Dim rateDay = Today.AddYears(-30)
        Sql("INSERT INTO tblExchangeRate (BaseISOCurrencyCode, ISOCurrencyCode, EffectiveDate, Rate) VALUES ('GBP', 'EUR', @p0, 1.2)", rateDay)
        Try
            job.JobPayments = New List(Of JobPayment) From {New JobPayment With {.PaymentDate = rateDay.AddDays(3), .ValueNet = 96D, .ValueVAT = 24D, .ValueGross = 120D}}
            job.Update("SYSTEM", Nothing, False, False)
            Dim paid = CommonFormsubs.ReadJobPayments(Nothing, id).Single
            Assert.Equal(("EUR", 120D, "GBP"), (paid.ISOCurrencyCode, paid.ValueGross, paid.BaseISOCurrencyCode))
            Assert.Equal((80D, 20D, 100D), (paid.BaseValueNet, paid.BaseValueVAT, paid.BaseValueGross))
        Finally
            Sql("DELETE FROM tblExchangeRate WHERE ISOCurrencyCode = 'EUR' AND EffectiveDate = @p0", rateDay)
            Remove(id)
        End Try
    End Sub

End Class
