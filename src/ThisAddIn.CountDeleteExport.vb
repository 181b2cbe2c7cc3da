' Adds Excel commands that work on the active sheet or workbook through the shared application
' object oEXA. They count duplicates, selected cells and coloured cells, save a range as a GIF
' picture, strip VBA code, formulas, links or hyperlinks, close or save workbooks, and copy every
' worksheet into a new Word document. Most commands call ToggleStuff(False) before their work and
' ToggleStuff(True) after it. Two of them first check CheckSelection. Most suppress errors with On
' Error Resume Next, so a failing step is skipped and the code goes on.
Imports System.Windows.Forms
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports Microsoft.VisualBasic
Imports Excel = Microsoft.Office.Interop.Excel
Imports Word = Microsoft.Office.Interop.Word
Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Forms.MessageBox


Partial Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddIn

    ''' <summary>
    ''' Counts each non-empty cell of the selection whose exact, case-sensitive value also appears
    ''' in another selected cell, and tallies how often each value occurs. Example: for cells A, A,
    ''' B, both A cells find a match, so the total is 2. B finds none and is stored with count 1.
    ''' The report shows "A:2".
    ''' </summary>
    Public Shared Sub oXL_CountDuplicates()
        Dim rCell As Object
        Dim rngCurrentCell As Excel.Range = Nothing
        Dim rDupes As Excel.Range = Nothing
        Dim iDupeCount As Integer
        Dim rFound As Excel.Range
        Dim oActiveSheet As Excel.Worksheet = oEXA.ActiveSheet
        Dim selectedrng As Excel.Range = oActiveSheet.Cells.Application.Selection
        ' These two arrays run in parallel with 501 slots each (0 to 500): iItems(i) holds a
        ' distinct value and aCount(i) holds how many times it was seen.
        Dim iItems(500) As String
        Dim aCount(500) As Integer
        Dim bnew As Boolean = False
        Dim i As Integer
        ToggleStuff(False)
        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " _
                   & vbCrLf & "large amount of rows in Excel 2007. Please select limited data" & vbCrLf & " and reapply the operation.")
            Exit Sub
        End If
        If selectedrng.Cells.Count > 1 Then
            ' Every cell is compared with every other cell, so the work grows with the square of
            ' the selection size.
            For Each rngCurrentCell In selectedrng.Cells
                If Len(rngCurrentCell.Value) <> 0 Then
                    For Each rCell In selectedrng.Cells
                        ' Intersect returns Nothing only when rCell is not the current cell, so
                        ' rDupes ends up as the union of all the other selected cells.
                        If oEXA.Intersect(rngCurrentCell, rCell) Is Nothing Then
                            If rDupes Is Nothing Then
                                rDupes = rCell
                            Else
                                rDupes = oEXA.Union(rCell, rDupes)
                            End If
                        End If
                    Next rCell

                    ' xlWhole with xlValues matches the full displayed value, not part of it and
                    ' not the formula text; MatchCase makes "a" and "A" different.
                    rFound = rDupes.Find(What:=rngCurrentCell.Value, LookAt:=Excel.XlLookAt.xlWhole, LookIn:=Excel.XlFindLookIn.xlValues, SearchDirection:=Excel.XlSearchDirection.xlNext, MatchCase:=True)

                    If Not rFound Is Nothing Then
                        For i = 0 To 500
                            ' A value already in the tally has its count raised, and bnew = True
                            ' stops a second slot being created for it.
                            If iItems(i) = CStr(rngCurrentCell.Value) Then
                                aCount(i) += 1
                                bnew = True
                                Exit For
                            End If
                        Next i
                        ' iDupeCount grows once per cell that has a match, so a value occurring
                        ' three times adds 3, not 2.
                        iDupeCount += 1
                    End If
                    ' This runs when the value had no match elsewhere or was not yet in the tally.
                    ' It stores the value in the first empty slot with count 1, so later
                    ' occurrences raise it to the true occurrence count.
                    If bnew = False Then
                        For i = 0 To 500
                            If iItems(i) = "" Then
                                iItems(i) = rngCurrentCell.Value
                                aCount(i) = 1
                                Exit For
                            End If
                        Next i
                    End If
                End If
                ' Both are reset for each cell, because the union and the flag belong to one cell
                ' only.
                rDupes = Nothing
                bnew = False
            Next rngCurrentCell
            Dim strmsg As String
            strmsg = "Total " & CStr(iDupeCount) & " Duplicates found as shown below:" & vbCrLf
            For i = 0 To 500
                ' Values with count 1 occurred once and are left out of the report.
                If iItems(i) <> "" And aCount(i) <> 1 Then
                    strmsg = strmsg & vbCrLf & iItems(i) & ":" & CStr(aCount(i))
                End If
            Next i
            MsgBox(strmsg)
        Else
            Exit Sub
        End If
        rngCurrentCell = Nothing
        rFound = Nothing
        rDupes = Nothing
        oActiveSheet = Nothing
        selectedrng = Nothing
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Selects every used cell whose trimmed value equals the active cell's value, then reports the
    ''' size of the resulting selection.
    ''' </summary>
    Public Shared Sub oXL_CountDuplicatesofActiveCell()
        Dim rDupes As Excel.Range = Nothing
        Dim rCell As Excel.Range = Nothing
        Dim sValue As String
        Dim rngCurrentCell As Excel.Range
        Dim oActiveSheet As Excel.Worksheet = oEXA.ActiveSheet
        On Error Resume Next
        sValue = oEXA.ActiveCell.Value
        For Each rCell In oActiveSheet.UsedRange.Cells
            ' Only the scanned cell's value is trimmed; the active cell's value is compared as it
            ' stands.
            If Trim(rCell.Value) = sValue Then
                If rDupes Is Nothing Then
                    rDupes = rCell
                Else
                    rDupes = oEXA.Union(rDupes, rCell)
                End If
            End If
        Next rCell

        If Not rDupes Is Nothing Then
            ' When no cell matched, the selection is left as it was, and the count below is taken
            ' from it.
            rDupes.Select()
        End If
        rngCurrentCell = oActiveSheet.Cells.Application.Selection
        MsgBox(CStr(rngCurrentCell.Cells.Count) & " duplicate cells found.")
        On Error GoTo 0
    End Sub

    Public Shared Sub oXL_CountSelectedCells()
        Dim iCount As Integer
        Dim oActiveSheet As Excel.Worksheet = oEXA.ActiveSheet
        Dim rngCurrentCell As Excel.Range
        Dim selectedrng As Excel.Range = oActiveSheet.Cells.Application.Selection
        On Error Resume Next

        ToggleStuff(False)
        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " _
                  & vbCrLf & "large amount of rows(1048576) in Excel 2007. Please select limited data" & vbCrLf _
                  & " and reapply the operation.")
            Exit Sub
        End If
        ' The cells are counted by walking them one by one; the total is then shown to the user.
        For Each rngCurrentCell In selectedrng.Cells
            iCount += 1
        Next rngCurrentCell
        MsgBox(CStr(iCount) & " cells selected.")
        oActiveSheet = Nothing
        selectedrng = Nothing
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Counts non-empty used cells whose font colour is not automatic; the fill colour is not
    ''' checked.
    ''' </summary>
    Public Shared Sub oXL_CountColoredCells()
        Dim iCount As Integer
        Dim rng1 As Excel.Range = Nothing
        Dim oActiveSheet As Excel.Worksheet = oEXA.ActiveSheet
        iCount = 0
        On Error Resume Next
        ToggleStuff(False)
        For Each rng1 In oActiveSheet.UsedRange.Cells
            ' Both conditions are evaluated because And does not short-circuit.
            If rng1.Font.ColorIndex <> Excel.XlColorIndex.xlColorIndexAutomatic And Len(rng1.Value) > 0 Then
                iCount = iCount + 1
            End If
        Next rng1
        MsgBox(CStr(iCount) & " Colored cells found.")
        rng1 = Nothing
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' The range becomes a picture, is pasted as a bitmap, and is copied again into a new chart
    ''' slightly larger than the bitmap. The chart is exported to the chosen file, then the chart
    ''' and the bitmap are deleted.
    ''' </summary>
    Public Shared Sub oXL_SaveRangeAsGif()
        Dim bpaste
        Dim oActiveSheet As Excel.Worksheet = oEXA.ActiveSheet
        Dim selectedrng As Excel.Range = oActiveSheet.Cells.Application.Selection
        Dim rngaddress As Excel.Range
        Dim oChart As Excel.Chart
        On Error Resume Next
        ToggleStuff(False)
        ' Input type 8 makes the box return a Range, prefilled with the current selection's
        ' address. On Cancel, False cannot be assigned to a Range, the error is skipped, and
        ' rngaddress stays Nothing.
        rngaddress = oEXA.InputBox("Select the range to copy / Saveas", "Selection Save", selectedrng.Address, , , , , 8)
        If rngaddress Is Nothing Then
            ToggleStuff(True)
            Exit Sub
        End If
        rngaddress.CopyPicture(Appearance:=Excel.XlPictureAppearance.xlScreen, format:=Excel.XlCopyPictureFormat.xlPicture)
        oEXA.ActiveSheet.PasteSpecial(Format:="Bitmap")
        bpaste = oActiveSheet.Cells.Application.Selection
        With bpaste
            .CopyPicture(Excel.XlPictureAppearance.xlScreen, 1)
            ' The extra 8 points on each side leave room for the chart's border around the pasted
            ' picture.
            oChart = oEXA.ActiveSheet.ChartObjects.Add(1, 1, .Width + 8, .Height + 8).Chart
        End With
        With oChart
            .Paste()
            ' Cancel returns False, and then no file is written.
            Dim fName As Object = oEXA.GetSaveAsFilename(, "Image File (*.gif), *.gif")
            If Not TypeOf fName Is Boolean Then .Export(CStr(fName))
            ' Parent is the chart's container object, so this removes the temporary chart from the
            ' sheet.
            .Parent.Delete()
        End With
        ' The bitmap pasted earlier on the sheet is removed so only the exported file remains.
        bpaste.Delete()
        rngaddress = Nothing
        bpaste = Nothing
        oChart = Nothing
        oActiveSheet = Nothing
        selectedrng = Nothing
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Clears every VBA component of the active workbook. Sheet and workbook document modules
    ''' cannot be removed, so only their code lines are deleted, and all other components are
    ''' removed. Any error jumps to the message about trusting access to the VBA project.
    ''' </summary>
    Public Shared Sub oXL_DeleteAllVBACode()
        Dim vbCode As Microsoft.Vbe.Interop.CodeModule
        Dim objComponent As Microsoft.Vbe.Interop.VBComponent
        On Error GoTo nextlevel

        With oEXA.ActiveWorkbook.VBProject
            For Each objComponent In .VBComponents
                If objComponent.Type = Microsoft.Vbe.Interop.vbext_ComponentType.vbext_ct_Document Then
                    vbCode = objComponent.CodeModule
                    With vbCode
                        .DeleteLines(1, .CountOfLines)
                    End With
                Else
                    .VBComponents.Remove(objComponent)
                End If
            Next
        End With
        Exit Sub
nextlevel:
        MsgBox("Go to Developer Tab --> Macro Security and enable ""Trust access to VBA project object model."" and then try again.")
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Copies all cells of the active sheet and pastes them back as values. This replaces every
    ''' formula, including external links, with its current result. The user must confirm with Yes
    ''' first.
    ''' </summary>
    Public Shared Sub oXL_DeleteExternalLinks()
        On Error Resume Next
        Dim Choice As MsgBoxResult
        Dim selectedrng As Excel.Range = Nothing
        Dim oActiveSheet As Excel.Worksheet = oEXA.ActiveSheet

        ToggleStuff(False)
        Choice = MsgBox("CAUTION: Every single link and formula on this " & vbLf & "sheet will be deleted - Do you still want to proceed?", MsgBoxStyle.YesNo, "Delete All Links?")
        If Choice = MsgBoxResult.No Then
            ToggleStuff(True)
            Exit Sub
        End If
        With oActiveSheet.Cells
            .Select()
            .Copy()

            selectedrng = oActiveSheet.Cells.Application.Selection
            selectedrng.PasteSpecial(Excel.XlPasteType.xlPasteValues, Excel.XlPasteSpecialOperation.xlPasteSpecialOperationNone)
            ' Turning CutCopyMode off ends the copy state after the paste.
            oEXA.CutCopyMode = False
        End With
        ' Selecting A1 replaces the whole-sheet selection left by the paste.
        oActiveSheet.Range("A1").Select()
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    Public Shared Sub oXL_DeleteHyperLinks()
        On Error Resume Next
        ToggleStuff(False)
        ' The count is read before the deletion so the message reports how many hyperlinks are
        ' removed.
        MsgBox("Deleted " & oEXA.ActiveSheet.Cells.Hyperlinks.count & " Hyperlinks.")
        oEXA.ActiveSheet.Cells.Hyperlinks.Delete()
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Closes each open workbook whose Saved flag is True; workbooks with unsaved changes stay
    ''' open.
    ''' </summary>
    Public Shared Sub oXL_CloseSavedFiles()
        ToggleStuff(False)
        On Error Resume Next
        Dim thisworkbook As Excel.Workbook
        For Each thisworkbook In oEXA.Workbooks
            If thisworkbook.Saved = True Then
                thisworkbook.Close()
            End If
        Next
        thisworkbook = Nothing
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    Public Shared Sub oXL_ForceSave()
        On Error Resume Next
        ToggleStuff(False)
        ' Events are off during the save, so workbook event handlers do not run for it.
        oEXA.EnableEvents = False
        oEXA.ActiveWorkbook.Save()
        oEXA.EnableEvents = True
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Starts a new Word instance and document, then adds each worksheet's name, a new paragraph
    ''' and its pasted used range in turn. A page break follows every sheet except the last.
    ''' </summary>
    Public Shared Sub oXL_CopyWorksheetsToWord()
        Dim oDoc As Word.Document
        Dim sht As Excel.Worksheet
        Dim mRange As Word.Range
        On Error Resume Next
        oEXA.ScreenUpdating = False
        oEXA.StatusBar = "Creating new document..."
        Dim oWord As New Word.Application
        With oWord
            oDoc = .Documents.Add
            For Each sht In oEXA.ActiveWorkbook.Worksheets
                oEXA.StatusBar = "Copying data from " & sht.Name & "..."
                sht.UsedRange.Copy()

                ' Each insert goes after the document's current last paragraph, so the content
                ' builds in order.
                oDoc.Paragraphs(oDoc.Paragraphs.Count).Range.InsertParagraphAfter()

                oDoc.Paragraphs(oDoc.Paragraphs.Count).Range.Text = sht.Name

                oDoc.Paragraphs(oDoc.Paragraphs.Count).Range.InsertParagraphAfter()

                oDoc.Paragraphs(oDoc.Paragraphs.Count).Range.Paste()
                oEXA.CutCopyMode = False
                oDoc.Paragraphs(oDoc.Paragraphs.Count).Range.InsertParagraphAfter()

                ' The sheet's name is compared with the last sheet of the active workbook; a match
                ' means no page break is added.
                If Not sht.Name = oEXA.Worksheets(oEXA.Worksheets.Count).Name Then

                    mRange = oDoc.Paragraphs(oDoc.Paragraphs.Count).Range

                    mRange.InsertParagraphBefore()

                    mRange.Collapse(Word.WdCollapseDirection.wdCollapseEnd)

                    mRange.InsertBreak(Word.WdBreakType.wdPageBreak)

                    mRange = Nothing

                End If

            Next
            sht = Nothing
            oEXA.StatusBar = "Cleaning up..."
            ' The view type is set on the active pane or on the window, depending on whether the
            ' window is split.
            With oWord.ActiveWindow
                If .View.SplitSpecial = Word.WdSpecialPane.wdPaneNone Then
                    .ActivePane.View.Type = Word.WdViewType.wdNormalView
                Else
                    .View.Type = Word.WdViewType.wdNormalView
                End If
            End With
            oDoc = Nothing
            .Visible = True
        End With
        oWord = Nothing
        ' Setting StatusBar to False gives the status bar back to Excel's own messages.
        oEXA.StatusBar = False
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

End Class
