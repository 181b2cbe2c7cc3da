Imports Xunit

Public Class SheetTests
    ''' <summary>
    ''' Each sheet's Visible as a number: -1 visible, 0 hidden, 2 very hidden.
    ''' </summary>
    Private Function Vis() As String
        Return String.Join(",", CType(App.ActiveWorkbook.Sheets, IEnumerable).Cast(Of Object).Select(Function(s) CInt(s.Visible)))
    End Function

    Private Function Txt(r As Object) As String
        Return String.Join(",", CType(r, IEnumerable).Cast(Of Object).Select(Function(c) c.Text))
    End Function

    ''' <summary>
    ''' A sheet counts as protected when unprotecting it with the password "?" throws.
    ''' </summary>
    Private Function Locked(s As Object) As Boolean
        Try
            s.Unprotect("?")
            Return False
        Catch
            Return True
        End Try
    End Function

    <Fact>
    Public Sub InsertBlankSheetsAddsTheCountBeforeTheFirst()
        Open("<sheet name='S'><c r='A1' v='1'/></sheet>")
        ' The reply 2 adds two empty sheets ahead of S, which moves to position 3.
        Click("InsertBlankSheets", "2")
        Assert.Equal("Please enter the number of Blank Sheets to be inserted.", Dialogs.Shown(0))
        Assert.Equal(3, App.ActiveWorkbook.Sheets.Count)
        Assert.Equal("S", App.ActiveWorkbook.Sheets(3).Name)
        Assert.Equal(0, App.WorksheetFunction.CountA(App.ActiveWorkbook.Sheets(1).Cells, App.ActiveWorkbook.Sheets(2).Cells))
    End Sub

    <Fact>
    Public Sub DeleteBlankSheetsKeepsFilledAndChartSheets()
        ' A and the hidden C are empty and go; B has a value and the chart sheet X is kept.
        Open("<sheet name='A'/><sheet name='B'><c r='C3' v='x'/></sheet><chartsheet name='X'/><sheet name='C' visible='0'/>")
        Click("DeleteBlankSheets")
        Assert.Equal("B,X", SheetNames())
    End Sub

    <Theory>
    <InlineData("ColorSheetsTabs", "3,5,7,9")>
    <InlineData("RemoveColorSheetsTabs", "-4142,-4142,-4142,-4142")>
    Public Sub TabColours(id As String, expected As String)
        ' ColorSheetsTabs recolours every sheet, chart and hidden ones included, to 3, 5, 7, 9 by
        ' position, and RemoveColorSheetsTabs sets -4142, no colour, on all of them.
        Open("<sheet name='A' tab='6'/><chartsheet name='G' tab='4'/><sheet name='B' visible='0'/><sheet name='C' tab='9' visible='2'/>")
        Click(id)
        Assert.Equal(expected, String.Join(",", CType(App.ActiveWorkbook.Sheets, IEnumerable).Cast(Of Object).Select(Function(s) s.Tab.ColorIndex)))
    End Sub

    <Theory>
    <InlineData("UnhideAllSheets", "-1,-1,-1,-1,-1")>
    <InlineData("SuperHideSheet", "-1,0,0,2,2")>
    Public Sub SheetVisibility(id As String, expected As String)
        ' D is made active first, so SuperHideSheet very-hides only D and leaves the other sheets
        ' as they were.
        Open("<sheet name='A'/><chartsheet name='G' visible='0'/><sheet name='B' visible='0'/><sheet name='C' visible='2'/><sheet name='D'/>")
        App.ActiveWorkbook.Sheets("D").Activate()
        Click(id)
        Assert.Equal(expected, Vis())
    End Sub

    <Fact>
    Public Sub SortAllSheetsIgnoresCaseAndUnhides()
        ' Names sort without regard to case, B2 after b, and the hidden a is shown again.
        Open("<sheet name='b'/><sheet name='C'/><sheet name='a' visible='0'/><sheet name='B2'/>")
        Click("SortALLSheets")
        Assert.Equal("a,b,B2,C", SheetNames())
        Assert.Equal("-1,-1,-1,-1", Vis())
    End Sub

    <Fact>
    Public Sub ExportAsWorkbookSavesTheActiveSheetUnderTheNameGiven()
        Dim w = Open("<sheet name='S'><c r='A1' v='x'/></sheet><sheet name='T'/>")
        Dim f = IO.Path.Combine(IO.Path.GetTempPath(), "openxl-" & Guid.NewGuid().ToString("N"), "Out.xls")
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(f))
        ' The reply is the file path; the active sheet S is saved alone while the open workbook
        ' keeps its name and both sheets.
        Click("ExportasWorkBook", f)
        Assert.Equal("Book1.xml", w.Name)
        Assert.Equal("S,T", SheetNames(w))
        Dim b = App.Workbooks.Open(f)
        Assert.Equal("S", SheetNames(b))
        Assert.Equal("x", b.Sheets("S").Range("A1").Value)
        Dim n = App.Workbooks.Count
        w.Sheets("S").Activate()
        ' With no reply the InputBox is cancelled, so no workbook is added and w stays active.
        Click("ExportasWorkBook")
        Assert.Equal(n, App.Workbooks.Count)
        Assert.Same(w, App.ActiveWorkbook)
    End Sub

    <Fact>
    Public Sub SaveSheetsAsBooksWritesOneFilePerSheetInAFolderBeside()
        Dim w = Open("<sheet name='S'><c r='A1' v='x'/></sheet><sheet name='T'><c r='B2' v='2'/></sheet>")
        ' Each sheet goes to its own .xls in a folder named Book1 beside the workbook, alerts and
        ' screen updating back on afterwards; T's lone B2 must keep its address in the copy.
        Click("SaveShtsAsBook")
        Assert.Equal("Done! Please Check the location of this workbook.", Dialogs.Shown(0))
        Assert.True(App.DisplayAlerts And App.ScreenUpdating)
        For Each n In {"S", "T"}
            Dim b = App.Workbooks.Open(IO.Path.Combine(w.Path, "Book1", n & ".xls"))
            Assert.Equal(n, SheetNames(b))
            Assert.Equal(w.Sheets(n).UsedRange.Address, b.Sheets(1).UsedRange.Address)
            Assert.Equal(Txt(w.Sheets(n).UsedRange), Txt(b.Sheets(1).UsedRange))
        Next
    End Sub

    <Fact>
    Public Sub MergeWorksheetsStacksRowsUnderTheFirstHeader()
        ' G is a chart sheet and is skipped; B's header row is dropped and its C2 lies outside the
        ' two header columns, so Master gets H1, H2 over three data rows, A1:B4.
        Open("<sheet name='A'><c r='A1' v='H1'/><c r='B1' v='H2'/><c r='A2' v='1'/><c r='B2' v='2'/></sheet>" &
             "<chartsheet name='G'/><sheet name='B'><c r='A1' v='h'/><c r='A2' v='3'/><c r='B2' v='4'/><c r='C2' v='9'/><c r='A3' v='5'/><c r='B3' v='6'/></sheet>")
        Click("MergeWorksheets")
        Dim m = App.ActiveWorkbook.Sheets("Master")
        Assert.Equal("A,G,B,Master", SheetNames())
        Assert.Equal("$A$1:$B$4", m.UsedRange.Address)
        Assert.Equal("H1,H2,1,2,3,4,5,6", Txt(m.UsedRange))
        ' Only the header row is bold.
        Assert.True(m.Range("B1").Font.Bold)
        Assert.False(m.Range("A2").Font.Bold)
    End Sub

    <Fact>
    Public Sub MergeWorksheetsRefusesWhenMasterExists()
        ' An existing Master stops the merge before anything is written, and screen updating is
        ' restored.
        Open("<sheet name='A'><c r='A1' v='H'/><c r='A2' v='1'/></sheet><sheet name='Master'/>")
        Click("MergeWorksheets")
        Assert.Equal("There is a worksheet called as 'Master'." & vbCrLf & "Please remove or rename this worksheet since 'Master' would bethe name of the result worksheet of this process.", Dialogs.Shown(0))
        Assert.Equal("A,Master", SheetNames())
        Assert.True(App.ScreenUpdating)
        Assert.Equal(0, App.WorksheetFunction.CountA(App.ActiveWorkbook.Sheets("Master").Cells))
    End Sub

    <Fact>
    Public Sub ProtectAllProtectsEveryWorksheetWithThePassword()
        Open("<sheet name='A'/><sheet name='B'/>")
        ' The reply is the password; unprotecting with it afterwards shows it was the one used.
        Click("ProtectAll", "pw")
        For Each s In App.ActiveWorkbook.Sheets
            Assert.True(Locked(s))
            s.Unprotect("pw")
        Next
    End Sub

    <Theory>
    <InlineData("pw", False)>
    <InlineData("bad", True)>
    Public Sub UnProtectAllNeedsThePassword(reply As String, stays As Boolean)
        ' Both sheets share the password pw; a wrong one brings a second message and leaves both
        ' protected.
        Open("<sheet name='A' password='pw'/><sheet name='B' password='pw'/>")
        Click("UnProtectAll", reply)
        Assert.Equal(If(stays, 2, 1), Dialogs.Shown.Count)
        If stays Then Assert.Equal("You have entered an incorrect password. All worksheets could not be unprotected.", Dialogs.Shown(1))
        For Each s In App.ActiveWorkbook.Sheets
            Assert.Equal(stays, Locked(s))
        Next
    End Sub

    <Theory>
    <InlineData("Yes")>
    <InlineData("No")>
    Public Sub SaveSelectedSheetsCopiesThemAsValues(reply As String)
        ' A and C are the selected sheets and A1 holds 3 from =1+2 with a link; Yes leads to the
        ' path prompt and a copy with values only and no hyperlinks, No to no file, and either way
        ' w stays active with no extra workbook open.
        Dim w = Open("<sheet name='A' selected='1'><c r='A1' v='3' f='=1+2' link='http://x.example'/></sheet><sheet name='B'/><sheet name='C' selected='1'><c r='A1' v='c'/></sheet>")
        Dim n = App.Workbooks.Count, f = IO.Path.Combine(w.Path, "Sel.xls")
        Click("SaveSelectedSheets", reply, f)
        Assert.Same(w, App.ActiveWorkbook)
        Assert.Equal(n, App.Workbooks.Count)
        Assert.Equal(If(reply = "Yes", 2, 1), Dialogs.Shown.Count)
        Assert.Equal(reply = "Yes", IO.File.Exists(f))
        If reply = "No" Then Return
        Dim b = App.Workbooks.Open(f)
        Assert.Equal("A,C", SheetNames(b))
        Assert.Equal(3.0, b.Sheets("A").Range("A1").Value)
        Assert.False(b.Sheets("A").Range("A1").HasFormula)
        Assert.Equal(0, b.Sheets("A").Hyperlinks.Count)
        Assert.Equal("c", b.Sheets("C").Range("A1").Value)
    End Sub

    <Fact>
    Public Sub CloseSavedFilesClosesOnlySavedWorkbooks()
        ' b is opened last and edited, so only a is unchanged and gets closed.
        Dim a = Open("<sheet name='S'/>"), b = Open("<sheet name='S'/>")
        Cell("A1").Value = "x"
        Click("CloseSavedFiles")
        Dim l = CType(App.Workbooks, IEnumerable).Cast(Of Object).ToList()
        Assert.DoesNotContain(a, l)
        Assert.Contains(b, l)
    End Sub

    <Fact>
    Public Sub ForceSaveWritesTheWorkbook()
        ' The edit makes the workbook unsaved; after ForceSave events are on again and reopening
        ' the file shows the new value.
        Dim w = Open("<sheet name='S'/>")
        Cell("A1").Value = "x"
        Click("ForceSave")
        Assert.True(w.Saved)
        Assert.True(App.EnableEvents)
        Assert.Equal("x", App.Workbooks.Open(IO.Path.Combine(w.Path, "Book1.xml")).Sheets(1).Range("A1").Value)
    End Sub
End Class
