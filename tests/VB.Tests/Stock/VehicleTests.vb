Imports System.IO

Namespace StockArea

    ''' <summary>I17: vehicles with their maintenance, equipment and the car make and model lists through InsightCommon.</summary>
    Public Class VehicleTests

        Public Sub New()
            Connect()
        End Sub

        <Fact>
        Public Sub I17_VehicleWithMaintenance_RoundTripsAndHasItsFolder()
            Dim reg = Key("VT", 5), folder = Path.Combine(Path.GetTempPath(), Key("veh"))
            Dim v As New Vehicle With {.Registration = reg, .Status = "Active", .BranchID = 2, .Type = "Van", .Make = "Ford", .Model = "Transit", .EngineSize = 1995,
                .YearofManufacture = 2019, .MOTExpireDate = New Date(2030, 3, 31), .AnnualVEDRate = 290.5D, .InsurancePolicyType = "F"c, .PurchasePrice = 18500D,
                .PurchaseDate = New Date(2019, 6, 1), .DepreciationType = "R"c, .DepreciationRate = 25D, .Notes = "Company van"}
            v.AddUpdate("SYSTEM", folder)
            Try
                Assert.True(Directory.Exists(Path.Combine(folder, "Vehicle " & reg)))
                Dim service As New VehicleMaintenance With {.Registration = reg, .MaintenanceDate = New Date(2024, 5, 2), .Description = "Service", .Mileage = 42000, .Location = "Main dealer"}
                service.AddUpdate("SYSTEM")
                Dim tyres As New VehicleMaintenance With {.Registration = reg, .MaintenanceDate = New Date(2025, 1, 9), .Description = "Tyres", .Mileage = 48000, .FileName = "tyres.pdf"}
                tyres.AddUpdate("SYSTEM")
                v.Status = "Sold" : v.SalePrice = 9000D : v.SaleDate = New Date(2025, 2, 1) : v.InsurancePolicyType = Nothing
                v.AddUpdate("SYSTEM", Nothing)

                Dim read As New Vehicle With {.Registration = reg}
                read.Read(Nothing)
                Assert.Equal(("Sold", 2, "Van", "Ford", "Transit", 1995, 2019), (read.Status, read.BranchID, read.Type, read.Make, read.Model, read.EngineSize, read.YearofManufacture))
                Assert.Equal((New Date(2030, 3, 31), 290.5D, Chr(0), 18500D, 9000D, New Date(2025, 2, 1), Date.MinValue), (read.MOTExpireDate, read.AnnualVEDRate, read.InsurancePolicyType, read.PurchasePrice, read.SalePrice, read.SaleDate, read.TaxExpireDate))
                Assert.Equal(("R"c, 25D, 0D), (read.DepreciationType, read.DepreciationRate, read.LeaseCostPCM))
                Assert.Equal(1, CInt(Sql("SELECT COUNT(*) FROM tblVehicle WHERE Registration = @p0 AND InsurancePolicyType IS NULL", reg)))
                Assert.Equal({("Tyres", 48000, "tyres.pdf"), ("Service", 42000, Nothing)}, read.VehicleMaintenanceRecord.Select(Function(m) (m.Description, m.Mileage, m.FileName)).ToArray)

                Dim one As New VehicleMaintenance With {.ID = read.VehicleMaintenanceRecord(1).ID}
                one.Read()
                Assert.Equal((reg, New Date(2024, 5, 2), "Main dealer", 0), (one.Registration, one.MaintenanceDate, one.Location, one.ExpenseID))
                one.Delete()
                read.Read(Nothing)
                Assert.Equal({"Tyres"}, read.VehicleMaintenanceRecord.Select(Function(m) m.Description).ToArray)
            Finally
                v.Delete()
                Directory.Delete(folder, True)
            End Try
            Assert.Equal(0, CInt(Sql("SELECT (SELECT COUNT(*) FROM tblVehicle WHERE Registration = @p0) + (SELECT COUNT(*) FROM tblVehicleMaintenance WHERE Registration = @p0)", reg)))
        End Sub

        <Fact>
        Public Sub I17_Equipment_RoundTripsAndUpdatesByID()
            Dim id = Key("EQ")
            Dim e As New Equipment With {.ID = id, .Status = "Active", .BranchID = 1, .EquipmentType = "Ladder", .Make = "Youngman", .Model = "Trade 300", .Quantity = 2,
                .Condition = "Good", .PurchasePrice = 240D, .PurchaseDate = New Date(2023, 4, 3), .SerialNumber = "YM-77", .DateTested = New Date(2025, 1, 10),
                .DateTestDue = New Date(2026, 1, 10), .DepreciationType = "S"c, .DepreciationRate = 20D}
            e.AddUpdate("SYSTEM", Nothing)
            Try
                e.Condition = "Worn" : e.CurrentValue = 150D : e.ValuationDate = New Date(2025, 4, 1)
                e.AddUpdate("SYSTEM", Nothing)
                Dim read As New Equipment With {.ID = id}
                read.Read(Nothing)
                Assert.Equal(("Active", 1, "Ladder", "Youngman", "Trade 300", 2, "Worn"), (read.Status, read.BranchID, read.EquipmentType, read.Make, read.Model, read.Quantity, read.Condition))
                Assert.Equal((240D, New Date(2023, 4, 3), 150D, New Date(2025, 4, 1), "YM-77", New Date(2026, 1, 10)), (read.PurchasePrice, read.PurchaseDate, read.CurrentValue, read.ValuationDate, read.SerialNumber, read.DateTestDue))
                Assert.Equal(("S"c, 20D, "SYSTEM", Date.MinValue), (read.DepreciationType, read.DepreciationRate, read.LastUpdatedUser, read.SaleDate))
                Assert.Equal(0, read.ActiveAppointment.UniqueID)
            Finally
                e.Delete()
            End Try
            Assert.Equal(0, CInt(Sql("SELECT COUNT(*) FROM tblEquipment WHERE ID = @p0", id)))
        End Sub

        <Fact>
        Public Sub CarMakesAndModels_FillTheLists()
            Using makes As New DevExpress.XtraEditors.ComboBoxEdit, models As New DevExpress.XtraEditors.ComboBoxEdit
                CommonFormsubs.LoadCarMakesCBO(makes)
                Dim list = makes.Properties.Items.Cast(Of String).ToList
                Assert.Contains("Ford", list)
                Assert.Equal(list.Distinct.OrderBy(Function(m) m, StringComparer.OrdinalIgnoreCase), list)
                CommonFormsubs.LoadCarModelsCBO(models, "Ford")
                Assert.Contains("Transit", models.Properties.Items.Cast(Of String))
                Assert.DoesNotContain("Golf", models.Properties.Items.Cast(Of String))
            End Using
        End Sub

    End Class

End Namespace
