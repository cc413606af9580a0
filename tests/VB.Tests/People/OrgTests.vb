Namespace People

    ''' <summary>I2: organisations and contacts through InsightCommon's Org, BasicOrg/PersonDetails, OrgLastEntry, DynamicEntities, EntityImage and CustomerService.</summary>
    Public Class OrgTests

        Private Shared ReadOnly Rnd As New Random()

        Public Sub New()
            gConn = BatchRun.Conn & ";MultipleActiveResultSets=true"
            gUser.ID = "SYSTEM"
            gOrganisations = New List(Of BasicOrgDetails)
            gDefault_ISOCurrencyCode = "GBP"
        End Sub

        ''' <summary>A person row, as staff maintenance keeps them.</summary>
        Friend Shared Function NewPerson(pSurname As String, pForename As String, Optional pPostcode As String = Nothing, Optional pType As String = "Contact",
                                         Optional pStatus As String = "Active", Optional pID2 As String = Nothing, Optional pBranchID As Integer = 1) As String
            Dim id = Key("P")
            Sql("INSERT INTO tblThirdParty (ID, TypeOfPerson, Surname, Forename, Postcode, Status, ID2, BranchID, WorkPhone) VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, '0113 2')",
                id, pType, pSurname, pForename, pPostcode, pStatus, pID2, pBranchID)
            Return id
        End Function

        Friend Shared Sub RemovePeople(ParamArray pIDs() As String)
            For Each id In pIDs
                Sql("DELETE FROM tblThirdParty WHERE ID = @p0", id)
            Next
        End Sub

        <Fact>
        Public Sub I2_Org_AddReadUpdateAndDelete()
            Dim contact = NewPerson("Contact", "Carol")
            Dim org As New InsightCommon.Org With {.Entity = "Client", .Name = "People " & contact, .AddressLine1 = "1 Mill Road", .Postcode = "LS1 1AA", .Status = "Active",
                .VATRegistered = True, .PaymentTerms = 30, .TemplateType = "A"c, .DiscountGroup = "B"c, .SMSOptIn = True, .ContactIDs = New List(Of String) From {contact}}
            org.Add("SYSTEM", Nothing)
            Try
                Assert.Matches("^[0-9]+$", org.ID)
                Dim read As New InsightCommon.Org With {.ID = org.ID}
                read.Read(Nothing, 0)
                Assert.Equal(("Client", org.Name, True, 30, "A"c, True, False), (read.Entity, read.Name, read.VATRegistered, read.PaymentTerms, read.TemplateType, read.SMSOptIn, read.TelOptIn))
                Assert.Equal({contact}, read.ContactIDs)

                read.Phone = "0113 1"
                read.SMSOptIn = False
                read.Update("SYSTEM", Nothing)
                Assert.Equal("0113 1", gOrganisations.Single(Function(o) o.ID = org.ID).Phone)
                read.AppendOrgNotes("Called")
                read.AppendOrgNotes("Wrote")

                Dim basic As New BasicOrgDetails With {.ID = org.ID}
                basic.GetDetails(Nothing, True)
                Assert.Equal(("Client", "0113 1", "B", "Carol"), (basic.Entity, basic.Phone, basic.DiscountGroup, basic.ContactDetails.Single.Forename))
                read.Read(Nothing, 0)
                Assert.Equal(("Called" & vbCrLf & "Wrote", False), (read.Notes, read.SMSOptIn))

                org.DeleteOrgContact(org.ID, contact)
                read.Read(Nothing, 0)
                Assert.Empty(read.ContactIDs)
            Finally
                org.ContactIDs = Nothing
                Assert.Equal(1, org.Delete("SYSTEM"))
                RemovePeople(contact)
            End Try
            Assert.DoesNotContain(gOrganisations, Function(o) o.ID = org.ID)
            Assert.Equal(0L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM tblOrganisation WHERE ID = @p0", org.ID)))
        End Sub

        <Fact>
        Public Sub OrgLastEntry_KeepsOneRowPerOrgAndType()
            Dim id = Key("L")
            Try
                Dim entry As New OrgLastEntry With {.OrgType = "C"c, .ID = id, .LastVATRate = 20D, .LastNonVat = True, .LastType = "Sale", .LastISOCurrencyCode = "EUR", .LastPropertyID = 7}
                Assert.Equal(1, entry.Update())
                entry.LastVATRate = 5D
                entry.LastPropertyID = 0
                Assert.Equal(1, entry.Update())
                Dim client As New OrgLastEntry With {.OrgType = "C"c, .ID = id}
                client.GetDetails()
                Assert.Equal((5D, True, False, "Sale", "EUR", 0), (client.LastVATRate, client.LastNonVat, client.LastECSupply, client.LastType, client.LastISOCurrencyCode, client.LastPropertyID))
                Dim supplier As New OrgLastEntry With {.OrgType = "S"c, .ID = id, .LastType = "Old"}
                supplier.GetDetails()
                Assert.Equal(("GBP", Nothing), (supplier.LastISOCurrencyCode, supplier.LastType))
            Finally
                Sql("DELETE FROM tblOrgLastEntry WHERE OrgID = @p0", id)
            End Try
        End Sub

        <Fact>
        Public Sub People_SearchByNamePostcodeTypeAndStatus()
            Dim surname = Key("Zb")
            Dim id2 = Key("NHS")
            Dim ann = NewPerson(surname, "Ann", "AB1 2CD", "Staff", "Active", id2)
            Dim bob = NewPerson(surname, "Bob", "AB9 9ZZ", "Client", "Left")
            Try
                Dim byPostcode = CommonFormsubs.GetExistingPeople(gConn, surname.Substring(0, 5), Nothing, Nothing, "ab12", "", "All")
                Assert.Equal({ann}, byPostcode.Select(Function(p) p.ID).ToArray)
                Assert.Equal({ann}, CommonFormsubs.GetExistingPeople(gConn, surname, Nothing, Nothing, Nothing, "", "Active").Select(Function(p) p.ID).ToArray)
                Dim clients = CommonFormsubs.GetExistingPeople(gConn, surname, "B", Nothing, Nothing, "Client", "All")
                Assert.Equal((bob, "Client", "GBP", " "c), (clients.Single.ID, clients(0).Entity, clients(0).ISOCurrencyCode, clients(0).TemplateType))
                Assert.Equal("Bob", CommonFormsubs.GetPersonDetails(bob).Forename)
                Dim byID2 As New BasicPersonDetails With {.ID2 = id2}
                Assert.True(byID2.GetDetails())
                Assert.Equal((ann, "Ann"), (byID2.ID, byID2.Forename))
                Assert.False(New BasicPersonDetails With {.ID = Key("X")}.GetDetails())
            Finally
                RemovePeople(ann, bob)
            End Try
        End Sub

        <Fact>
        Public Sub DynamicEntity_OrgInstanceKeepsItsFieldValues()
            Dim name = Key("Ins")
            Sql("INSERT INTO tblDynamicEntity (EntityType, EntityName, EntityLabel, Type, LetterFolder) VALUES ('O', @p0, 'Insurer', 'P', 'Insurers')", name)
            Dim entityId = CInt(Sql("SELECT ID FROM tblDynamicEntity WHERE EntityName = @p0", name))
            Sql("INSERT INTO tblDynamicField (EntityID, FieldType, FieldName, FieldLabel, FieldMaxLength, FieldMandatory) VALUES (@p0, 'T', 'PolicyNo', 'Policy', 20, 1)", entityId)
            Dim fk = Rnd.Next(100000, 999999)
            Try
                Dim entities As New DynamicEntities
                entities.Read("P", Nothing, fk)
                Dim entity = entities.DynamicEntityList.Single(Function(x) x.ID = entityId)
                Assert.Equal((0, "Insurers"), (entity.DynamicOrgID, entity.LetterFolder))
                entity.OrgID = "ORG1" : entity.FKID = fk : entity.Ref = "R1"
                entity.UpdateFixedData(0, 0)
                Assert.True(entity.DynamicOrgID > 0)
                For Each value In {"POL-1", "POL-2"}
                    Dim fields = entities.ReadEntityFields("P", Nothing, entityId, Nothing, fk, "ORG1", Nothing)
                    Dim field = fields.Single
                    Assert.True(field.FieldMandatory)
                    field.FieldValue = value : field.FieldUpdated = True
                    entity.DynamicFieldList = New List(Of DynamicField) From {field}
                    entity.UpdateDynamicData(entityId, entity.DynamicOrgID, 0, fk)
                Next
                entities.Read("P", Nothing, fk)
                Dim stored = entities.DynamicEntityList.Single(Function(x) x.ID = entityId)
                Assert.Equal((entity.DynamicOrgID, "ORG1", "R1"), (stored.DynamicOrgID, stored.OrgID, stored.Ref))
                Dim saved = entities.ReadEntityFields("P", Nothing, 0, name, fk, "ORG1", Nothing).Single
                Assert.Equal("POL-2", saved.FieldValue)
                Assert.Equal(1L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM tblDynamicData WHERE EntityID = @p0", entityId)))
                stored.Delete()
                Assert.Equal(0, entities.ReadEntityFields("P", Nothing, entityId, Nothing, fk, "ORG1", Nothing).Single.FieldValueID)
            Finally
                Sql("DELETE FROM tblDynamicData WHERE EntityID = @p0", entityId)
                Sql("DELETE FROM tblDynamicOrg WHERE EntityID = @p0", entityId)
                Sql("DELETE FROM tblDynamicField WHERE EntityID = @p0", entityId)
                Sql("DELETE FROM tblDynamicEntity WHERE ID = @p0", entityId)
            End Try
        End Sub

        <Fact>
        Public Sub EntityImages_AreAddedUpdatedListedInSequenceAndDeleted()
            Dim entityId = Rnd.Next(100000, 999999)
            Dim second As New EntityImage With {.EntityID = entityId, .Type = "C", .Title = "Back", .Filename = "b.jpg", .Sequence = 2, .DateAdded = Today}
            Dim first As New EntityImage With {.EntityID = entityId, .Type = "C", .Title = "Front", .Filename = "a.jpg", .Sequence = 1, .DateAdded = Today}
            second.AddUpdate("SYSTEM", Nothing)
            first.AddUpdate("SYSTEM", Nothing)
            Try
                first.Description = "Shop front"
                first.AddUpdate("SYSTEM", Nothing)
                Dim group As New EntityImageGroup
                group.GetImages("C", entityId)
                Assert.Equal({"Front", "Back"}, group.Images.Select(Function(i) i.Title).ToArray)
                Assert.Equal((first.ID, "Shop front"), (group.Images(0).ID, group.Images(0).Description))
            Finally
                first.Delete()
                second.Delete()
            End Try
            Assert.Empty(CommonFormsubs.GetEntityImages("C", entityId))
        End Sub

        <Fact>
        Public Sub CustomerService_CaseKeepsItsLinkedThirdParties()
            Dim ann = NewPerson(Key("Cs"), "Ann")
            Dim bob = NewPerson(Key("Cs"), "Bob")
            Dim raised As New CustomerService With {.Type = "Complaint", .SubType = "Late", .BranchID = 1, .Priority = 2, .Status = "Open", .OpenDate = Today,
                .OrgID = "ORG1", .RaisedBy = "SYSTEM", .Subject = "Late visit", .Details = "Cleaner arrived at noon",
                .LinkedThirdParties = New List(Of ThirdParty) From {New ThirdParty With {.ID = ann}, New ThirdParty With {.ID = bob}}}
            raised.AddUpdate("SYSTEM", Nothing)
            Try
                Dim read As New CustomerService With {.ID = raised.ID}
                read.Read(Nothing, Nothing)
                Assert.Equal(("Complaint", 2, "Open", Today, 1, "SYSTEM", Nothing), (read.Type, read.Priority, read.Status, read.OpenDate, read.BranchID, read.LastUpdatedUser, read.OrgContactID))
                Assert.Equal({"Ann", "Bob"}, read.LinkedThirdParties.Select(Function(t) t.Forename).OrderBy(Function(n) n).ToArray)
                read.Status = "Closed"
                read.CloseDate = Today
                read.LinkedThirdParties = read.LinkedThirdParties.Where(Function(t) t.ID = bob).ToList
                read.AddUpdate("SYSTEM", Nothing)
                Assert.Equal(raised.ID, read.ID)
                read.Read(Nothing, Nothing)
                Assert.Equal(("Closed", Today, bob), (read.Status, read.CloseDate, read.LinkedThirdParties.Single.ID))
            Finally
                Assert.True(raised.Delete())
                RemovePeople(ann, bob)
            End Try
            Assert.Equal(0L, Convert.ToInt64(Sql("SELECT COUNT(*) FROM tblCustomerServiceThirdParty WHERE CustomerServiceID = @p0", raised.ID)))
        End Sub

    End Class

End Namespace
