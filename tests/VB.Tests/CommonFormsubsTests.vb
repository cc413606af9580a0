Imports System.Data.SqlClient

''' <summary>Rules of InsightCommon that run without a database server.</summary>
Public Class CommonFormsubsTests

    <Fact>
    Public Sub DateValid_AcceptsUKDatesWithAnySeparator()
        Assert.True(CommonFormsubs.DateValid("29/02/2024"))
        Assert.True(CommonFormsubs.DateValid("5-12 2024"))
        Assert.False(CommonFormsubs.DateValid("31/04/2024"))
        Assert.False(CommonFormsubs.DateValid("2024/12"))
    End Sub

    <Fact>
    Public Sub WeekRange_RunsFromTheWeekStartDay()
        gWeekStartDay = DayOfWeek.Monday
        Dim dateFrom As Date, dateTo As Date
        CommonFormsubs.GetDateRanges(New Date(2024, 3, 13), "Week", dateFrom, dateTo)
        Assert.Equal(New Date(2024, 3, 11), dateFrom)
        Assert.Equal(New Date(2024, 3, 17), dateTo)
    End Sub

    <Fact>
    Public Sub EPOSImport_UsesTheBranchsConnectionParameter()
        Dim parm As New Parms With {.Code = 10090, .ID = "ConnectionString", .SubID = "3POS", .CharValue = "Shop 2", .IntValue = 2,
            .TextValue = "Server=127.0.0.1,1;Database=POS;uid=u;pwd=p;Connect Timeout=2"}
        gParameters = New List(Of Parms) From {parm}
        Dim notSetUp = Assert.ThrowsAny(Of Exception)(Function() CommonFormsubs.Get3POSDataForWeek(1, New Date(2024, 3, 11), New Date(2024, 3, 17), "GBP"))
        Assert.Equal("3POS Connection Parameters not setup", notSetUp.Message)
        Assert.Throws(Of SqlException)(Function() CommonFormsubs.Get3POSDataForWeek(2, New Date(2024, 3, 11), New Date(2024, 3, 17), "GBP"))
    End Sub

    <Fact>
    Public Sub UpdateDatabase_UnknownScript_IsReported()
        Dim ex = Assert.ThrowsAny(Of Exception)(Function() CommonFormsubs.UpdateDatabase("DB_999_1000"))
        Assert.Equal("Unable to locate SQL Update Resource File :DB_999_1000", ex.Message)
    End Sub

    <Fact>
    Public Sub CodeLookUpList_ListsTheCodesAndSelectsTheFirst()
        gParameters = New List(Of Parms) From {
            New Parms With {.Code = 77, .ID = "0", .CharValue = "None"},
            New Parms With {.Code = 77, .ID = "A ", .CharValue = "Alpha"},
            New Parms With {.Code = 77, .ID = "B", .CharValue = "Beta"}}
        Using lookUp As New DevExpress.XtraEditors.LookUpEdit
            CommonFormsubs.LoadCodeLookUpList(77, lookUp, Nothing, False, False, True)
            Assert.Equal(New String() {"Alpha", "Beta"}, lookUp.Items.Cast(Of String).ToArray)
            Assert.Equal("A", lookUp.EditValue)
            Assert.Equal({1}, Enumerable.Range(0, lookUp.Properties.Columns.Count).Where(Function(i) lookUp.Properties.Columns(i).Visible).ToArray)
        End Using
    End Sub

End Class
