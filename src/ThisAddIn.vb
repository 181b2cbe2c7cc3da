' An Excel add-in whose shared helpers act on the user's current selection in the active sheet.
' They change text case, trim spaces, copy a multi-area selection, and load two fixed palettes
' into a shared array. The host builds the instance through Initialize, and the Startup handler
' then stores the Excel application in the shared oEXA field that every helper reads, so the
' helpers depend on Startup having run. Each text helper follows one pattern: ToggleStuff(False)
' suspends Excel's interactive behaviour, CheckSelection rejects column-only selections, each
' selected cell is rewritten, and ToggleStuff(True) restores the settings.
Imports Microsoft.Office.Interop.Excel
Imports Excel = Microsoft.Office.Interop.Excel
Imports Microsoft.Office.Core

<Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute(0), _
 Global.System.Security.Permissions.PermissionSetAttribute(Global.System.Security.Permissions.SecurityAction.Demand, Name:="FullTrust")> _
Partial Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddIn
    Implements Microsoft.VisualStudio.Tools.Office.IOfficeEntryPoint

    ''' <summary>
    ''' Created in InitializeControls, bracketed by BeginInit and EndInit during data binding, and
    ''' disposed in OnShutdown.
    ''' </summary>
    Friend WithEvents CustomTaskPanes As Microsoft.Office.Tools.CustomTaskPaneCollection

    ''' <summary>
    ''' Shared so the static helpers can reach Excel without an instance; it stays Nothing until
    ''' ThisAddIn_Startup runs.
    ''' </summary>
    Public Shared oEXA As Microsoft.Office.Interop.Excel.Application
    Private ribbon As rbnOpenXL

    <DebuggerNonUserCode(), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Public Sub New()
        MyBase.New("AddIn", "ThisAddIn")
    End Sub

    <DebuggerNonUserCode(), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub Initialize()
        MyBase.Initialize()
        ' Application and the global reference are set first, then the remaining steps run in a
        ' fixed order: cached data, controls (the task pane collection), components, data.
        Me.Application = Me.GetHostItem(Of Microsoft.Office.Interop.Excel.Application)(GetType(Microsoft.Office.Interop.Excel.Application), "Application")
        Globals.ThisAddIn = Me
        Global.System.Windows.Forms.Application.EnableVisualStyles()
        Me.InitializeCachedData()
        Me.InitializeControls()
        Me.InitializeComponents()
        Me.InitializeData()
    End Sub

    <DebuggerNonUserCode(), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub FinishInitialization()
        ' OnStartup raises the Startup event, which is where oEXA gets assigned.
        Me.OnStartup()
    End Sub

    <DebuggerNonUserCode(), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub InitializeDataBindings()
        ' Data binding happens between BeginInit and EndInit on both the add-in and its task pane
        ' collection.
        Me.BeginInitialization()
        Me.BindToData()
        Me.EndInitialization()
    End Sub

    <DebuggerNonUserCode(), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeCachedData()
        ' With no data host there is nothing to restore, and cached data is filled only when the
        ' host reports its cache as initialized.
        If (Me.DataHost Is Nothing) Then
            Return
        End If
        If Me.DataHost.IsCacheInitialized Then
            Me.DataHost.FillCachedData(Me)
        End If
    End Sub

    <DebuggerNonUserCode(), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeData()
    End Sub

    <DebuggerNonUserCode(), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Private Sub BindToData()
    End Sub

    <DebuggerNonUserCode(), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StartCaching(ByVal MemberName As String)
        Me.DataHost.StartCaching(Me, MemberName)
    End Sub

    <DebuggerNonUserCode(), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)> _
    Private Sub StopCaching(ByVal MemberName As String)
        Me.DataHost.StopCaching(Me, MemberName)
    End Sub

    <DebuggerNonUserCode(), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function IsCached(ByVal MemberName As String) As Boolean
        Return Me.DataHost.IsCached(Me, MemberName)
    End Function

    <DebuggerNonUserCode(), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Private Sub BeginInitialization()
        Me.BeginInit()
        Me.CustomTaskPanes.BeginInit()
    End Sub

    <DebuggerNonUserCode(), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Private Sub EndInitialization()
        ' Ends initialization in the reverse order of BeginInitialization, with the task panes
        ' first and then the add-in itself.
        Me.CustomTaskPanes.EndInit()
        Me.EndInit()
    End Sub

    <DebuggerNonUserCode(), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeControls()
        Me.CustomTaskPanes = New Microsoft.Office.Tools.CustomTaskPaneCollection(Me.ItemProvider, Me.HostContext, "CustomTaskPanes", Me, "CustomTaskPanes")
    End Sub

    <DebuggerNonUserCode(), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Private Sub InitializeComponents()
    End Sub

    <DebuggerNonUserCode(), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Advanced)> _
    Private Function NeedsFill(ByVal MemberName As String) As Boolean
        Return Me.DataHost.NeedsFill(Me, MemberName)
    End Function

    <DebuggerNonUserCode(), ComponentModel.EditorBrowsable(ComponentModel.EditorBrowsableState.Never)> _
    Protected Overrides Sub OnShutdown()
        ' Task panes are disposed before the base shutdown runs.
        Me.CustomTaskPanes.Dispose()
        MyBase.OnShutdown()
    End Sub

    ''' <summary>
    ''' Eight slots (0 to 7); each palette routine fills slots 0 through 6, overwriting whatever the
    ''' other one loaded.
    ''' </summary>
    Public Shared Colorarr(7) As Short

    Private Sub ThisAddIn_Startup(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Startup

        ' Every shared helper below reads oEXA, so they only work after this handler has run.
        oEXA = Application

    End Sub

    Private Sub ThisAddIn_Shutdown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shutdown

    End Sub
    ''' <summary>
    ''' False suspends screen redraw, event handlers, alert dialogs and automatic recalculation
    ''' during bulk edits. True restores all four, with calculation set to automatic regardless of
    ''' the mode it had before.
    ''' </summary>
    Public Shared Sub ToggleStuff(ByVal sFlag As Boolean)
        With oEXA
            .ScreenUpdating = sFlag
            .EnableEvents = sFlag
            .DisplayAlerts = sFlag
            ' Errors from setting Calculation are ignored, so the call completes either way.
            On Error Resume Next
            If sFlag = False Then
                .Calculation = XlCalculation.xlCalculationManual
            Else
                .Calculation = XlCalculation.xlCalculationAutomatic
            End If
            On Error GoTo 0
        End With
    End Sub
    ''' <summary>
    ''' Returns True when the selection's relative address contains any digit. For example, "A1:B5"
    ''' has a 1 and passes, while a column-only selection such as "A:C" has no digit and returns the
    ''' default False. Row selections like "3:5" pass.
    ''' </summary>
    Public Shared Function CheckSelection() As Boolean
        Dim wsheet As Worksheet
        Dim oWrng As Range
        wsheet = oEXA.ActiveSheet

        oWrng = wsheet.Cells.Application.Selection
        Dim i As Integer
        For i = 1 To Len(oWrng.Address(0, 0))
            If IsNumeric(Mid(oWrng.Address(0, 0), i, 1)) = True Then
                CheckSelection = True
                Exit For
            End If
        Next
        ' Restores the application settings before returning, so callers that exit on a False
        ' result leave Excel with updating, events and alerts back on.
        ToggleStuff(True)
        oWrng = Nothing
        wsheet = Nothing

    End Function
    ''' <summary>
    ''' Loads seven fixed values into Colorarr slots 0 to 6, replacing any dark set.
    ''' </summary>
    Public Shared Sub oXL_ColorArray_Light()
        Colorarr(0) = 41
        Colorarr(1) = 39
        Colorarr(2) = 17
        Colorarr(3) = 50
        Colorarr(4) = 44
        Colorarr(5) = 46
        Colorarr(6) = 3

    End Sub
    ''' <summary>
    ''' Loads seven fixed values into Colorarr slots 0 to 6, replacing any light set.
    ''' </summary>
    Public Shared Sub oXL_ColorArray_Dark()
        Colorarr(0) = 13
        Colorarr(1) = 11
        Colorarr(2) = 5
        Colorarr(3) = 51
        Colorarr(4) = 12
        Colorarr(5) = 54
        Colorarr(6) = 30

    End Sub
    ''' <summary>
    ''' Copies every area of a multi-area selection to a location the user picks, keeping the areas'
    ''' positions relative to each other.
    ''' </summary>
    Public Shared Sub oXL_SelectionCopy()

        Dim i As Integer
        Dim myRow As Long
        Dim myColumn As Integer
        Dim maxRow As Long
        Dim minColumn As Integer
        Dim counter As Integer
        Dim areaCount As Integer
        Dim myWS As Worksheet
        Dim myRange As Range
        Dim myPasteRange As Range
        myWS = oEXA.ActiveSheet
        myRange = myWS.Cells.Application.Selection

        areaCount = myRange.Areas.Count
        Dim myArr(areaCount - 1) As Excel.Range
        For i = 0 To areaCount - 1
            myArr(i) = myRange.Areas.Item(i + 1)
        Next
        ' Starts from the sheet's row and column counts and lowers them to the smallest top row
        ' and leftmost column among the areas. Despite its name, maxRow ends as the minimum row.
        maxRow = myWS.Rows.Count
        minColumn = myWS.Columns.Count
        For i = 0 To areaCount - 1
            If myArr(i).Row < maxRow Then maxRow = myArr(i).Row
            If myArr(i).Column < minColumn Then minColumn = myArr(i).Column
        Next
        On Error Resume Next
        ' Type 8 makes the input box return a Range. Cancelling returns a non-range value, the
        ' assignment error is ignored, and myPasteRange stays Nothing, which the next check exits
        ' on.
        myPasteRange = oEXA.InputBox("Specify the upper left cell for the paste range:", "Copy Mutliple Selection", , , , , , 8)
        On Error GoTo 0

        ' For no selection 
        If myPasteRange Is Nothing Then Exit Sub
        ' Reduces a multi-cell pick to its top-left cell, which anchors all offsets.
        myPasteRange = myPasteRange.Range("A1")

        counter = 0

        ' Counts non-blank cells in every area's destination block before copying anything, so the
        ' user is asked once about overwriting. Example: areas B2:C3 and E5 give minimum row 2 and
        ' column 2. With anchor H10, the first lands at H10:I11 and the second at offset (3,3),
        ' K13.
        For i = 0 To areaCount - 1
            myRow = myArr(i).Row - maxRow
            myColumn = myArr(i).Column - minColumn
            counter = counter + oEXA.WorksheetFunction.CountA(myPasteRange.Worksheet.Range(myPasteRange.Offset(myRow, myColumn), myPasteRange.Offset(myRow + myArr(i).Rows.Count - 1, myColumn + myArr(i).Columns.Count - 1)))
        Next i
        If counter <> 0 Then
            ' Any answer other than Yes cancels the whole copy with nothing written.
            If MsgBox("Overwrite existing data?", vbQuestion + vbYesNo, "Copy Multiple Selection") <> vbYes Then Exit Sub
        End If
        ' Uses the same offsets as the counting loop, so each area lands exactly on the block that
        ' was checked.
        For i = 0 To areaCount - 1
            myRow = myArr(i).Row - maxRow
            myColumn = myArr(i).Column - minColumn
            myArr(i).Copy(myPasteRange.Offset(myRow, myColumn))
        Next i


    End Sub
    Public Shared Sub oXL_ChangeUCase()
        Dim mcell As Excel.Range
        Dim wsheet As Worksheet
        Dim oWrng As Range
        wsheet = oEXA.ActiveSheet

        oWrng = wsheet.Cells.Application.Selection

        ' With Resume Next active, a cell whose assignment fails is skipped and the loop continues
        ' with the next cell.
        On Error Resume Next
        ToggleStuff(False)
        ' On False, CheckSelection has already restored the settings, so this early exit leaves
        ' Excel as it found it.
        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbCrLf & "large amount of rows in Excel 2007. Please select limited data" & vbCrLf & " and reapply the operation.")
            Exit Sub
        End If
        For Each mcell In oWrng.Cells
            mcell.Value = UCase(mcell.Value)
        Next
        ToggleStuff(True)
        wsheet = Nothing
        oWrng = Nothing

        On Error GoTo 0

    End Sub

    Public Shared Sub oXL_ChangeLCase()
        Dim mcell As Excel.Range
        Dim wsheet As Worksheet
        Dim oWrng As Range
        wsheet = oEXA.ActiveSheet

        oWrng = wsheet.Cells.Application.Selection

        On Error Resume Next
        ToggleStuff(False)
        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbCrLf & "large amount of rows in Excel 2007. Please select limited data" & vbCrLf & " and reapply the operation.")
            Exit Sub
        End If
        ' Same flow as the upper-case routine, lowering each selected cell's value.
        For Each mcell In oWrng.Cells
            mcell.Value = LCase(mcell.Value)
        Next
        ToggleStuff(True)
        mcell = Nothing
        wsheet = Nothing
        oWrng = Nothing

        On Error GoTo 0

    End Sub

    Public Shared Sub oXL_ChangePCase()

        On Error Resume Next

        Dim mcell As Excel.Range
        Dim wsheet As Worksheet
        Dim oWrng As Range
        wsheet = oEXA.ActiveSheet

        oWrng = wsheet.Cells.Application.Selection
        ToggleStuff(False)
        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbCrLf & "large amount of rows in Excel 2007. Please select limited data" & vbCrLf & " and reapply the operation.")
            Exit Sub
        End If
        For Each mcell In oWrng.Cells
            ' Proper capitalizes the first letter of each word and lowers the rest, e.g. "john
            ' SMITH" becomes "John Smith".
            mcell.Value = oEXA.WorksheetFunction.Proper(mcell.Value)
        Next

        ToggleStuff(True)
        mcell = Nothing
        wsheet = Nothing
        oWrng = Nothing

        On Error GoTo 0

    End Sub

    Public Shared Sub oXL_ChangeSCase()

        On Error Resume Next
        Dim mcell As Excel.Range
        Dim wsheet As Worksheet
        Dim oWrng As Range
        wsheet = oEXA.ActiveSheet

        oWrng = wsheet.Cells.Application.Selection
        ToggleStuff(False)
        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbCrLf & "large amount of rows in Excel 2007. Please select limited data" & vbCrLf & " and reapply the operation.")
            Exit Sub
        End If

        For Each mcell In oWrng.Cells
            ' Cells shorter than two characters are left as they are. Example: "hELLO wORLD"
            ' becomes "Hello world"; only the very first character is raised.
            If Len(CStr(mcell.Value)) >= 2 Then
                mcell.Value = UCase(Left(mcell.Value, 1)) & LCase(Right(mcell.Value, Len(CStr(mcell.Value)) - 1))
            End If
        Next

        ToggleStuff(True)
        mcell = Nothing
        wsheet = Nothing
        oWrng = Nothing

        On Error GoTo 0

    End Sub
    Public Shared Sub oXL_ChangeTCase()
        Dim i As Integer
        Dim mcell As Excel.Range
        Dim wsheet As Worksheet
        Dim oWrng As Range

        wsheet = oEXA.ActiveSheet

        oWrng = wsheet.Cells.Application.Selection
        ToggleStuff(False)
        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbCrLf & "large amount of rows in Excel 2007. Please select limited data" & vbCrLf & " and reapply the operation.")
            Exit Sub
        End If
        On Error Resume Next
        For Each mcell In oWrng.Cells
            ' Skips numeric values and values shorter than two characters. Otherwise odd positions
            ' go upper and even positions lower, e.g. "hello" becomes "HeLlO". Characters edits
            ' each position in place on the cell.
            If Len(mcell.Value) >= 2 And Not IsNumeric(mcell.Value) Then
                For i = 1 To Len(mcell.Value) Step 2
                    mcell.Characters(i, 1).Text = UCase(mcell.Characters(i, 1).Text)
                Next
                For i = 2 To Len(mcell.Value) Step 2
                    mcell.Characters(i, 1).Text = LCase(mcell.Characters(i, 1).Text)
                Next
            End If
        Next

        ToggleStuff(True)
        wsheet = Nothing
        oWrng = Nothing
        mcell = Nothing

        On Error GoTo 0

    End Sub

    Public Shared Sub oXL_TrimLText()
        Dim mcell As Excel.Range
        Dim wsheet As Worksheet
        Dim oWrng As Range
        wsheet = oEXA.ActiveSheet

        oWrng = wsheet.Cells.Application.Selection

        On Error Resume Next
        ToggleStuff(False)
        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbCrLf & "large amount of rows in Excel 2007. Please select limited data" & vbCrLf & " and reapply the operation.")
            Exit Sub
        End If
        For Each mcell In oWrng.Cells
            ' LTrim removes leading spaces only, e.g. "  ab " becomes "ab ".
            mcell.Value = LTrim(mcell.Value)
        Next
        ToggleStuff(True)
        wsheet = Nothing
        oWrng = Nothing
        mcell = Nothing

        On Error GoTo 0

    End Sub
    Public Shared Sub oXL_TrimRText()
        Dim mcell As Excel.Range
        Dim wsheet As Worksheet
        Dim oWrng As Range
        wsheet = oEXA.ActiveSheet

        oWrng = wsheet.Cells.Application.Selection

        On Error Resume Next
        ToggleStuff(False)
        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbCrLf & "large amount of rows in Excel 2007. Please select limited data" & vbCrLf & " and reapply the operation.")
            Exit Sub
        End If
        For Each mcell In oWrng.Cells
            ' RTrim removes trailing spaces only, e.g. "  ab " becomes "  ab".
            mcell.Value = RTrim(mcell.Value)
        Next
        ToggleStuff(True)
        wsheet = Nothing
        oWrng = Nothing
        mcell = Nothing

        On Error GoTo 0

    End Sub

End Class
