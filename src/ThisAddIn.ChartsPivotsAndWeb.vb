' Shared routines act on Excel's active sheet through the shared application object oEXA. They
' count or delete charts, show charts one by one in full screen, count pivot tables or clear their
' cells, and open a browser page chosen by a key. Most routines wrap their work in
' ToggleStuff(False) and ToggleStuff(True), so the second call must run for Excel's state to come
' back. RequestService gives Office the ribbon object and creates it only once.
Imports System.Windows.Forms
Imports Microsoft.Office.Tools.Excel
Imports Microsoft.Office.Core
Imports Microsoft.Office.Interop.Word
Imports SHDocVw
Imports System.Runtime.InteropServices

Partial Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddIn

    Public Shared Sub oXL_CountCharts()
        ' With Resume Next, a failure such as having no chart collection skips the message box,
        ' but ToggleStuff(True) still runs.
        On Error Resume Next
        ToggleStuff(False)
        MsgBox("Total " & oEXA.ActiveSheet.ChartObjects.count & " Charts found.")
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    Public Shared Sub oXL_DeleteAllCharts()
        On Error Resume Next
        ToggleStuff(False)
        ' Calling Delete on the whole collection removes every embedded chart on the active sheet
        ' in one call.
        oEXA.ActiveSheet.ChartObjects.Delete()
        ToggleStuff(True)
        On Error GoTo 0
    End Sub


    ''' <summary>
    ''' Each embedded chart is copied and pasted, then moved to a new chart sheet named ChartTemp so
    ''' that it fills the screen. The user confirms each chart, and the temporary sheet is deleted
    ''' every time so the name is free for the next chart.
    ''' </summary>
    Public Shared Sub oXL_ChartSlideShow()

        Dim sh1 As Microsoft.Office.Interop.Excel.Worksheet
        Dim oCht As Microsoft.Office.Interop.Excel.Chart

        sh1 = oEXA.ActiveSheet

        oEXA.DisplayFullScreen = True
        ' Alerts are turned off so deleting ChartTemp does not ask the user to confirm.
        oEXA.DisplayAlerts = False
        ToggleStuff(False)

        Dim k

        ' Any error jumps to ends, so full screen, alerts and ToggleStuff are still restored.
        On Error GoTo ends
        ' The chart count is read once when the loop starts, and k is a 1-based index into
        ' ChartObjects.
        For k = 1 To oEXA.ActiveSheet.ChartObjects.count
            oEXA.ScreenUpdating = False
            sh1.Activate()
            sh1.ChartObjects(k).Chart.ChartArea.Copy()
            ' The pasted copy becomes the active chart that Location then moves, so the original
            ' embedded chart stays on sh1.
            sh1.Paste()

            oCht = oEXA.ActiveChart
            oCht.Location(Microsoft.Office.Interop.Excel.XlChartLocation.xlLocationAsNewSheet, "ChartTemp")
            oEXA.ScreenUpdating = True

            Dim answer = MsgBox("OK for next chart, Cancel to stop.", vbQuestion + vbOKCancel)
            ' Deleted before the Cancel check so the temporary sheet is removed whichever button
            ' the user presses.
            oEXA.ActiveWorkbook.Charts("ChartTemp").delete()
            If answer = vbCancel Then Exit For
        Next k
ends:
        On Error GoTo 0

        oEXA.DisplayFullScreen = False
        oEXA.DisplayAlerts = True

        ' Activates the original sheet again, because Location left the chart sheet active.
        sh1.Activate()
        ToggleStuff(True)
    End Sub

    Public Shared Sub oXL_CountPivotTables()
        On Error Resume Next
        ToggleStuff(False)
        MsgBox("Total " & oEXA.ActiveSheet.PivotTables.count & " Pivot tables found.")
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Only empties cells: each pivot table's data and labels are selected, and ClearContents
    ''' clears that selected range.
    ''' </summary>
    Public Shared Sub oXL_DeleteAllPivots()

        Dim CurrentSheet As Microsoft.Office.Interop.Excel.Worksheet
        Dim pt As Microsoft.Office.Interop.Excel.PivotTable
        Dim tableRange As Microsoft.Office.Interop.Excel.Range
        Dim allPivots As Microsoft.Office.Interop.Excel.PivotTables

        CurrentSheet = oEXA.ActiveSheet
        allPivots = CurrentSheet.PivotTables()
        ToggleStuff(False)

        For Each pt In allPivots
            pt.PivotSelect("", Microsoft.Office.Interop.Excel.XlPTSelectionMode.xlDataAndLabel, True)
            ' PivotSelect changes the application selection, so the range is read back from
            ' oEXA.Selection.
            tableRange = oEXA.Selection
            tableRange.ClearContents()
        Next

        CurrentSheet = Nothing
        pt = Nothing
        tableRange = Nothing
        allPivots = Nothing
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' keyVal is compared in upper case, so matching ignores case; a key that matches no case opens
    ''' an empty browser window. Search keys take the active cell's value and escape it, so a cell
    ''' holding "a b&amp;c" is sent as "a%20b%26c".
    ''' </summary>
    Public Shared Sub oxl_OpenIE(ByVal keyVal As String)

        Dim oIE As InternetExplorer
        oIE = New InternetExplorer
        With oIE
            .Visible = True
            Select Case UCase(keyVal)
                Case "LIVE"
                    .Navigate("http://search.live.com/results.aspx?q=" & Uri.EscapeDataString(CStr(oEXA.ActiveCell.Value)) & "&go=&form=QBRE")
                Case "GOOGLE"
                    .Navigate("http://www.google.co.in/search?hl=en&q=" & Uri.EscapeDataString(CStr(oEXA.ActiveCell.Value)) & "&meta=&aq=f&oq=")
                Case "YAHOO"
                    .Navigate("http://search.yahoo.com/search?fr=yfp-t-in&type=ds&p=" & Uri.EscapeDataString(CStr(oEXA.ActiveCell.Value)))
                Case "ZENBEREN"
                    .Navigate("http://www.macrotips.example/search?q=" & Uri.EscapeDataString(CStr(oEXA.ActiveCell.Value)))
                Case "EBAY"
                    .Navigate("http://shop.ebay.com/?_from=R40&_trksid=m38.l1313&_nkw=" & Uri.EscapeDataString(CStr(oEXA.ActiveCell.Value)) & "&_sacat=See-All-Categories")
                Case "FORUMS"
                    .Navigate("http://groups.google.com/group/excel-macros/subscribe")
                Case "VBAMACROS"
                    .Navigate("http://www.macrotips.example/2008/09/vba-macro-codes-examples-collection.html")
                Case "VSTOMACROS"
                    .Navigate("http://www.macrotips.example/2008/09/vsto-macro-codes-examples.html")
                Case "XLDOWNLOADS"
                    .Navigate("http://www.macrotips.example/2008/09/downloads.html")
                Case "TRAINER"
                    .Navigate("http://www.macrotips.example/2009/03/callcontact-trainer-for-excelvbavsto.html")
                Case "DONATE"
                    .Navigate("http://sheetnotes.example/2009/03/europe.html")
                Case "ABOUTUS"
                    .Navigate("http://www.macrotips.example/2008/09/about-us.html")
            End Select
        End With
        ' Only the local reference is released; the window stays open because Visible was set.
        oIE = Nothing
    End Sub

    ''' <summary>
    ''' When Office asks for IRibbonExtensibility, the ribbon is built once and cached in Me.ribbon;
    ''' any other service request goes to the base class.
    ''' </summary>
    Protected Overrides Function RequestService(ByVal serviceGuid As System.Guid) As Object
        If serviceGuid = GetType(Microsoft.Office.Core.IRibbonExtensibility).GUID Then
            If Me.ribbon Is Nothing Then
                Me.ribbon = New Open_XL.rbnOpenXL()
            End If
            Return Me.ribbon
        End If

        Return MyBase.RequestService(serviceGuid)

    End Function


End Class
