Imports Xunit

Public Class SelectTests
    ''' <summary>
    ''' Joins the shown text of each address on the active sheet; an empty cell gives an empty
    ''' field.
    ''' </summary>
    Private Function T(ParamArray a() As String) As String
        Return String.Join(",", a.Select(Function(x) Cell(x).Text))
    End Function

    <Fact>
    Public Sub DeleteBlankRows2DeletesTheBlankRowsOfTheUsedRange()
        ' Rows 2 and 4 are blank, B2 holding only bold formatting, so a, b and c move up to rows 1
        ' to 3.
        Open("<sheet name='S'><c r='A1' v='a'/><c r='B2' bold='1'/><c r='A3' v='b'/><c r='C5' v='c'/></sheet>")
        Click("DeleteBlankRows2")
        Assert.Equal("a,b,c", T("A1", "A2", "C3"))
        Assert.Equal("A1:C3", App.ActiveSheet.UsedRange.Address(False, False))
    End Sub

    <Fact>
    Public Sub DelEmptyColsDeletesTheEmptyColumns()
        ' Columns B (only a bold format), D and F to AA go, so c, e and z move to B, C and D, and
        ' deleting B3 leaves two used rows.
        Open("<sheet name='S'><c r='A1' v='a'/><c r='B3' bold='1'/><c r='C2' v='c'/><c r='E1' v='e'/><c r='AB1' v='z'/></sheet>")
        Click("DelEmptyCols")
        Assert.Equal("a,c,e,z", T("A1", "B2", "C1", "D1"))
        Assert.Equal("A1:D2", App.ActiveSheet.UsedRange.Address(False, False))
    End Sub

    ' Rows go in above each row from the end of the used range up to the selected row; 20 and 0 ask again, "x" ends.
    <Theory>
    <InlineData("20", "2", 2, "a,b,,,c")>
    <InlineData("0", "x", 2, "a,b,c,,")>
    Public Sub InsertMultipleBlankRowsAsksForOneToFourteen(r1 As String, r2 As String, asked As Integer, texts As String)
        Open("<sheet name='S'><c r='A1' v='a'/><c r='A2' v='b'/><c r='A3' v='c'/><c r='Z1' v='z'/></sheet>", "A2")
        Click("Insert_Multiple_Blank_Rows", r1, r2)
        ' "20" and "0" are refused and the prompt repeats as Shown(1); with 2, two blank rows land
        ' between b and c, while "x" ends without inserting.
        Assert.Equal(asked, Dialogs.Shown.Count)
        Assert.Equal("Please provide number of lines(<15) to be inserted.", Dialogs.Shown(1))
        Assert.Equal(texts, T("A1", "A2", "A3", "A4", "A5"))
    End Sub

    <Theory>
    <InlineData("", "", "a,b,c", 1)>
    <InlineData("<c r='G7' v='x'/>", "Yes", "a,b,c", 2)>
    <InlineData("<c r='G7' v='x'/>", "No", ",,x", 2)>
    Public Sub SelectionCopyKeepsTheAreasOffsetsAndAsksBeforeOverwriting(target As String, reply As String, texts As String, asked As Integer)
        ' The areas keep their offsets, A1, A2 and C3 going to E5, E6 and G7; a filled G7 brings
        ' the overwrite prompt, and No leaves every target unchanged.
        Open("<sheet name='S'><c r='A1' v='a'/><c r='A2' v='b'/><c r='C3' v='c'/>" & target & "</sheet>", "A1:A2,C3")
        Click("Selection_Copy", "E5", reply)
        Assert.Equal(texts, T("E5", "E6", "G7"))
        Assert.Equal(asked, Dialogs.Shown.Count)
        Assert.Equal("Specify the upper left cell for the paste range:", Dialogs.Shown(0))
        If asked = 2 Then Assert.Equal("Overwrite existing data?", Dialogs.Shown(1))
    End Sub

    <Fact>
    Public Sub SelectionCopyPastesOnTheSheetOfTheCellGiven()
        Open("<sheet name='S'><c r='A1' v='a'/><c r='A2' v='b'/><c r='C3' v='c'/></sheet><sheet name='T'><c r='G7' v='x'/></sheet>", "A1:A2,C3")
        ' A sheet-qualified address pastes on T, whose G7 brings the prompt; the first No pastes
        ' nothing and the second click answers Yes.
        Click("Selection_Copy", "T!E5", "No")
        Assert.Equal({"Specify the upper left cell for the paste range:", "Overwrite existing data?"}, Dialogs.Shown)
        Click("Selection_Copy", "T!E5", "Yes")
        Assert.Equal("a,b,c", String.Join(",", {"E5", "E6", "G7"}.Select(Function(x) App.ActiveWorkbook.Sheets("T").Range(x).Text)))
    End Sub

    ' One workbook with a cell for each property; B2 (font colour 3, fill 6, value "a") is the active cell.
    <Theory>
    <InlineData("SelectAlternateOddRows", "1:1,3:3")>
    <InlineData("SelectAlternateEvenRows", "2:2,4:4")>
    <InlineData("SelectAlternateOddColumns", "A:A")>
    <InlineData("SelectAlternateEvenColumns", "B:B")>
    <InlineData("InvertSelection", "A1:B1,A2:A4,B4")>
    <InlineData("SelectEntireRow", "2:3")>
    <InlineData("SelectEntireColumn", "B:B")>
    <InlineData("SelectActiveCellValue", "B1:B2")>
    <InlineData("SelectEmptyCells", "B3:B4")>
    <InlineData("SelectNonEmptyCells", "A1:B2,A3:A4")>
    <InlineData("SelectProtectedCells", "A1:B2,A3:A4,B4")>
    <InlineData("SelectNonProtectedCells", "B3")>
    <InlineData("SelectHiddenCells", "A4")>
    <InlineData("SelectFormulaCells", "A3")>
    <InlineData("SelectNonNumericCells", "B1:B4,A4")>
    <InlineData("SelectNumericCells", "A1:A3")>
    <InlineData("SelectOddNumbers", "A1")>
    <InlineData("SelectEvenNumbers", "A2:A3")>
    <InlineData("SelectDuplicateValues", "B1:B2")>
    <InlineData("SelectUniqueValues", "A1:A4,B3")>
    <InlineData("SelectHyperlinkedCells", "B1")>
    <InlineData("SelectedCommentedCells", "A2")>
    <InlineData("SelectActiveFontColorCells", "B2,A4")>
    <InlineData("SelectActiveInteriorColorCells", "A1,B2")>
    <InlineData("SelectBoldCells", "A1")>
    <InlineData("SelectItalicCells", "B1")>
    <InlineData("SelectUnderlinedCells", "A2")>
    <InlineData("SelectLimitedTextLengthCells", "A1,B3,A4")>
    Public Sub SelectButtonsSelectTheCellsThatFit(id As String, expected As String)
        ' Used range A1:B4, selection B2:B3 with B2 active; A3 shows 6 from =A2*1.5, B3 holds two
        ' spaces and is unlocked, B4 has no cell, so B3 and B4 count as empty and InvertSelection
        ' keeps the rest.
        Open("<sheet name='S'><c r='A1' v='-3' bold='1' fill='6'/><c r='B1' v='a' italic='1' link='http://x'/>" &
             "<c r='A2' v='4' underline='2' comment='n'/><c r='B2' v='a' color='3' fill='6'/><c r='A3' f='=A2*1.5' v='6'/>" &
             "<c r='B3' v='  ' locked='0'/><c r='A4' v='bc' color='3' hidden='1'/></sheet>", "B2:B3")
        ' The reply "2" serves SelectLimitedTextLengthCells, whose three expected cells have texts
        ' two characters long: "-3", the two spaces and "bc".
        Click(id, "2")
        Assert.Equal(expected, Selected())
    End Sub

    ' Only formula cells whose value is an error; the typed-in #N/A is not one.
    <Fact>
    Public Sub SelectErroneousCellsSelectsFormulasGivingErrors()
        ' C3's #N/A is typed text, not a formula, so only B2's =1/0 counts.
        Open("<sheet name='S'><c r='A1' v='1'/><c r='B2' f='=1/0' v='#DIV/0!'/><c r='C3' v='#N/A'/><c r='D4' f='=A1' v='1'/></sheet>")
        Click("SelectErroneousCells")
        Assert.Equal("B2", Selected())
        ' With no error on the sheet nothing is printed and the selection stays on B1.
        Open("<sheet name='S'><c r='A1' v='1'/><c r='D4' f='=A1' v='1'/></sheet>", "B1")
        Click("SelectErroneousCells")
        Assert.Equal("", Output)
        Assert.Equal("B1", Selected())
    End Sub
End Class
