''' <summary>I6/I18, B2/B9: due dates come from the stored recurrence XML.</summary>
Public Class RecurrenceTests

    <Theory>
    <InlineData("<RecurrenceInfo Start=""01/15/2024 00:00:00"" End=""12/31/2030 00:00:00"" DayNumber=""15"" WeekOfMonth=""0"" Periodicity=""1"" Type=""2"" />", "2024-02-20", "2024-03-15")>
    <InlineData("<RecurrenceInfo Start=""01/01/2024 00:00:00"" End=""12/31/2030 00:00:00"" WeekDays=""34"" Periodicity=""1"" Type=""1"" />", "2024-03-13", "2024-03-15")>
    <InlineData("<RecurrenceInfo Start=""01/01/2024 00:00:00"" End=""12/31/2030 00:00:00"" WeekOfMonth=""5"" WeekDays=""32"" Periodicity=""1"" Type=""2"" />", "2024-03-01", "2024-03-29")>
    <InlineData("<RecurrenceInfo Start=""03/01/2024 00:00:00"" End=""12/31/2030 00:00:00"" WeekDays=""62"" Type=""0"" />", "2024-03-09", "2024-03-11")>
    Public Sub CalculateDuedate_GivesFirstOccurrenceFromStartDate(xml As String, fromDate As String, expected As String)
        Assert.Equal(Date.Parse(expected), CommonFormsubs.CalculateDuedate(xml, Date.Parse(fromDate)))
    End Sub

    <Fact>
    Public Sub CalculateDuedate_PastTheRuleEnd_GivesNoDate()
        Dim xml = "<RecurrenceInfo Start=""01/15/2024 00:00:00"" End=""03/01/2024 00:00:00"" DayNumber=""15"" WeekOfMonth=""0"" Periodicity=""1"" Type=""2"" />"
        Assert.Equal(Nothing, CommonFormsubs.CalculateDuedate(xml, New Date(2024, 2, 20)))
    End Sub

    <Fact>
    Public Sub AnnualRule_FallsDueOnTheNextAnniversary()
        Dim rule = CommonFormsubs.BuildAnnualRecurenceRule(New Date(2020, 6, 30))
        Assert.Equal(New Date(2025, 6, 30), CommonFormsubs.CalculateDuedate(rule, New Date(2024, 7, 1)))
    End Sub

End Class
