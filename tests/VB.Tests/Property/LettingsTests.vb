Namespace PropertyArea

    ''' <summary>I15: properties, rooms, images, inventory, key dates, tenancies and letting terms through InsightCommon.</summary>
    Public Class LettingsTests

        Public Sub New()
            Connect()
        End Sub

        <Fact>
        Public Sub I15_PropertyWithRoomsTermsAndTenancy_RoundTrips()
            Dim tenant = NewTenant("Tenant Ann")
            Dim saved = NewProperty("Lettings " & tenant)
            Try
                saved.Latitude = 53.800755D : saved.Longtitude = -1.549077D : saved.Garages = 2 : saved.HouseAlarm = True
                saved.CurrentValue = 250000.5D : saved.LeaseEnd = New Date(2031, 5, 1) : saved.LandlordID = tenant
                saved.AddUpdate("SYSTEM", Nothing)
                saved.AppendPropertyNotes("Boiler serviced")
                saved.AppendPropertyNotes("Keys with agent")
                Dim room As New PropertyRoom With {.PropertyID = saved.ID, .Title = "Kitchen", .Length = 4.25D, .Width = 3.1D, .Habitable = True}
                room.AddUpdate("SYSTEM", Nothing)
                Dim image As New PropertyImage With {.PropertyID = saved.ID, .RoomID = room.ID, .Type = "R", .Title = "Kitchen", .Filename = "k.jpg", .DateAdded = Today}
                image.AddUpdate("SYSTEM", Nothing)
                Dim item As New PropertyInventory With {.PropertyID = saved.ID, .RoomID = room.ID, .EquipmentID = "FRIDGE1"}
                item.AddUpdate("SYSTEM", Nothing)
                Dim terms As New TenancyRequirements With {.PropertyID = saved.ID, .FurnishedStatus = "Furnished", .Rent = 725D, .Deposit = 800D,
                    .PetsAllowed = True, .AvailableFrom = New Date(2030, 1, 1)}
                terms.AddUpdate("SYSTEM")
                Dim tenancy = NewTenancy(saved.ID, pEnd:=New Date(2031, 1, 31), pRent:=725D)
                tenancy.AddUpdateTenancyTenants("SYSTEM", tenant)

                Dim read As New _Property With {.ID = saved.ID}
                read.GetDetails(Nothing)
                Assert.Equal(("Active", "Lettings " & tenant, 53.800755D, -1.549077D, 2, True), (read.Status, read.NickName, read.Latitude, read.Longtitude, read.Garages, read.HouseAlarm))
                Assert.Equal((250000.5D, New Date(2031, 5, 1), tenant, "A"c), (read.CurrentValue, read.LeaseEnd, read.LandlordID, read.TemplateType))
                Assert.Equal("Boiler serviced" & vbCrLf & "Keys with agent", read.GetPropertyNotes())
                read.GetPropertyRoomList()
                Assert.Equal({(room.ID, 1, "Kitchen")}, read.Rooms.Select(Function(r) (r.ID, r.Sequence, r.Title)).ToArray)
                Dim readRoom As New PropertyRoom With {.ID = room.ID}
                readRoom.GetDetails(Nothing)
                Assert.Equal((saved.ID, 4.25D, 3.1D, True, False), (readRoom.PropertyID, readRoom.Length, readRoom.Width, readRoom.Habitable, readRoom.Communal))
                read.GetImages() : read.GetInventoryList()
                Assert.Equal({(image.ID, room.ID, "k.jpg")}, read.Images.Select(Function(i) (i.ID, i.RoomID, i.Filename)).ToArray)
                Assert.Equal({(item.ID, room.ID, "FRIDGE1")}, read.InventoryList.Select(Function(i) (i.ID, i.RoomID, i.EquipmentID)).ToArray)
                Dim readTerms As New TenancyRequirements With {.PropertyID = saved.ID}
                readTerms.GetDetails()
                Assert.Equal(("Furnished", 725D, 800D, True, New Date(2030, 1, 1)), (readTerms.FurnishedStatus, readTerms.Rent, readTerms.Deposit, readTerms.PetsAllowed, readTerms.AvailableFrom))
                readTerms.AvailableFrom = Nothing
                readTerms.AddUpdate("SYSTEM")
                readTerms.GetDetails()
                Assert.Equal((725D, Date.MinValue), (readTerms.Rent, readTerms.AvailableFrom))
                read.GetPropertyTenancies()
                Assert.Equal({(tenancy.ID, "Active", "Tenant Ann", New Date(2031, 1, 31))}, read.Tenancies.Select(Function(t) (t.ID, t.Status, t.TenantNames, t.EndDate)).ToArray)
                Dim readTenancy As New TenancyDetails With {.ID = tenancy.ID}
                readTenancy.GetDetails(Nothing)
                Assert.Equal((saved.ID, "AST", 725D, New Date(2031, 1, 31)), (readTenancy.PropertyID, readTenancy.TenancyType, readTenancy.Rent, readTenancy.EndDate))
                readTenancy.GetTenancyTenants()
                Assert.Equal({(tenant, "Tenant Ann")}, readTenancy.Tenants.Select(Function(o) (o.ID, o.Name)).ToArray)
            Finally
                Remove({saved.ID}, tenant)
            End Try
            Assert.Equal(0L, Sql("SELECT (SELECT COUNT(*) FROM tblPropertyRoom WHERE PropertyID = @p0) + (SELECT COUNT(*) FROM tblTenancyDetails WHERE PropertyID = @p0)" &
                                 " + (SELECT COUNT(*) FROM tblPropertyImage WHERE PropertyID = @p0) + (SELECT COUNT(*) FROM tblTenancyRequirements WHERE PropertyID = @p0)", saved.ID))
        End Sub

        <Fact>
        Public Sub TryLock_SecondUserIsRefusedWithTheHolder_AndAMissingPropertyGivesMinusOne()
            Dim p = NewProperty("Lock " & Key(""))
            Try
                Assert.Equal(1, p.TryLock("ANNA"))
                Dim other As New _Property With {.ID = p.ID}
                Assert.Equal(-9, other.TryLock("BOB"))
                Assert.Equal("ANNA", other.LockUser)
                Assert.Equal(1, other.UnLock())
                Assert.Equal(1, other.TryLock("BOB"))
                other.UnLock()
            Finally
                Remove({p.ID})
            End Try
            Assert.Equal(-1, p.TryLock("ANNA"))
        End Sub

        <Fact>
        Public Sub Copy_TakesRoomsAndTerms_LandlordAndActiveTenanciesOnlyWhenAsked()
            Dim landlord = NewTenant("Landlord Lee"), tenant = NewTenant("Tenant Tom")
            Dim source = NewProperty("Copy " & landlord)
            source.LandlordID = landlord
            source.AddUpdate("SYSTEM", Nothing)
            Dim room As New PropertyRoom With {.PropertyID = source.ID, .Title = "Lounge"}
            room.AddUpdate("SYSTEM", Nothing)
            Dim terms As New TenancyRequirements With {.PropertyID = source.ID, .Rent = 600D, .AvailableFrom = Today}
            terms.AddUpdate("SYSTEM")
            NewTenancy(source.ID).AddUpdateTenancyTenants("SYSTEM", tenant)
            NewTenancy(source.ID, "Ended")
            Dim bare = 0, full = 0
            Try
                bare = source.Copy("SYSTEM", Nothing, False, False)
                full = source.Copy("SYSTEM", Nothing, True, True)
                Dim readBare As New _Property With {.ID = bare}, readFull As New _Property With {.ID = full}
                readBare.GetDetails(Nothing) : readFull.GetDetails(Nothing)
                Assert.Equal(("Copy " & landlord, "", landlord), (readBare.NickName, readBare.LandlordID, readFull.LandlordID))
                readBare.GetPropertyRoomList() : readBare.GetPropertyTenancies()
                Assert.Equal({"Lounge"}, readBare.Rooms.Select(Function(r) r.Title).ToArray)
                Assert.Empty(readBare.Tenancies)
                Assert.Equal(600D, CDec(Sql("SELECT Rent FROM tblTenancyRequirements WHERE PropertyID = @p0", bare)))
                readFull.GetPropertyTenancies()
                Assert.Equal({("Active", "Tenant Tom")}, readFull.Tenancies.Select(Function(t) (t.Status, t.TenantNames)).ToArray)
            Finally
                Remove({source.ID, bare, full}, landlord, tenant)
            End Try
        End Sub

        <Fact>
        Public Sub KeyDates_ListTheLeaseTenancyEndsAndEquipmentTestsDueWithinTheDays()
            Dim p = NewProperty("Keys " & Key(""))
            p.LeaseEnd = Today.AddDays(100)
            p.AddUpdate("SYSTEM", Nothing)
            Dim soon = NewTenancy(p.ID, pEnd:=Today.AddDays(20))
            NewTenancy(p.ID, "Ended", Today.AddDays(10))
            Dim boiler As New Equipment With {.ID = Key("EQ"), .Status = "Active", .BranchID = 1, .Make = "Acme", .Model = "Boiler", .DateTestDue = Today.AddDays(-2), .DepreciationType = "N"c}
            boiler.AddUpdate("SYSTEM", Nothing)
            Dim item As New PropertyInventory With {.PropertyID = p.ID, .EquipmentID = boiler.ID}
            item.AddUpdate("SYSTEM", Nothing)
            Try
                Dim rows = New PropertyKeyDate().GetPropertyKeyDates(p.ID, 90).Rows.Cast(Of DataRow)
                Assert.Equal({("Acme Boiler", "Test Due", item.ID, -2), ("Tenancy", "Tenancy End", soon.ID, 20)},
                             rows.Select(Function(r) (CStr(r("EntityName")), CStr(r("KeyDateDescription")), CInt(r("ID")), CInt(r("DueDays")))).ToArray)
                Assert.Equal(3, New PropertyKeyDate().GetPropertyKeyDates(p.ID, 101).Rows.Count)
            Finally
                Remove({p.ID})
                boiler.Delete()
            End Try
        End Sub

        <Fact>
        Public Sub CopyBaseRoomImagesToTenancy_CopiesEachRoomPhotoOnce()
            Dim p = NewProperty("Photos " & Key(""))
            Dim room As New PropertyRoom With {.PropertyID = p.ID, .Title = "Bedroom"}
            room.AddUpdate("SYSTEM", Nothing)
            For Each image In {New PropertyImage With {.PropertyID = p.ID, .RoomID = room.ID, .Filename = "bed.jpg", .DateAdded = Today},
                               New PropertyImage With {.PropertyID = p.ID, .Filename = "front.jpg", .DateAdded = Today}}
                image.AddUpdate("SYSTEM", Nothing)
            Next
            Dim tenancy = NewTenancy(p.ID)
            Try
                tenancy.CopyBaseRoomImagesToTenancy("SYSTEM", Nothing)
                tenancy.CopyBaseRoomImagesToTenancy("SYSTEM", Nothing)
                Assert.Equal("bed.jpg", Sql("SELECT GROUP_CONCAT(Filename) FROM tblPropertyImage WHERE TenancyID = @p0", tenancy.ID))
                tenancy.Delete()
                Assert.Equal(2L, Sql("SELECT COUNT(*) FROM tblPropertyImage WHERE PropertyID = @p0", p.ID))
            Finally
                Remove({p.ID})
            End Try
        End Sub

        <Fact>
        Public Sub TenancyList_ActiveOnlyKeepsActiveTenancies_AndTenanciesOffListsPropertiesToLet()
            Dim tenant = NewTenant("Tenant Val")
            Dim rented = NewProperty("Let " & tenant, pBranchID:=2), empty = NewProperty("Empty " & tenant, pBranchID:=2)
            Dim active = NewTenancy(rented.ID)
            active.AddUpdateTenancyTenants("SYSTEM", tenant)
            NewTenancy(rented.ID, "Ended")
            Try
                Dim ids = Function(t As DataTable, c As Integer) t.Rows.Cast(Of DataRow).Where(Function(r) {rented.ID, empty.ID}.Contains(CInt(r(8)))).Select(Function(r) r(c)).ToArray
                Assert.Equal({CObj(active.ID)}, ids(active.GetTenancyList(2, True, True), 0))
                Assert.Equal({CObj("Tenant Val")}, ids(active.GetTenancyList(2, True, True), 18))
                Assert.Equal(2, ids(active.GetTenancyList(2, False, True), 0).Length)
                Assert.Equal({CObj(empty.ID)}, ids(active.GetTenancyList(2, True, False), 8))
                Assert.Empty(ids(active.GetTenancyList(3, False, True), 0))
            Finally
                Remove({rented.ID, empty.ID}, tenant)
            End Try
        End Sub

    End Class

End Namespace
