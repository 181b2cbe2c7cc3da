' Ribbon handlers that act on the active sheet through oEXA, in two groups. The selection routines
' walk one collection (hyperlinks, comments or the used range's cells), union every matching cell
' into one range and select it. A match is a shared trait, or a font or fill colour index equal to
' the active cell's. The insert routines scan the current selection for a start date with an end
' date in the next column and write a span two columns to the right. Each insert routine calls
' ToggleStuff(False) before CheckSelection and ToggleStuff(True) after its loop. Every routine
' runs under On Error Resume Next, so a failing statement is skipped rather than raised.
Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Forms
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop


Partial Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddIn

#Region "Select Cells RibbonGroup"
    ''' <summary>
    ''' The bFirst flag seeds oRng with the first hyperlink's range and unions each later one, so
    ''' links in A1 and C3 leave A1 and C3 selected together; with no hyperlinks the Count test
    ''' skips the Select and the selection stays as it was.
    ''' </summary>
    Public Shared Sub oXL_SelectHyperlinkedCells()
        Dim bFirst As Boolean
        Dim oHL As Excel.Hyperlink
        Dim oRng As Excel.Range = Nothing
        Dim oWS As Excel.Worksheet = oEXA.ActiveSheet
        ' From here a failing Union or Select is skipped and execution carries on with the next
        ' statement.
        On Error Resume Next
        bFirst = True
        If oWS.Hyperlinks.Count > 0 Then
            For Each oHL In oWS.Hyperlinks
                If bFirst Then
                    oRng = oHL.Range
                    bFirst = False
                Else
                    oRng = oEXA.Union(oRng, oHL.Range)
                End If
            Next
            oRng.Select()
        End If
        oWS = Nothing
        oRng = Nothing
        oHL = Nothing
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Each comment's Parent is the cell it is attached to, and a Nothing check replaces the
    ''' first-item flag; with no comments oRng stays Nothing and nothing is selected.
    ''' </summary>
    Public Shared Sub oXL_SelectedCommentedCells()
        Dim oCmt As Excel.Comment
        Dim oRng As Excel.Range = Nothing
        Dim oWS As Excel.Worksheet = oEXA.ActiveSheet
        On Error Resume Next
        For Each oCmt In oWS.Comments
            If oRng Is Nothing Then
                oRng = oCmt.Parent
            Else
                oRng = oEXA.Union(oRng, oCmt.Parent)
            End If
        Next
        If Not oRng Is Nothing Then
            oRng.Select()
        End If
        oWS = Nothing
        oRng = Nothing
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Reads the active cell's font ColorIndex once and compares each used-range cell against it,
    ''' so if the active cell has ColorIndex 3, every cell with ColorIndex 3 is selected, the active
    ''' cell included when it lies in the used range.
    ''' </summary>
    Public Shared Sub oXL_SelectActiveFontColorCells()
        Dim iClr As Integer
        Dim oCLL As Excel.Range = Nothing
        Dim oRng As Excel.Range = Nothing
        Dim oWS As Excel.Worksheet = oEXA.ActiveSheet
        On Error Resume Next
        iClr = oEXA.ActiveCell.Font.ColorIndex
        ' Visits cells one by one, so run time grows with the used range's size.
        For Each oCLL In oWS.UsedRange.Cells
            If oCLL.Font.ColorIndex = iClr Then
                If oRng Is Nothing Then
                    oRng = oCLL
                Else
                    oRng = oEXA.Union(oRng, oCLL)
                End If
            End If
        Next
        If Not oRng Is Nothing Then
            oRng.Select()
        End If
        oWS = Nothing
        oCLL = Nothing
        oRng = Nothing
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Same scan as the font version, but compares the fill (Interior) colour index of the active
    ''' cell with each cell's.
    ''' </summary>
    Public Shared Sub oXL_SelectActiveInteriorColorCells()
        Dim iClr As Integer
        Dim oCLL As Excel.Range = Nothing
        Dim oRng As Excel.Range = Nothing
        Dim oWS As Excel.Worksheet = oEXA.ActiveSheet
        On Error Resume Next
        iClr = oEXA.ActiveCell.Interior.ColorIndex
        For Each oCLL In oWS.UsedRange.Cells
            If oCLL.Interior.ColorIndex = iClr Then
                If oRng Is Nothing Then
                    oRng = oCLL
                Else
                    oRng = oEXA.Union(oRng, oCLL)
                End If
            End If
        Next
        If Not oRng Is Nothing Then
            oRng.Select()
        End If
        oWS = Nothing
        oCLL = Nothing
        oRng = Nothing
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Collects used-range cells whose Font.Bold is True into one union and selects it, leaving the
    ''' selection alone when none match.
    ''' </summary>
    Public Shared Sub oXL_SelectBoldCells()
        Dim oCLL As Excel.Range = Nothing
        Dim oRng As Excel.Range = Nothing
        Dim oWS As Excel.Worksheet = oEXA.ActiveSheet
        On Error Resume Next
        For Each oCLL In oWS.UsedRange.Cells
            If oCLL.Font.Bold = True Then
                If oRng Is Nothing Then
                    oRng = oCLL
                Else
                    oRng = oEXA.Union(oRng, oCLL)
                End If
            End If
        Next
        If Not oRng Is Nothing Then
            oRng.Select()
        End If
        oWS = Nothing
        oCLL = Nothing
        oRng = Nothing
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Same pattern as the bold routine, testing Font.Italic instead.
    ''' </summary>
    Public Shared Sub oXL_SelectItalicCells()
        Dim oCLL As Excel.Range = Nothing
        Dim oRng As Excel.Range = Nothing
        Dim oWS As Excel.Worksheet = oEXA.ActiveSheet
        On Error Resume Next
        For Each oCLL In oWS.UsedRange.Cells
            If oCLL.Font.Italic = True Then
                If oRng Is Nothing Then
                    oRng = oCLL
                Else
                    oRng = oEXA.Union(oRng, oCLL)
                End If
            End If
        Next
        If Not oRng Is Nothing Then
            oRng.Select()
        End If
        oWS = Nothing
        oCLL = Nothing
        oRng = Nothing
        On Error GoTo 0
    End Sub
    Public Shared Sub oXL_SelectUnderlinedCells()
        Dim oCLL As Excel.Range = Nothing
        Dim oRng As Excel.Range = Nothing
        Dim oWS As Excel.Worksheet = oEXA.ActiveSheet
        On Error Resume Next
        For Each oCLL In oWS.UsedRange.Cells
            ' Any style other than none matches, so single, double and accounting underlines are
            ' all selected.
            If oCLL.Font.Underline <> Excel.XlUnderlineStyle.xlUnderlineStyleNone Then
                If oRng Is Nothing Then
                    oRng = oCLL
                Else
                    oRng = oEXA.Union(oRng, oCLL)
                End If
            End If
        Next
        If Not oRng Is Nothing Then
            oRng.Select()
        End If
        oWS = Nothing
        oCLL = Nothing
        oRng = Nothing
        On Error GoTo 0
    End Sub
    Public Shared Sub oXL_SelectLimitedTextLengthCells()
        Dim iLen As Integer
        Dim oCLL As Excel.Range = Nothing
        Dim oRng As Excel.Range = Nothing
        Dim oWS As Excel.Worksheet = oEXA.ActiveSheet
        On Error Resume Next
        ' The reply is converted to Integer; on Cancel or non-numeric text the conversion fails,
        ' the assignment is skipped and iLen keeps its default 0.
        iLen = InputBox("Please provide the required text length of cells to be selected.", "Select by Text Length.")
        For Each oCLL In oWS.UsedRange.Cells
            ' Text is the displayed string, so formatting counts: 0.5 shown as 50% has length 3,
            ' and when iLen is 0 the blank cells in the used range are the ones that match.
            If Len(oCLL.Text) = iLen Then
                If oRng Is Nothing Then
                    oRng = oCLL
                Else
                    oRng = oEXA.Union(oRng, oCLL)
                End If
            End If
        Next
        If Not oRng Is Nothing Then
            oRng.Select()
        End If
        oWS = Nothing
        oCLL = Nothing
        oRng = Nothing
        On Error GoTo 0
    End Sub
#End Region

#Region "Insert RibbonGroup"
    ''' <summary>
    ''' For each selected cell, writes BusinessDateDiff of the cell and its right neighbour, plus
    ''' one, into the cell two columns right.
    ''' </summary>
    Public Shared Sub oXL_CalculateBusinessDays()
        'disable events to avoid worksheet change event handler execution
        On Error Resume Next
        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbCrLf & _
                   "large amount of rows in Excel 2007. Please select limited data" & vbCrLf & _
                   " and reapply the operation.")
            Exit Sub
        End If

        Dim oRng1 As Excel.Range
        Dim oRng As Excel.Range
        Dim oWS As Excel.Worksheet = oEXA.ActiveSheet
        ' Selection is whatever is currently selected; only its Cells are iterated, so each
        ' selected cell is treated as a possible start date.
        oRng = oWS.Cells.Application.Selection
        For Each oRng1 In oRng.Cells
            ' And evaluates all three tests; a cell only qualifies when it and its right neighbour
            ' hold dates and the target two columns over is empty, so existing results are never
            ' overwritten.
            If IsDate(oRng1.Value) And IsDate(oRng1.Offset(0, 1).Value) And Len(oRng1.Offset(0, 2).Value) = 0 Then
                oRng1.Offset(0, 2).Value = BusinessDateDiff(oRng1.Value, oRng1.Offset(0, 1).Value) + 1
            End If
        Next
        oWS = Nothing
        oRng1 = Nothing
        oRng = Nothing

        'enable events
        ToggleStuff(True)
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Same layout as the business-day routine, but counts calendar days.
    ''' </summary>
    Public Shared Sub oXL_CalculateTotalDays()
        'disable events to avoid worksheet change event handler execution
        On Error Resume Next
        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbCrLf & _
                   "large amount of rows in Excel 2007. Please select limited data" & vbCrLf & _
                   " and reapply the operation.")
            Exit Sub
        End If

        Dim oRng1 As Excel.Range
        Dim oRng As Excel.Range
        Dim oWS As Excel.Worksheet = oEXA.ActiveSheet
        oRng = oWS.Cells.Application.Selection
        For Each oRng1 In oRng.Cells
            If IsDate(oRng1.Value) And IsDate(oRng1.Offset(0, 1).Value) And Len(oRng1.Offset(0, 2).Value) = 0 Then
                ' The "d" interval ignores the week settings; 1 Jan to 3 Jan gives 2, and adding
                ' one makes it 3, counting both ends.
                oRng1.Offset(0, 2).Value = DateDiff("d", oRng1.Value, oRng1.Offset(0, 1).Value, FirstDayOfWeek.Monday, FirstWeekOfYear.Jan1) + 1
            End If
        Next
        oWS = Nothing
        oRng1 = Nothing
        oRng = Nothing

        'enable events
        ToggleStuff(True)
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Same layout, counting week boundaries between the two dates.
    ''' </summary>
    Public Shared Sub oXL_CalculateWeekDifferences()
        'disable events to avoid worksheet change event handler execution
        On Error Resume Next
        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbCrLf & _
                   "large amount of rows in Excel 2007. Please select limited data" & vbCrLf & _
                   " and reapply the operation.")
            Exit Sub
        End If
        Dim oRng1 As Excel.Range
        Dim oRng As Excel.Range
        Dim oWS As Excel.Worksheet = oEXA.ActiveSheet
        oRng = oWS.Cells.Application.Selection
        For Each oRng1 In oRng.Cells
            If IsDate(oRng1.Value) And IsDate(oRng1.Offset(0, 1).Value) And Len(oRng1.Offset(0, 2).Value) = 0 Then
                ' With Monday as first day, "ww" counts Mondays crossed: Friday to the following
                ' Monday gives 1 plus one, 2, while Monday to Sunday of the same week gives 0 plus
                ' one, 1.
                oRng1.Offset(0, 2).Value = DateDiff("ww", oRng1.Value, oRng1.Offset(0, 1).Value, FirstDayOfWeek.Monday, FirstWeekOfYear.Jan1) + 1
            End If
        Next
        oWS = Nothing
        oRng1 = Nothing
        oRng = Nothing

        'enable events
        ToggleStuff(True)
        On Error GoTo 0
    End Sub
    ''' <summary>
    ''' Same layout, counting month boundaries between the two dates.
    ''' </summary>
    Public Shared Sub oXL_CalculateTotalMonths()
        'disable events to avoid worksheet change event handler execution
        On Error Resume Next
        ToggleStuff(False)
        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbCrLf & _
                   "large amount of rows in Excel 2007. Please select limited data" & vbCrLf & _
                   " and reapply the operation.")
            Exit Sub
        End If
        Dim oRng1 As Excel.Range
        Dim oRng As Excel.Range
        Dim oWS As Excel.Worksheet = oEXA.ActiveSheet
        oRng = oWS.Cells.Application.Selection
        For Each oRng1 In oRng.Cells
            If IsDate(oRng1.Value) And IsDate(oRng1.Offset(0, 1).Value) And Len(oRng1.Offset(0, 2).Value) = 0 Then
                ' The "m" interval counts month changes regardless of day, so 31 Jan to 1 Feb
                ' gives 1 plus one, 2, and 1 Jan to 31 Jan gives 0 plus one, 1.
                oRng1.Offset(0, 2).Value = DateDiff("m", oRng1.Value, oRng1.Offset(0, 1).Value, FirstDayOfWeek.Monday, FirstWeekOfYear.Jan1) + 1
            End If
        Next
        oWS = Nothing
        oRng1 = Nothing
        oRng = Nothing

        'enable events
        ToggleStuff(True)
        On Error GoTo 0
    End Sub
#End Region

End Class
