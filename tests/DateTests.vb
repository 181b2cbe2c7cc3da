Imports Xunit

Public Class DateTests
    ' Row 1 gets the span two columns right; row 2 holds the same dates and a result that stays.
    <Theory>
    <InlineData("CalculateBusinessDays", "2009-01-05", "2009-01-14", "8")>
    <InlineData("CalculateTotalDays", "2009-01-05", "2009-01-07", "3")>
    <InlineData("CalculateWeekDifferences", "2009-01-07", "2009-01-13", "2")>
    <InlineData("CalculateTotalMonths", "2009-01-31", "2009-02-01", "2")>
    <InlineData("CalculateTotalQuarters", "2009-01-15", "2009-04-01", "2")>
    <InlineData("CalculateTotalYears", "2008-12-31", "2009-01-01", "1")>
    Public Sub SpanGoesTwoColumnsRightWhenThatCellIsEmpty(id As String, d1 As String, d2 As String, expected As String)
        Dim row = "<c r='A#' v='" & d1 & "' t='d'/><c r='B#' v='" & d2 & "' t='d'/>"
        Open("<sheet name='S'>" & row.Replace("#", "1") & row.Replace("#", "2") & "<c r='C2' v='keep'/></sheet>", "A1:A2")
        Click(id)
        Assert.Equal(expected & ",keep", Cell("C1").Text & "," & Cell("C2").Text)
    End Sub

    ' BusinessDateDiff: the start day is excluded (the button adds 1), a weekend day counts as Friday, swapped dates give the same.
    <Theory>
    <InlineData("2009-01-05", "2009-01-05", "1")>
    <InlineData("2009-01-08", "2009-01-13", "4")>
    <InlineData("2009-01-10", "2009-01-12", "2")>
    <InlineData("2009-01-08", "2009-01-11", "2")>
    <InlineData("2009-01-14", "2009-01-05", "8")>
    Public Sub BusinessDaysExcludeTheStartDayAndWeekends(d1 As String, d2 As String, expected As String)
        SpanGoesTwoColumnsRightWhenThatCellIsEmpty("CalculateBusinessDays", d1, d2, expected)
    End Sub

    ' Dates on both sides of the (financial) year's first and last day, which starts in month m.
    <Theory>
    <InlineData("SelectCurrentYearDates", 1)>
    <InlineData("SelectCurrentFYDates", 4)>
    Public Sub SelectsTheDatesOfThisYear(id As String, m As Integer)
        Dim s = DateSerial(Year(Now) - If(Month(Now) < m, 1, 0), m, 1)
        Dim d = {s.AddDays(-1), s, s.AddYears(1).AddDays(-1), s.AddYears(1)}
        Open("<sheet name='S'>" & String.Concat(d.Select(Function(x, i) "<c r='A" & i + 1 & "' v='" & x.ToString("yyyy-MM-dd") & "' t='d'/>")) & "<c r='B1' v='x'/></sheet>")
        Click(id)
        Assert.Equal("A2:A3", Selected())
    End Sub
End Class
