' Shared Excel add-in routines that work on the active workbook through oEXA. The date routines
' either read start/end date pairs from the current selection and write a result two columns to
' the right, or scan the active sheet's used range and select the date cells that fall in the
' current calendar or financial year. The sheet routines insert, delete, colour, unhide and
' very-hide sheets. Most routines call ToggleStuff(False) before their work and ToggleStuff(True)
' after it, and run under On Error Resume Next, so a cell or sheet that raises an error is skipped
' rather than stopping the loop.
Imports Microsoft.VisualBasic.DateAndTime
Imports Microsoft.VisualBasic.FirstDayOfWeek
Imports Excel = Microsoft.Office.Interop.Excel

Partial Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddIn

#Region "DATES help..."

    'DATE VALUES MUST BE ENTERED IN THE FOLLOWING FORMAT
    '01-Jan-2009
    'NOTE: Year being last. Year first will NOT work with the following formulas

    Public Shared Sub oXL_CalculateTotalQuarters()
        On Error Resume Next
        ToggleStuff(False)
        If (CheckSelection() = False) Then
            MsgBox("This operation can't be applied to the whole column due to " & vbCrLf & _
            "large amount of rows in Excel 2007. Please select limited data" & vbCrLf & _
            " and reapply the operation.")
            Exit Sub
        End If
        Dim oRange, oRangeOrig As Excel.Range

        Dim oSheet As Excel.Worksheet = oEXA.ActiveSheet
        oRangeOrig = oSheet.Cells.Application.Selection
        ' Each selected cell is a start date, the cell to its right is the end date, and the count
        ' goes two columns right, but only when that target is empty, so existing values are never
        ' overwritten.
        For Each oRange In oRangeOrig.Cells
            If IsDate(oRange.Value) And IsDate(oRange.Offset(0, 1).Value) And Len(oRange.Offset(0, 2).Value) = 0 Then
                ' DateDiff "q" counts quarter boundaries crossed, and the +1 makes the count
                ' inclusive: a January start and a May end cross one boundary, giving 1 + 1 = 2
                ' quarters.
                oRange.Offset(0, 2).Value = DateDiff("q", oRange.Value, oRange.Offset(0, 1).Value, _
                Microsoft.VisualBasic.FirstDayOfWeek.Monday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1) + 1
            End If
        Next
        oSheet = Nothing : oRange = Nothing : oRangeOrig = Nothing
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    Public Shared Sub oXL_CalculateTotalYears()
        On Error Resume Next
        ToggleStuff(False)
        If (CheckSelection() = False) Then
            MsgBox("This operation can't be applied to the whole column due to " & vbCrLf & _
            "large amount of rows in Excel 2007. Please select limited data" & vbCrLf & _
            " and reapply the operation.")
            Exit Sub
        End If
        Dim oRange, oRangeOrig As Excel.Range

        Dim oSheet As Excel.Worksheet = oEXA.ActiveSheet
        oRangeOrig = oSheet.Cells.Application.Selection
        For Each oRange In oRangeOrig.Cells
            If IsDate(oRange.Value) And IsDate(oRange.Offset(0, 1).Value) And Len(oRange.Offset(0, 2).Value) = 0 Then
                ' Unlike the quarter count there is no +1 here, and "yyyy" counts calendar-year
                ' boundaries only, so 31 December to 1 January of the next year already gives 1.
                oRange.Offset(0, 2).Value = DateDiff("yyyy", oRange.Value, oRange.Offset(0, 1).Value, _
                Microsoft.VisualBasic.FirstDayOfWeek.Monday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1)
            End If
        Next
        oSheet = Nothing : oRange = Nothing : oRangeOrig = Nothing
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    Public Shared Function BusinessDateDiff(ByVal Date1, ByVal Date2)
        Dim Temp, Weeks, fWO, sWO

        ' Swapping makes Date1 the earlier date, so the result is never negative whichever order
        ' the caller passes.
        If Date1 > Date2 Then
            Temp = Date1
            Date1 = Date2
            Date2 = Temp
        End If

        ' With Monday as the first day, Weekday returns 1 to 7, so these offsets run Monday 0 to
        ' Sunday 6.
        fWO = Weekday(Date1, vbMonday) - 1
        sWO = Weekday(Date2, vbMonday) - 1

        ' Saturday and Sunday are clamped to Friday's offset (4) so weekend days add no working
        ' days.
        If fWO > 4 Then fWO = 4
        If sWO > 4 Then sWO = 4

        ' Interval "w" gives whole weeks between the dates; each full week contributes five
        ' working days.
        Weeks = DateDiff("w", Date1, Date2, vbSunday)

        ' Worked example: Monday to the Wednesday of the following week is 9 days, so Weeks = 1,
        ' fWO = 0 and sWO = 2, giving 5 + 2 = 7. Thursday to the following Tuesday is 5 days, so
        ' Weeks = 0, fWO = 3 and sWO = 1, and the Else branch gives 5 - 2 = 3. The start day
        ' itself is not counted.
        If fWO <= sWO Then
            BusinessDateDiff = (Weeks * 5) + (sWO - fWO)
        Else
            BusinessDateDiff = ((Weeks + 1) * 5) - (fWO - sWO)
        End If
    End Function

    Public Shared Sub oXL_SelectCurrentYearDates()
        Dim oRange As Excel.Range : oRange = Nothing
        Dim oSelect As Excel.Range : oSelect = Nothing
        ToggleStuff(False)
        Dim oSheet As Excel.Worksheet = oEXA.ActiveSheet
        On Error Resume Next
        For Each oRange In oSheet.UsedRange.Cells
            If Len(oRange.Value) <> 0 And IsDate(oRange.Value) Then
                ' A cell qualifies when it is on or after 1 January and on or before 31 December
                ' of the year taken from the system clock.
                If DateDiff("d", "01 January," & Year(Now), oRange.Value, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1) >= 0 And DateDiff("d", "31 December," & Year(Now), oRange.Value, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, _
                Microsoft.VisualBasic.FirstWeekOfYear.Jan1) <= 365 And DateDiff("d", "31 December," & Year(Now), oRange.Value, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, _
                Microsoft.VisualBasic.FirstWeekOfYear.Jan1) <= 0 Then
                    ' Union needs an existing range, so the first match seeds oSelect and later
                    ' matches are added to it, building a multi-area selection.
                    If oSelect Is Nothing Then
                        oSelect = oRange
                    Else
                        oSelect = oEXA.Union(oSelect, oRange)
                    End If
                End If
            End If
        Next
        If oSelect Is Nothing = False Then oSelect.Select()
        oSheet = Nothing : oRange = Nothing : oSelect = Nothing
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    Public Shared Sub oXL_SelectCurrentFYDates()
        Dim oRange As Excel.Range = Nothing
        Dim oSelect As Excel.Range = Nothing
        Dim oSheet As Excel.Worksheet = oEXA.ActiveSheet
        ToggleStuff(False)
        On Error Resume Next
        For Each oRange In oSheet.UsedRange.Cells
            If Len(oRange.Value) <> 0 And IsDate(oRange.Value) Then
                ' The financial year runs April to March. From April to December it starts on 1
                ' April of this year; in January to March it started on 1 April of the previous
                ' year. In February, for example, the Else branch selects dates from 1 April of
                ' the previous year up to the day before 1 April of this year.
                If Month(Now) >= 4 And Month(Now) <= 12 Then
                    If DateDiff("d", "01 April," & Year(Now), oRange.Value, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1) >= 0 And DateDiff("d", "01 April," & Year(Now) + 1, oRange.Value, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, _
        Microsoft.VisualBasic.FirstWeekOfYear.Jan1) < 365 And DateDiff("d", "01 April," & Year(Now) + 1, oRange.Value, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, _
        Microsoft.VisualBasic.FirstWeekOfYear.Jan1) < 0 _
         Then
                        If oSelect Is Nothing Then
                            oSelect = oRange
                        Else
                            oSelect = oEXA.Union(oSelect, oRange)
                        End If
                    End If
                Else
                    If DateDiff("d", "01 April," & Year(Now) - 1, oRange.Value, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, Microsoft.VisualBasic.FirstWeekOfYear.Jan1) >= 0 And DateDiff("d", "01 April," & Year(Now), oRange.Value, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, _
        Microsoft.VisualBasic.FirstWeekOfYear.Jan1) < 365 And DateDiff("d", "01 April," & Year(Now), oRange.Value, Microsoft.VisualBasic.FirstDayOfWeek.Sunday, _
        Microsoft.VisualBasic.FirstWeekOfYear.Jan1) < 0 _
         Then
                        If oSelect Is Nothing Then
                            oSelect = oRange
                        Else
                            oSelect = oEXA.Union(oSelect, oRange)
                        End If
                    End If
                End If
            End If
        Next
        If oSelect Is Nothing = False Then oSelect.Select()
        oSheet = Nothing : oRange = Nothing : oSelect = Nothing
        ToggleStuff(True)

        On Error GoTo 0
    End Sub

#End Region

#Region "SHEETS"

    Public Shared Sub oXL_InsertBlankSheets()
        On Error Resume Next
        ToggleStuff(False)
        ' Excel converts the InputBox text to an Integer. If the count is zero or less, the loop
        ' does not run.
        Dim iSheets As Integer = InputBox("Please enter the number of Blank Sheets to be inserted.", "Insert Worksheet(s)", 1, -1, -1)
        Dim i As Integer
        For i = 1 To iSheets
            ' Each new sheet is added before the current first sheet, so all inserted sheets end
            ' up at the front of the workbook.
            oEXA.ActiveWorkbook.Sheets.Add(oEXA.ActiveWorkbook.Sheets(1))
        Next
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    Public Shared Function IsChart(ByVal sh) As Boolean
        On Error Resume Next
        Dim ch As Excel.Chart
        ' Looking the name up in Charts raises an error for a worksheet; Resume Next then leaves
        ' ch as Nothing, so the function returns False.
        ch = oEXA.Charts(sh.Name)
        IsChart = IIf(ch Is Nothing, False, True)
        ch = Nothing
        On Error GoTo 0
    End Function

    Public Shared Sub oXL_DeleteBlankSheets()
        On Error Resume Next
        ToggleStuff(False)
        ' This replaces Resume Next, so the first error, such as a failed Delete, ends the loop
        ' and jumps straight to the cleanup at LABEL1.
        On Error GoTo LABEL1
        Dim sht
        For Each sht In oEXA.ActiveWorkbook.Sheets
            ' Chart sheets are skipped because they have no cell grid for CountA to inspect.
            If IsChart(sht) = False Then
                If oEXA.WorksheetFunction.CountA(sht.Cells) = 0.0# Then sht.Delete()
            End If
        Next
LABEL1:
        sht = Nothing
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    Public Shared Sub oXL_ColorSheetsTabs()
        On Error Resume Next
        ToggleStuff(False)
        Dim i As Integer
        Dim oSheet As Object
        For Each oSheet In oEXA.ActiveWorkbook.Sheets
            ' The colour index starts at 3 and rises by 2 per sheet (3, 5, 7, ...). Past the
            ' palette's 56 entries, the assignment fails and that tab is left unchanged.
            oSheet.Tab.ColorIndex = 3 + i
            i = i + 2
        Next
        oSheet = Nothing
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    Public Shared Sub oXL_RemoveColorSheetsTabs()
        On Error Resume Next
        ToggleStuff(False)
        Dim oSheet As Object
        For Each oSheet In oEXA.ActiveWorkbook.Sheets
            oSheet.Tab.ColorIndex = Excel.XlColorIndex.xlColorIndexNone
        Next
        oSheet = Nothing
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    Public Shared Sub oXL_UnhideAllSheets()
        On Error Resume Next
        ToggleStuff(False)
        Dim oSheet As Object
        For Each oSheet In oEXA.ActiveWorkbook.Sheets
            ' Setting xlSheetVisible also restores sheets hidden with the very-hidden state.
            oSheet.Visible = Excel.XlSheetVisibility.xlSheetVisible
        Next
        oSheet = Nothing
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    Public Shared Sub oXL_SuperHideSheet()
        On Error Resume Next
        Dim oSheet As Excel.Worksheet : oSheet = oEXA.ActiveSheet
        ' A very-hidden sheet does not appear in Excel's Unhide dialog; the unhide routine above
        ' can make it visible again.
        oSheet.Visible = Excel.XlSheetVisibility.xlSheetVeryHidden
        oSheet = Nothing
        On Error GoTo 0
    End Sub

#End Region

End Class
