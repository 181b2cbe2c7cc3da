Imports Xunit

''' <summary>
''' Each test opens a fresh workbook, clicks one ribbon button with its dialog replies queued in
''' order, then checks what that click recorded or changed.
''' </summary>
Public Class CountExportTests
    <Fact>
    Public Sub CountDuplicatesListsValuesSeenMoreThanOnceCaseSensitive()
        ' In A1:B5 "a" appears three times, "b" and "5" twice, and "A" once, so case matters and
        ' single values are dropped: 3 + 2 + 2 makes the total of 7.
        Open("<sheet name='S'><c r='A1' v='a'/><c r='A2' v='b'/><c r='A3' v='a'/><c r='A4' v='A'/><c r='A5' v='a'/><c r='B1' v='b'/><c r='B2' v='5'/><c r='B3' v='5'/></sheet>", "A1:B5")
        Click("CountDuplicates")
        Assert.Equal("Total 7 Duplicates found as shown below:" & vbCrLf & vbCrLf & "a:3" & vbCrLf & "b:2" & vbCrLf & "5:2", Dialogs.Shown(0))
    End Sub

    <Fact>
    Public Sub CountDuplicatesOfActiveCellSelectsTrimmedMatches()
        ' The active cell A1 holds "a"; B1 (" a " once trimmed) and B2 match it but C3's "A" does
        ' not, and adjacent A1 and B1 form one area.
        Open("<sheet name='S'><c r='A1' v='a'/><c r='A2' v='b'/><c r='B1' v=' a '/><c r='B2' v='a'/><c r='C3' v='A'/></sheet>")
        Click("CountDuplicatesofActiveCell")
        Assert.Equal("3 duplicate cells found.", Dialogs.Shown(0))
        Assert.Equal("A1:B1,B2", Selected())
    End Sub

    <Theory>
    <InlineData("CountSelectedCells", "6 cells selected.")>
    <InlineData("CountColoredCells", "2 Colored cells found.")>
    <InlineData("CountCharts", "Total 2 Charts found.")>
    <InlineData("CountPivotTables", "Total 1 Pivot tables found.")>
    Public Sub CountsInAMessage(id As String, expected As String)
        ' The selection has areas of four and two cells, giving 6 with empty cells counted; the
        ' charts and the pivot table are counted on the sheet.
        Open("<sheet name='S'><c r='A1' v='x' color='3'/><c r='A2' color='5'/><c r='A3' v='y' fill='6'/><c r='B1' v='0' color='1'/>" &
             "<chart name='C1'/><chart name='C2'/><pivot name='P' range='E1:F4'/></sheet>", "A1:B2,D1:D2")
        Click(id)
        Assert.Equal(expected, Dialogs.Shown(0))
    End Sub

    <Fact>
    Public Sub SaveRangeAsGifWritesTheImageAndRemovesTheTemporaryObjects()
        Dim w = Open("<sheet name='S'><c r='A1' v='x'/></sheet>", "A1:B2")
        Dim f = IO.Path.Combine(w.Path, "R.gif")
        ' The replies answer, in order, the range to picture and the file path, which lies in the
        ' folder Session.Open made for this workbook.
        Click("SaveRangeAsGif", "A1:B3", f)
        Dim b = IO.File.ReadAllBytes(f)
        Assert.Equal("GIF", Text.Encoding.ASCII.GetString(b, 0, 3))
        ' A GIF stores its width in bytes 6-7 and its height in bytes 8-9, low byte first, so this
        ' checks a 104 by 53 image of A1:B3.
        Assert.Equal({104, 53}, {b(6) + b(7) * 256, b(8) + b(9) * 256})
        ' The chart used to make the picture must be gone and the selection back on A1:B2, not on
        ' the range pictured.
        Assert.Equal(0, App.ActiveSheet.ChartObjects.Count)
        Assert.Equal("A1:B2", Selected())
    End Sub

    <Fact>
    Public Sub DeleteAllVbaCodeEmptiesDocumentModulesAndRemovesTheRest()
        ' Type 100 marks the document modules, which are expected to be emptied; Module1 (no type)
        ' and the type 2 class module are expected to be removed.
        Dim w = Open("<sheet name='S'/><vba name='ThisWorkbook' type='100'>Sub A()" & vbLf & "End Sub</vba><vba name='Module1'>Sub B()</vba>" &
                     "<vba name='Class1' type='2'>Dim x</vba><vba name='Sheet1' type='100'>Dim y</vba>")
        Click("DeleteAllVBACode")
        Dim l = CType(w.VBProject.VBComponents, IEnumerable).Cast(Of Object).ToList()
        Assert.Equal("ThisWorkbook,Sheet1", String.Join(",", l.Select(Function(c) c.Name)))
        Assert.All(l, Sub(c) Assert.Equal(0, c.CodeModule.CountOfLines))
        Assert.Empty(Dialogs.Shown)
    End Sub

    <Theory>
    <InlineData("Yes", "5")>
    <InlineData("No", "=[Book2.xls]S!A1")>
    Public Sub DeleteExternalLinksReplacesFormulasByValuesWhenConfirmed(reply As String, formula As String)
        ' A1 shows 5 through a formula into another workbook; Yes turns the formula into its value
        ' and No keeps it, while the value, the bold font and B2 stay either way.
        Open("<sheet name='S'><c r='A1' v='5' f='=[Book2.xls]S!A1' bold='1'/><c r='B2' v='k'/></sheet>", "B2")
        Click("DeleteExternalLinks", reply)
        Assert.Equal(formula, Cell("A1").Formula)
        Assert.Equal(5.0, Cell("A1").Value)
        Assert.True(Cell("A1").Font.Bold)
        Assert.Equal("k", Cell("B2").Value)
    End Sub

    <Fact>
    Public Sub DeleteHyperLinksCountsAndRemovesThem()
        ' Both linked cells count, B1 has no link, and removing a link keeps the cell's text.
        Open("<sheet name='S'><c r='A1' v='x' link='http://a.example'/><c r='C4' v='y' link='http://b.example'/><c r='B1' v='z'/></sheet>")
        Click("DeleteHyperLinks")
        Assert.Equal("Deleted 2 Hyperlinks.", Dialogs.Shown(0))
        Assert.Equal(0, App.ActiveSheet.Hyperlinks.Count)
        Assert.Equal("x", Cell("A1").Value)
    End Sub

    <Fact>
    Public Sub CopyWorksheetsToWordWritesEachSheetWithAPageBreakBetween()
        ' The chart sheet X is skipped; S gives its name and its used rows, the empty A2 leaving a
        ' leading tab, and one page break separates S from T.
        Open("<sheet name='S'><c r='A1' v='a'/><c r='B1' v='1'/><c r='B2' v='2'/></sheet><chartsheet name='X'/><sheet name='T'><c r='B2' v='c'/></sheet>")
        Click("CopyWorksheetsToWord")
        Assert.Equal(String.Join(vbLf, {"", "S", "a" & vbTab & "1", vbTab & "2", "", "", "----- Page Break -----", "T", "c", ""}) & vbLf, Output.Replace(vbCr, ""))
    End Sub

    <Fact>
    Public Sub DeleteAllChartsRemovesTheSheetsCharts()
        Open("<sheet name='S'><chart name='C1'/><chart name='C2'/></sheet>")
        Click("DeleteAllCharts")
        Assert.Equal(0, App.ActiveSheet.ChartObjects.Count)
    End Sub

    <Theory>
    <InlineData("OK,OK,OK", 3)>
    <InlineData("OK,Cancel", 2)>
    Public Sub ChartSlideShowShowsEachChartInTurn(replies As String, shown As Integer)
        Open("<sheet name='S'><chart name='C1'/><chart name='C2'/><chart name='C3'/></sheet>")
        ' Each OK moves to the next chart and Cancel stops early, so the prompt count equals shown
        ' and the last prompt is the stop one.
        Click("ChartSlideShow", replies.Split(","c))
        Assert.Equal(shown, Dialogs.Shown.Count)
        Assert.Equal("OK for next chart, Cancel to stop.", Dialogs.Shown(shown - 1))
        ' Afterwards no extra sheet is left, S keeps its three charts and is active again, and
        ' full-screen display is off.
        Assert.Equal("S", SheetNames())
        Assert.Equal(3, App.ActiveWorkbook.Sheets("S").ChartObjects.Count)
        Assert.Equal("S", App.ActiveSheet.Name)
        Assert.False(App.DisplayFullScreen)
    End Sub

    <Fact>
    Public Sub DeleteAllPivotsClearsTheirRanges()
        ' The pivot covers A3:C6, so both cells inside it are emptied while C7, just below, keeps
        ' 7.
        Open("<sheet name='S'><c r='A3' v='h'/><c r='C6' v='9'/><c r='C7' v='7'/><pivot name='P' range='A3:C6'/></sheet>")
        Click("DeleteAllPivots")
        Assert.Equal(0, App.ActiveSheet.PivotTables.Count)
        Assert.Null(Cell("A3").Value)
        Assert.Null(Cell("C6").Value)
        Assert.Equal(7.0, Cell("C7").Value)
    End Sub

    <Theory>
    <InlineData("SearchLive", "http://search.live.com/results.aspx?q=vba&go=&form=QBRE")>
    <InlineData("SearchGoogle", "http://www.google.co.in/search?hl=en&q=vba&meta=&aq=f&oq=")>
    <InlineData("SearchYahoo", "http://search.yahoo.com/search?fr=yfp-t-in&type=ds&p=vba")>
    <InlineData("SearchExcel", "http://www.macrotips.example/search?q=vba")>
    <InlineData("SearchEbay", "http://shop.ebay.com/?_from=R40&_trksid=m38.l1313&_nkw=vba&_sacat=See-All-Categories")>
    <InlineData("ViewForums", "http://groups.google.com/group/excel-macros/subscribe")>
    <InlineData("ViewVBA", "http://www.macrotips.example/2008/09/vba-macro-codes-examples-collection.html")>
    <InlineData("ViewVSTO", "http://www.macrotips.example/2008/09/vsto-macro-codes-examples.html")>
    <InlineData("VIEWDOWNLOADS", "http://www.macrotips.example/2008/09/downloads.html")>
    <InlineData("CallTrainer", "http://www.macrotips.example/2009/03/callcontact-trainer-for-excelvbavsto.html")>
    <InlineData("DonateUs", "http://sheetnotes.example/2009/03/europe.html")>
    <InlineData("AboutUs", "http://www.macrotips.example/2008/09/about-us.html")>
    Public Sub WebButtonsOpenTheirPage(id As String, url As String)
        ' B2 is the active cell and holds "vba", the term the search pages carry in their query.
        Open("<sheet name='S'><c r='B2' v='vba'/></sheet>", "B2")
        Click(id)
        Assert.Equal("InternetExplorer: " & url & vbLf, Output.Replace(vbCr, ""))
    End Sub
End Class
