' Selects the cells on the active worksheet that pass one test per routine: unlocked,
' formula-hidden, holding a formula, numeric or not, odd or even, in error, duplicated or unique.
' Every routine except the error one walks the used range cell by cell, joins each match into one
' range with Union, and selects that range at the end. The existing selection changes only when
' something matched. On Error Resume Next ignores errors throughout, so a failing cell is skipped
' instead of stopping the scan. Option Strict Off lets cell values, typed Object, be used
' late-bound in Mod and comparisons.
Option Strict Off
Option Explicit On

Imports Excel = Microsoft.Office.Interop.Excel

Partial Public NotInheritable Class ThisAddIn
  Inherits Microsoft.Office.Tools.AddIn

  ''' <summary>
  ''' WithEvents lets Handles clauses in this class respond to the host application's events.
  ''' </summary>
  <System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "9.0.0.0")> _
  Friend WithEvents Application As Excel.Application

  ''' <summary>
  ''' Selects cells whose Locked flag is off, which are the cells that stay editable once the sheet
  ''' is protected; the sheet does not need to be protected for this to run.
  ''' </summary>
  Public Shared Sub oXL_SelectNonProtectedCells()
    Dim cel As Excel.Range = Nothing
    Dim matches As Excel.Range = Nothing
    Dim my_SHEET As Excel.Worksheet = oEXA.ActiveSheet
    On Error Resume Next
    With my_SHEET
      For Each cel In .UsedRange.Cells
        With cel
          If .Locked = False Then
            ' Union needs real ranges, so the first match seeds the accumulator and later matches
            ' are joined to it.
            If matches Is Nothing Then
              matches = cel
            Else
              matches = oEXA.Union(matches, cel)
            End If
          End If
        End With
      Next
      ' When nothing matched, the current selection is left as it was.
      If Not (matches Is Nothing) Then matches.Select()
      my_SHEET = Nothing
      cel = Nothing
      matches = Nothing
    End With
    On Error GoTo 0
  End Sub

  ''' <summary>
  ''' Selects cells whose FormulaHidden flag is set; that flag hides their formulas in the formula
  ''' bar while the sheet is protected.
  ''' </summary>
  Public Shared Sub oXL_SelectHiddenCells()
    Dim cel As Excel.Range = Nothing
    Dim matches As Excel.Range = Nothing
    Dim my_SHEET As Excel.Worksheet = oEXA.ActiveSheet
    On Error Resume Next
    With my_SHEET
      For Each cel In .UsedRange.Cells
        With cel
          If .FormulaHidden = True Then
            If matches Is Nothing Then
              matches = cel
            Else
              matches = oEXA.Union(matches, cel)
            End If
          End If
        End With
      Next
      If Not (matches Is Nothing) Then matches.Select()
      my_SHEET = Nothing
      cel = Nothing
      matches = Nothing
    End With
    On Error GoTo 0
  End Sub

  Public Shared Sub oXL_SelectFormulaCells()
    Dim cel As Excel.Range = Nothing
    Dim matches As Excel.Range = Nothing
    Dim my_SHEET As Excel.Worksheet = oEXA.ActiveSheet
    On Error Resume Next
    With my_SHEET
      For Each cel In .UsedRange.Cells
        With cel
          ' Any formula counts, including one that returns an error value.
          If .HasFormula = True Then
            If matches Is Nothing Then
              matches = cel
            Else
              matches = oEXA.Union(matches, cel)
            End If
          End If
        End With
      Next
      If Not (matches Is Nothing) Then matches.Select()
      my_SHEET = Nothing
      cel = Nothing
      matches = Nothing
    End With
    On Error GoTo 0
  End Sub

  Public Shared Sub oXL_SelectNonNumericCells()
    Dim cel As Excel.Range = Nothing
    Dim matches As Excel.Range = Nothing
    Dim my_SHEET As Excel.Worksheet = oEXA.ActiveSheet
    On Error Resume Next
    With my_SHEET
      For Each cel In .UsedRange.Cells
        ' IsNumeric also accepts numeric text, so a text cell containing 12 is not selected here.
        If (Not (IsNumeric(cel.Value))) Then
          If matches Is Nothing Then
            matches = cel
          Else
            matches = oEXA.Union(matches, cel)
          End If
        End If
      Next
      If Not (matches Is Nothing) Then matches.Select()
      my_SHEET = Nothing
      cel = Nothing
      matches = Nothing
    End With
    On Error GoTo 0
  End Sub

  Public Shared Sub oXL_SelectNumericCells()
    Dim cel As Excel.Range = Nothing
    Dim matches As Excel.Range = Nothing
    Dim my_SHEET As Excel.Worksheet = oEXA.ActiveSheet
    On Error Resume Next
    With my_SHEET
      For Each cel In .UsedRange.Cells
        ' Numeric text passes IsNumeric, so a text cell holding 12 is selected. The Len test drops
        ' cells whose value has zero length, such as empty cells.
        If (IsNumeric(cel.Value)) And Not (Len(cel.Value) = 0) Then
          If matches Is Nothing Then
            matches = cel
          Else
            matches = oEXA.Union(matches, cel)
          End If
        End If
      Next
      If Not (matches Is Nothing) Then matches.Select()
      my_SHEET = Nothing
      cel = Nothing
      matches = Nothing
    End With
    On Error GoTo 0
  End Sub

  Public Shared Sub oXL_SelectErroneousCells()
    Dim my_SHEET As Excel.Worksheet = oEXA.ActiveSheet
    On Error Resume Next
    With my_SHEET
      ' SpecialCells raises an error when no formula returns an error value. On Error Resume Next
      ' swallows it, so the selection stays unchanged. Only formula cells are searched, so
      ' typed-in error constants are not picked.
      .Cells.SpecialCells(Excel.XlCellType.xlCellTypeFormulas, Excel.XlSpecialCellsValue.xlErrors).Select()
      my_SHEET = Nothing
    End With
    On Error GoTo 0
  End Sub

  Public Shared Sub oXL_SelectOddNumbers()
    Dim cel As Excel.Range = Nothing
    Dim matches As Excel.Range = Nothing
    Dim my_SHEET As Excel.Worksheet = oEXA.ActiveSheet
    On Error Resume Next
    With my_SHEET
      For Each cel In .UsedRange.Cells
        If (IsNumeric(cel.Value)) Then
          ' Mod keeps the sign of the dividend, so -3 Mod 2 is -1 and both remainders are tested.
          ' A fraction such as 3.5 gives 1.5 and is not selected.
          If (cel.Value Mod 2) = 1 Or (cel.Value Mod 2) = -1 Then
            If matches Is Nothing Then
              matches = cel
            Else
              matches = oEXA.Union(matches, cel)
            End If
          End If
        End If
      Next
      If Not (matches Is Nothing) Then matches.Select()
      my_SHEET = Nothing
      cel = Nothing
      matches = Nothing
    End With
    On Error GoTo 0
  End Sub

  Public Shared Sub oXL_SelectEvenNumbers()
    Dim cel As Excel.Range = Nothing
    Dim matches As Excel.Range = Nothing
    Dim my_SHEET As Excel.Worksheet = oEXA.ActiveSheet
    On Error Resume Next
    With my_SHEET
      For Each cel In .UsedRange.Cells
        If (IsNumeric(cel.Value)) And Not (Len(cel.Value) = 0) Then
          ' Only an exact zero remainder counts: 4 Mod 2 is 0, while 4.5 Mod 2 is 0.5 and is
          ' skipped.
          If (cel.Value Mod 2) = 0 Then
            If matches Is Nothing Then
              matches = cel
            Else
              matches = oEXA.Union(matches, cel)
            End If
          End If
        End If
      Next
      If Not (matches Is Nothing) Then matches.Select()
      my_SHEET = Nothing
      cel = Nothing
      matches = Nothing
    End With
    On Error GoTo 0
  End Sub

  ''' <summary>
  ''' Marks a non-empty cell as a duplicate when Find over all other used cells hits. The inner scan
  ''' rebuilds that comparison range for every cell, so the work grows with the square of the
  ''' used-range size. Example: with x in A1 and A2 and y in A3, A1 and A2 are selected and A3 is
  ''' not.
  ''' </summary>
  Public Shared Sub oXL_SelectDuplicateValues()
    Dim twin As Excel.Range
    Dim others As Excel.Range
    Dim cel As Excel.Range = Nothing
    Dim matches As Excel.Range = Nothing
    Dim Check As Object
    twin = Nothing
    others = Nothing
    Dim my_SHEET As Excel.Worksheet = oEXA.ActiveSheet
    On Error Resume Next
    With my_SHEET
      For Each cel In .UsedRange.Cells
        If Len(cel.Value) <> 0 Then
          ' Collects every used cell except cel itself, so Find below can only succeed on another
          ' cell holding the same value.
          For Each Check In .UsedRange.Cells
            If oEXA.Intersect(cel, Check) Is Nothing Then
              If others Is Nothing Then
                others = Check
              Else
                others = oEXA.Union(Check, others)
              End If
            End If
          Next
          ' Find matches on cell values, whole content only and case-sensitive, so X and x count
          ' as different values.
          twin = others.Find(What:=cel.Value, LookIn:=Excel.XlFindLookIn.xlValues, _
                                LookAt:=Excel.XlLookAt.xlWhole, _
                                SearchDirection:=Excel.XlSearchDirection.xlNext, MatchCase:=True)
          If Not twin Is Nothing Then
            If matches Is Nothing Then
              matches = cel
            Else
              matches = oEXA.Union(matches, cel)
            End If
          End If
        End If
        ' Cleared so each cell's comparison range is built anew; left over, it would still contain
        ' earlier cells, including the next cel.
        others = Nothing
      Next
      If Not (matches Is Nothing) Then matches.Select()
      my_SHEET = Nothing
      cel = Nothing
      matches = Nothing
      others = Nothing
      twin = Nothing
    End With
    On Error GoTo 0
  End Sub

  ''' <summary>
  ''' Mirror of the duplicate search: a non-empty cell is selected when Find over every other used
  ''' cell finds nothing equal to it. With x in A1 and A2 and y in A3, only A3 is selected.
  ''' </summary>
  Public Shared Sub oXL_SelectUniqueValues()
    Dim others As Excel.Range
    Dim twin As Excel.Range
    Dim cel As Excel.Range = Nothing
    Dim matches As Excel.Range = Nothing
    Dim Check As Object
    twin = Nothing
    others = Nothing
    Dim my_SHEET As Excel.Worksheet = oEXA.ActiveSheet
    On Error Resume Next
    With my_SHEET
      For Each cel In .UsedRange.Cells
        If Len(cel.Value) <> 0 Then
          For Each Check In .UsedRange.Cells
            If oEXA.Intersect(cel, Check) Is Nothing Then
              If others Is Nothing Then
                others = Check
              Else
                others = oEXA.Union(Check, others)
              End If
            End If
          Next
          twin = others.Find(What:=cel.Value, LookIn:=Excel.XlFindLookIn.xlValues, _
                                LookAt:=Excel.XlLookAt.xlWhole, _
                                SearchDirection:=Excel.XlSearchDirection.xlNext, MatchCase:=True)
          ' The test is inverted from the duplicate routine: a cell is a match only when no twin
          ' was found.
          If twin Is Nothing Then
            If matches Is Nothing Then
              matches = cel
            Else
              matches = oEXA.Union(matches, cel)
            End If
          End If
        End If
        others = Nothing
      Next
      If Not (matches Is Nothing) Then matches.Select()
      my_SHEET = Nothing
      cel = Nothing
      matches = Nothing
      twin = Nothing
      others = Nothing
    End With
    On Error GoTo 0
  End Sub

End Class
