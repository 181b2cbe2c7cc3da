' Commands for the active worksheet that delete blank rows or empty columns, insert blank rows and
' build selections. Most commands scan the sheet's UsedRange. Most of the selection commands grow
' a single range with Union from each cell that passes a test, and select it only when at least
' one cell matched. Several commands wrap their work in ToggleStuff(False) and ToggleStuff(True).
' The deleting and inserting commands use On Error GoTo to reach the closing call, while the
' selection commands use On Error Resume Next, so a failing cell is skipped rather than ending the
' scan.
Imports System
Imports System.IO.Compression
Imports System.IO.FileStream
Imports System.IO.FileMode

Imports Excel = Microsoft.Office.Interop.Excel
Imports Microsoft.Office
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports Microsoft.VisualBasic.FileIO
Imports Microsoft.VisualStudio.Tools.Office
Imports Microsoft.VisualStudio.Tools.Applications
Imports System.Security
Imports System.Resources

Partial Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddIn

    ''' <summary>
    ''' Reads the row bounds of UsedRange once, before any delete. For example, UsedRange B3:D10
    ''' gives .Row 3 and .Rows.Count 8, so the loop runs from row 10 down to row 3.
    ''' </summary>
    Public Shared Sub oXL_DeleteBlankRows2()
        Dim oX As Excel.Worksheet
        oX = oEXA.ActiveSheet
        ToggleStuff(False)
        ' Any error jumps to the label, so ToggleStuff(True) still runs after a failed delete.
        On Error GoTo Done_Delete_Blank_Rows

        Dim intRow As Integer
        With oX.UsedRange
            ' Bottom up, so deleting a row never shifts a row that has not been checked yet. A row
            ' is blank when CountA finds no value in any of its cells.
            For intRow = .Row + .Rows.Count - 1 To .Row Step -1
                If oEXA.WorksheetFunction.CountA(oX.Rows(intRow)) = 0 Then oX.Rows(intRow).Delete()
            Next
        End With

        oX = Nothing
Done_Delete_Blank_Rows:
        ToggleStuff(True)
    End Sub

    ''' <summary>
    ''' Tests only three things per column: row 1, row 65536 and where End(xlUp) lands. Cells in
    ''' between are judged by that jump rather than read one by one.
    ''' </summary>
    Public Shared Sub oXL_DelEmptyCols()
        Dim oX As Excel.Worksheet
        oX = oEXA.ActiveSheet
        ToggleStuff(False)
        On Error GoTo Done_Delete_Empty_Columns

        Dim intCol As Integer
        With oX.UsedRange
            ' Runs right to left, so a deleted column never shifts a column that has not been
            ' tested yet. For UsedRange B2:E9 the start is 2 + 4 - 1 = 5, column E, and the loop
            ' goes down to column 1.
            For intCol = .Column + .Columns.Count - 1 To 1 Step -1
                ' A column counts as empty when row 65536 and row 1 are blank and End(xlUp) from
                ' row 65536 stops at row 1. For example, a value in C40 makes End(xlUp) from
                ' C65536 stop at row 40, so column C is kept.
                If Len(oX.Cells(65536, intCol).Value) = 0 And Len(oX.Cells(1, intCol).Value) = 0 AndAlso _
                    oX.Cells(65536, intCol).End(Excel.XlDirection.xlUp).Row = 1 Then oX.Columns(intCol).Delete
            Next
        End With

        oX = Nothing
Done_Delete_Empty_Columns:
        ToggleStuff(True)
    End Sub

    ''' <summary>
    ''' Asks for a row count and then works upward from the row just below the used range. Each pass
    ''' inserts that many entire rows at the active cell.
    ''' </summary>
    Public Shared Sub oXL_Insert_Multiple_Blank_Rows()
        Dim oX As Excel.Worksheet, oRange As Excel.Range
        Dim intColumn, intLastRow, Row_Number, RowCount As Integer

        oX = oEXA.ActiveSheet : oRange = oX.Cells.Application.Selection
        RowCount = 0

        ToggleStuff(False)
        On Error GoTo Done_Insert_Multiple_Blank_Rows

        With oX.UsedRange
            ' Both values are one past the used range. For example, UsedRange A1:C20 gives
            ' intLastRow 21 and intColumn 4, so the work starts at D21.
            intLastRow = .Row + .Rows.Count : intColumn = .Column + .Columns.Count
        End With
        ' The start row is captured before the Select below replaces the selection, because that
        ' row is the stopping point of the insert loop.
        Row_Number = oRange.Row
        oX.Cells(intLastRow, intColumn).Select()
        oRange = oX.Cells.Application.Selection

        With oRange
            ' RowCount starts at 0, so the prompt always appears at least once. It repeats until
            ' the count lies between 1 and 14.
            Do While Not (IsNumeric(RowCount) And RowCount < 15 And RowCount > 0)
                RowCount = InputBox("Please provide number of lines(<15) to be inserted.", "Insert Rows : Give number of Rows")
                If Not IsNumeric(RowCount) Then MsgBox("Only numeric value will be accepted.")
            Loop
        End With

        Do While oEXA.ActiveCell.Row > Row_Number
            For i As Integer = 1 To RowCount
                oEXA.ActiveCell.EntireRow.Insert(Excel.XlInsertShiftDirection.xlShiftDown)
            Next
            ' Moving the active cell up one row on each pass is what eventually brings it to
            ' Row_Number and ends the loop.
            oEXA.ActiveCell.Offset(-1, 0).Select()
        Loop

Done_Insert_Multiple_Blank_Rows:
        oX = Nothing : oRange = Nothing
        ToggleStuff(True)
    End Sub

    ''' <summary>
    ''' Collects every used cell whose row number is odd, then widens the result to whole rows. For
    ''' UsedRange B2:C5, rows 3 and 5 end up selected.
    ''' </summary>
    Public Shared Sub oXL_SelectAlternateOddRows()
        Dim oCell As Excel.Range = Nothing, oFinalRange As Excel.Range = Nothing
        Dim oX As Excel.Worksheet = oEXA.ActiveSheet
        On Error Resume Next
        ToggleStuff(False)

        For Each oCell In oX.UsedRange.Cells
            If oCell.Row Mod 2 = 1 Then
                If oFinalRange Is Nothing Then
                    oFinalRange = oCell
                Else
                    oFinalRange = oEXA.Union(oFinalRange, oCell)
                End If
            End If
        Next
        ' EntireRow stretches each collected cell across all columns, not just the used ones.
        If Not oFinalRange Is Nothing Then oFinalRange.EntireRow.Select()

        ToggleStuff(True)
        oX = Nothing : oCell = Nothing : oFinalRange = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Same scan as the odd-row command, but it keeps rows where Row Mod 2 is 0. For UsedRange
    ''' B2:C5 that means rows 2 and 4.
    ''' </summary>
    Public Shared Sub oXL_SelectAlternateEvenRows()
        Dim oCell As Excel.Range = Nothing, oFinalRange As Excel.Range = Nothing
        Dim oX As Excel.Worksheet = oEXA.ActiveSheet
        On Error Resume Next
        ToggleStuff(False)

        For Each oCell In oX.UsedRange.Cells
            If oCell.Row Mod 2 = 0 Then
                If oFinalRange Is Nothing Then
                    oFinalRange = oCell
                Else
                    oFinalRange = oEXA.Union(oFinalRange, oCell)
                End If
            End If
        Next
        If Not oFinalRange Is Nothing Then oFinalRange.EntireRow.Select()

        oX = Nothing : oCell = Nothing : oFinalRange = Nothing
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Column Mod 2 = 1 keeps columns A, C, E and so on. The matching cells are widened to whole
    ''' columns before they are selected.
    ''' </summary>
    Public Shared Sub oXL_SelectAlternateOddColumns()
        Dim oCell As Excel.Range = Nothing, oFinalRange As Excel.Range = Nothing
        Dim oX As Excel.Worksheet = oEXA.ActiveSheet
        On Error Resume Next
        ToggleStuff(False)

        For Each oCell In oX.UsedRange.Cells
            If oCell.Column Mod 2 = 1 Then
                If oFinalRange Is Nothing Then
                    oFinalRange = oCell
                Else
                    oFinalRange = oEXA.Union(oFinalRange, oCell)
                End If
            End If
        Next
        If Not oFinalRange Is Nothing Then oFinalRange.EntireColumn.Select()

        oX = Nothing : oCell = Nothing : oFinalRange = Nothing
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Column Mod 2 = 0 keeps columns B, D, F and so on. For UsedRange A1:E3 that means columns B
    ''' and D.
    ''' </summary>
    Public Shared Sub oXL_SelectAlternateEvenColumns()
        Dim oCell As Excel.Range = Nothing, oFinalRange As Excel.Range = Nothing
        Dim oX As Excel.Worksheet = oEXA.ActiveSheet
        On Error Resume Next
        ToggleStuff(False)

        For Each oCell In oX.UsedRange.Cells
            If oCell.Column Mod 2 = 0 Then
                If oFinalRange Is Nothing Then
                    oFinalRange = oCell
                Else
                    oFinalRange = oEXA.Union(oFinalRange, oCell)
                End If
            End If
        Next
        If Not oFinalRange Is Nothing Then oFinalRange.EntireColumn.Select()

        oX = Nothing : oCell = Nothing : oFinalRange = Nothing
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Builds the complement of the current selection inside the used range. Each used cell that
    ''' Intersect finds outside the selection is added through Union.
    ''' </summary>
    Public Shared Sub oXL_InvertSelection()
        Dim oCell As Excel.Range, oRange As Excel.Range, oSelection As Excel.Range, oNewRange As Excel.Range = Nothing, oOldRange As Excel.Range
        Dim oX As Excel.Worksheet
        oX = oEXA.ActiveSheet : oSelection = oX.Cells.Application.Selection
        On Error Resume Next
        ' Parent of the selection is its worksheet, so the used range comes from the sheet that
        ' holds the selection.
        oRange = oSelection.Parent.UsedRange

        oOldRange = oSelection
        If Not (oOldRange Is Nothing) Then
            For Each oCell In oRange.Cells
                If Not oEXA.Intersect(oCell, oOldRange) Is Nothing Then
                    'Do nothing
                Else
                    If oNewRange Is Nothing Then
                        oNewRange = oCell
                    Else
                        oNewRange = oEXA.Union(oNewRange, oCell)
                    End If
                End If
            Next
        End If
        ' If the selection already covers the whole used range, nothing is collected and the
        ' selection stays as it was.
        If Not oNewRange Is Nothing Then oNewRange.Select()
        oSelection = Nothing : oX = Nothing : oRange = Nothing : oOldRange = Nothing : oNewRange = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Widens the current selection to full rows. For example, B2:C3 becomes rows 2 and 3.
    ''' </summary>
    Public Shared Sub oXL_SelectEntireRow()
        Dim oRange As Excel.Range, oX As Excel.Worksheet
        oX = oEXA.ActiveSheet : oRange = oX.Cells.Application.Selection
        oRange.EntireRow.Select()

        oRange = Nothing : oX = Nothing
    End Sub

    ''' <summary>
    ''' Widens the current selection to full columns. For example, B2:C3 becomes columns B and C.
    ''' </summary>
    Public Shared Sub oXL_SelectEntireColumn()
        Dim oRange As Excel.Range, oX As Excel.Worksheet
        oX = oEXA.ActiveSheet : oRange = oX.Cells.Application.Selection
        oRange.EntireColumn.Select()

        oRange = Nothing : oX = Nothing
    End Sub

    ''' <summary>
    ''' Selects each used cell whose trimmed value equals the active cell's value read as a string.
    ''' </summary>
    Public Shared Sub oXL_SelectActiveCellValue()
        Dim oCell As Excel.Range, oFinalRange As Excel.Range = Nothing
        Dim sValue As String, oX As Excel.Worksheet = oEXA.ActiveSheet
        On Error Resume Next
        ToggleStuff(False)

        'Get the value of the active cell
        sValue = oEXA.ActiveCell.Value

        'Compare all other cells with this value
        For Each oCell In oX.UsedRange.Cells
            'Add this cell to the collection, if it matches
            If Trim(oCell.Value) = sValue Then
                If oFinalRange Is Nothing Then
                    oFinalRange = oCell
                Else
                    oFinalRange = oEXA.Union(oFinalRange, oCell)
                End If
            End If
        Next
        If Not oFinalRange Is Nothing Then oFinalRange.Select()
        ToggleStuff(True)

        oX = Nothing : oFinalRange = Nothing : sValue = Nothing : oCell = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Selects used cells that are blank or hold only spaces, since Trim reduces both to an empty
    ''' string.
    ''' </summary>
    Public Shared Sub oXL_SelectEmptyCells()
        Dim oCell As Excel.Range = Nothing, oFinalRange As Excel.Range = Nothing
        Dim oX As Excel.Worksheet = oEXA.ActiveSheet
        On Error Resume Next

        'Add all empty cells in the used range to the final selection
        For Each oCell In oX.UsedRange.Cells
            If Trim(oCell.Value) = "" Then
                If oFinalRange Is Nothing Then
                    oFinalRange = oCell
                Else
                    oFinalRange = oEXA.Union(oFinalRange, oCell)
                End If
            End If
        Next
        If Not oFinalRange Is Nothing Then oFinalRange.Select()
        oX = Nothing : oCell = Nothing : oFinalRange = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' The exact opposite of the empty-cell test. A cell holding only spaces is left out, because
    ''' Trim makes it empty.
    ''' </summary>
    Public Shared Sub oXL_SelectNonEmptyCells()
        Dim oCell As Excel.Range = Nothing, oFinalRange As Excel.Range = Nothing
        Dim oX As Excel.Worksheet = oEXA.ActiveSheet
        On Error Resume Next

        'Add all non-empty cells in the used range to the final selection
        For Each oCell In oX.UsedRange.Cells
            If Trim(oCell.Value) <> "" Then
                If oFinalRange Is Nothing Then
                    oFinalRange = oCell
                Else
                    oFinalRange = oEXA.Union(oFinalRange, oCell)
                End If
            End If
        Next
        If Not oFinalRange Is Nothing Then oFinalRange.Select()
        oX = Nothing : oCell = Nothing : oFinalRange = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Selects used cells whose Locked flag is True. In Excel, cells start out locked, so on a
    ''' sheet whose formatting was never changed, every used cell matches.
    ''' </summary>
    Public Shared Sub oXL_SelectProtectedCells()
        Dim oCell As Excel.Range = Nothing, oFinalRange As Excel.Range = Nothing
        Dim oX As Excel.Worksheet = oEXA.ActiveSheet
        On Error Resume Next
        For Each oCell In oX.UsedRange.Cells
            If oCell.Locked = True Then
                If oFinalRange Is Nothing Then
                    oFinalRange = oCell
                Else
                    oFinalRange = oEXA.Union(oFinalRange, oCell)
                End If
            End If
        Next
        If Not oFinalRange Is Nothing Then oFinalRange.Select()
        oX = Nothing : oCell = Nothing : oFinalRange = Nothing
        On Error GoTo 0
    End Sub

End Class
