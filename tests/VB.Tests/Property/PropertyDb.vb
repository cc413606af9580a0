Namespace PropertyArea

    ''' <summary>Points InsightCommon at the test database; makes and removes test properties, tenancies and tenants.</summary>
    Friend Module PropertyDb

        Friend Sub Connect()
            gConn = BatchRun.Conn & ";MultipleActiveResultSets=true"
            gUser.ID = "SYSTEM"
            gProperties = New List(Of PropertyInfo)
        End Sub

        Friend Function NewProperty(pName As String, Optional pStatus As String = "Active", Optional pBranchID As Integer = 1) As _Property
            Dim p As New _Property With {.Status = pStatus, .BranchID = pBranchID, .BuildingType = "Flat", .NickName = pName, .AddressLine1 = "1 Mill Road",
                .Postcode = "LS1 1AA", .TemplateType = "A"c}
            p.AddUpdate("SYSTEM", Nothing)
            Return p
        End Function

        Friend Function NewTenancy(pPropertyID As Integer, Optional pStatus As String = "Active", Optional pEnd As Date = Nothing,
                                   Optional pRent As Decimal = 0D, Optional pRule As String = Nothing) As TenancyDetails
            Dim t As New TenancyDetails With {.PropertyID = pPropertyID, .Status = pStatus, .TenancyType = "AST", .StartDate = Today.AddMonths(-3),
                .EndDate = pEnd, .Rent = pRent, .RentRecurrenceInfo = pRule, .TenancyRent = pRent, .TenancyRentRecurrenceInfo = pRule}
            t.AddUpdate("SYSTEM", Nothing)
            Return t
        End Function

        Friend Function NewTenant(pName As String) As String
            Dim id = Key("T")
            Sql("INSERT INTO tblOrganisation (ID, TypeOfOrganisation, Name, Status) VALUES (@p0, 'Tenant', @p1, 'Active')", id, pName)
            Return id
        End Function

        ''' <summary>Deletes the properties with everything attached, their tasks and the organisations.</summary>
        Friend Sub Remove(pPropertyIDs As IEnumerable(Of Integer), ParamArray pOrgIDs() As String)
            For Each id In pPropertyIDs
                Sql("DELETE FROM tblIncome WHERE PropertyID = @p0", id)
                Dim p As New _Property With {.ID = id}
                p.Delete("test", "SYSTEM")
                Sql("DELETE FROM tblHistory WHERE TypeofEntry = 'P' AND Narrative LIKE CONCAT('Property ', @p0, ' %')", id)
            Next
            For Each orgID In pOrgIDs
                Sql("DELETE FROM tblOrganisation WHERE ID = @p0", orgID)
            Next
        End Sub

    End Module

End Namespace
