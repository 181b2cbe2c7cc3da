' Workbook-wide commands that act on whichever workbook is active in oEXA: sorting sheet tabs,
' saving sheets as separate .xls files, stacking every worksheet's rows under a new Master sheet,
' protecting or unprotecting all worksheets with one password, and copying selected sheets to a
' values-only workbook. Most routines run under On Error Resume Next, so a failing step is skipped
' rather than reported. Option Strict Off is needed because calls such as Sheets(i).Visible go
' through late-bound objects.
Option Strict Off
Option Explicit On
Imports Excel = Microsoft.Office.Interop.Excel
Partial Public NotInheritable Class ThisAddIn

    Inherits Microsoft.Office.Tools.AddIn

     Public Shared Sub oXL_SortALLSheets()
        'Alphabetically sort the sheets
        On Error Resume Next
        ToggleStuff(False)
        Dim i As Long, J As Long
        ' Insertion sort: sheets before i are already in order, so sheet i moves in front of the
        ' first earlier sheet whose upper-cased name is greater. For C, a, B: a goes before C,
        ' giving a, C, B; then B goes before C, giving a, B, C.
        For i = 1 To oEXA.ActiveWorkbook.Sheets.Count
            ' Every sheet is left visible, including any that were hidden before the sort.
            oEXA.ActiveWorkbook.Sheets(i).Visible = True
            For j = 1 To i - 1
                If UCase(oEXA.ActiveWorkbook.Sheets(j).Name) > UCase(oEXA.ActiveWorkbook.Sheets(i).Name) Then
                    oEXA.ActiveWorkbook.Sheets(i).Move(Before:=oEXA.ActiveWorkbook.Sheets(j))
                    Exit For
                End If
            Next
        Next
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    Public Shared Sub oXL_ExportasWorkBook()
        'Export active sheet into new workbook
        On Error Resume Next
        Dim osht As Excel.Worksheet
        Dim fName As Object
        osht = oEXA.ActiveSheet
        ' Cancel returns False, and then nothing is exported.
        fName = oEXA.GetSaveAsFilename(, "MS Excel Files (97-2003) (*.xls), *.xls")
        If TypeOf fName Is Boolean Then Exit Sub
        ' Copy with no destination puts the sheet into a new workbook that becomes active, so the
        ' next line saves that new workbook and not the original.
        osht.Copy()
        oEXA.ActiveWorkbook.SaveAs(fName)
        osht = Nothing
        On Error GoTo 0
    End Sub
    Public Shared Sub oXL_SaveShtsAsBook()
        'Save each sheet as workbook
        Dim strPth As String, i As Long, sName As String
        Dim osht As Excel.Worksheet
        osht = oEXA.ActiveSheet
        On Error Resume Next
        ' Drops the last four characters of the workbook name, so Report.xls beside the workbook
        ' gives a folder named Report there.
        strPth = oEXA.ActiveWorkbook.Path & "\" & Left(oEXA.ActiveWorkbook.Name, Len(oEXA.ActiveWorkbook.Name) - 4)
        With oEXA
            .ScreenUpdating = False
            ' With alerts off, an existing file of the same name is overwritten without asking.
            .DisplayAlerts = False
            On Error Resume Next
            ' MkDir fails if the folder already exists; Resume Next lets the loop reuse it.
            MkDir(strPth)
            For i = 1 To oEXA.ActiveWorkbook.Sheets.Count
                oEXA.ActiveWorkbook.Sheets(i).Activate()
                sName = oEXA.ActiveSheet.Name
                osht = oEXA.ActiveSheet
                osht.Cells.Copy()
                ' Each sheet's cells are pasted into a fresh one-sheet workbook, which takes the
                ' source sheet's name.
                .Workbooks.Add(Excel.XlWBATemplate.xlWBATWorksheet)
                With .ActiveWorkbook
                    With .ActiveSheet
                        .Paste()
                        .Name = sName
                    End With
                    osht.Range("A1").Select()
                    .SaveAs(strPth & "\" & osht.Name & ".xls", FileFormat:=Excel.XlFileFormat.xlExcel8, AccessMode:=Excel.XlSaveAsAccessMode.xlNoChange)
                    ' Closing the new workbook makes the source workbook active again, which the
                    ' next Activate relies on.
                    .Close(True)
                End With
                .CutCopyMode = False
            Next
            .DisplayAlerts = True
            .ScreenUpdating = True
        End With
        osht = Nothing
        MsgBox("Done! Please Check the location of this workbook.")
        On Error GoTo 0
    End Sub

    Public Shared Sub oXL_MergeWorksheets()
        'Merge data from different sheets into one
        On Error Resume Next
        ToggleStuff(False)
        Dim oAddBook As Excel.Workbook, osht As Excel.Worksheet
        Dim M As Excel.Worksheet, r As Excel.Range
        Dim lCols As Integer
        oAddBook = oEXA.ActiveWorkbook
        For Each osht In oAddBook.Worksheets
            If osht.Name = "Master" Then
                MsgBox("There is a worksheet called as 'Master'." & vbCrLf _
                        & "Please remove or rename this worksheet since 'Master' would be" _
                        & "the name of the result worksheet of this process.", MsgBoxStyle.Exclamation, "Error")
                ToggleStuff(True)
                Exit Sub
            End If
        Next
        oEXA.ScreenUpdating = False 'disable screen updating
        ' Master is added after the last worksheet, so the loop below stops when it reaches it.
        M = oAddBook.Worksheets.Add(After:=oAddBook.Worksheets(oAddBook.Worksheets.Count))
        M.Name = "Master"
        osht = oAddBook.Worksheets(1)
        ' The column count comes from row 1 of the first worksheet, found by searching left from
        ' column 255; headers in A1:D1 give 4. Every sheet's data is cut to this width.
        lCols = osht.Cells(1, 255).End(Excel.XlDirection.xlToLeft).Column
        With M.Cells(1, 1).Resize(1, lCols)
            .Value = osht.Cells(1, 1).Resize(1, lCols).Value
            .Font.Bold = True
        End With
        For Each osht In oAddBook.Worksheets
            If osht.Name = M.Name Then Exit For 'omit the last sheet => Master
            ' Data runs from row 2 down to the last filled cell in column A.
            r = osht.Range(osht.Cells(2, 1), osht.Cells(65536, 1).End(Excel.XlDirection.xlUp).Resize(, lCols))
            ' 65536 is the row limit of the 97-2003 format. Each block goes below the last filled
            ' cell in column A of Master. A sheet with nothing below its header gives a range
            ' from row 1, which is skipped.
            If r.Row > 1 Then M.Cells(65536, 1).End(Excel.XlDirection.xlUp).Offset(1).Resize(r.Rows.Count, r.Columns.Count).Value = r.Value
        Next
        M.Columns.AutoFit()
        oAddBook = Nothing : osht = Nothing : M = Nothing : r = Nothing
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    Public Shared Sub oXL_ProtectAll()
        On Error Resume Next
        Dim sPass As String, osht As Excel.Worksheet
        sPass = InputBox("Enter your password to protect all worksheets", "Password Input") 'ask for password
        For Each osht In oEXA.ActiveWorkbook.Worksheets
            ' The same password goes on every worksheet, and any sheet that fails is passed over
            ' silently.
            osht.Protect(Password:=sPass)

        Next
        osht = Nothing
        On Error GoTo 0
    End Sub

    Public Shared Sub oXL_UnProtectAll()
        On Error Resume Next
        Dim sPass As String, osht As Excel.Worksheet
        sPass = InputBox("Enter your password to unprotect all worksheets", "Password Input") 'ask for password

        On Error Resume Next
        For Each osht In oEXA.ActiveWorkbook.Worksheets
            osht.Unprotect(sPass)
        Next

        ' Err keeps the last failure from the loop, so one wrong password shows this message even
        ' though sheets that matched were still unprotected.
        If Err.Number Then
            MsgBox("You have entered an incorrect password. All worksheets could not be unprotected.", MsgBoxStyle.Critical, "Incorrect Password")
        End If

        osht = Nothing
        On Error GoTo 0
    End Sub
    Public Shared Sub oXL_SaveSelectedSheets()
        'Save selected sheets as workbook
        On Error Resume Next
        Dim osht As Excel.Worksheet
        Dim name As Excel.Name
        osht = Nothing
        If MsgBox("Copy specific sheets to a new workbook" & Chr(13) & "New sheets will be pasted as values, named ranges removed", MsgBoxStyle.YesNo, "NewCopy") = MsgBoxResult.No Then
            Exit Sub
        End If
        With oEXA
            On Error GoTo NoSelectedSheets
            ' Copying the selected sheets without a destination creates a new active workbook; an
            ' error here jumps to NoSelectedSheets.
            .ActiveWindow.SelectedSheets.Copy()
            ' Resets error handling, so failures after the copy raise errors instead of jumping to
            ' the label.
            On Error GoTo 0
            For Each osht In oEXA.ActiveWorkbook.Worksheets
                osht.Cells.Copy()
                ' Pasting the sheet's own cells back as values replaces every formula with its
                ' current result.
                osht.Range("A1").PasteSpecial(Paste:=Excel.XlPasteType.xlPasteValues, Operation:=Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone)
                osht.Cells.Hyperlinks.Delete()
                .CutCopyMode = False 'disable cell marquee
                osht.Cells(1, 1).Select()
                osht.Activate()
            Next
            osht.Cells(1, 1).Select()
            ' Removes every defined name from the copy, so no named range points back into the
            ' source.
            For Each name In oEXA.ActiveWorkbook.Names
                name.Delete()
            Next
            ' Cancel returns False, and then the copy is closed unsaved.
            Dim fName As Object = oEXA.GetSaveAsFilename(, "MS Excel Files (97-2003) (*.xls), *.xls")
            If Not TypeOf fName Is Boolean Then .ActiveWorkbook.SaveCopyAs(fName)
            ' The copy is saved only through SaveCopyAs and is then closed unsaved, which leaves
            ' the source workbook active.
            .ActiveWorkbook.Close(False)
            .ScreenUpdating = True
        End With
        osht = Nothing : name = Nothing
        ToggleStuff(True)
        Exit Sub
NoSelectedSheets:
        ToggleStuff(True)
        MsgBox("Specified sheets do not exist within this workbook")
        On Error GoTo 0
    End Sub

End Class
