' Supplies a custom Office ribbon and routes its button clicks to actions on ThisAddIn. Office
' first calls GetCustomUI, which reads the ribbon XML from an embedded resource through
' GetResourceText. After that XML is loaded, Office calls Ribbon_Load, which keeps the IRibbonUI
' in the only field the class has. Every other public Sub is a button handler that ignores its
' control argument and makes one call on the type name ThisAddIn. The web handlers make that call
' to oxl_OpenIE, each with its own literal key.
Imports Microsoft.Office.Core

''' <summary>
''' ComVisible(True) lets Office reach the public callbacks through COM. Office finds ribbon
''' callbacks by their public method names, so renaming or removing a Sub here breaks any ribbon XML
''' that names it.
''' </summary>
<Runtime.InteropServices.ComVisible(True)> _
Public Class rbnOpenXL
    Implements IRibbonExtensibility

    ''' <summary>
    ''' Stays Nothing until Office invokes Ribbon_Load. After that it holds the ribbon interface for
    ''' the rest of the session, and no other member here writes to it.
    ''' </summary>
    Private ribbon As IRibbonUI

    ''' <summary>
    ''' COM creation needs a public parameterless constructor. It is left empty because all setup
    ''' happens later, through GetCustomUI and Ribbon_Load.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' The ribbonID argument is ignored, so every ribbon that asks gets the same XML.
    ''' </summary>
    Public Function GetCustomUI(ByVal ribbonID As String) As String Implements IRibbonExtensibility.GetCustomUI
        ' The name is matched without regard to case against the embedded resource names. If no
        ' resource matches, GetResourceText returns Nothing, and that Nothing becomes the result
        ' of this function.
        Return GetResourceText("Open_XL.rbnOpenXL.xml")
    End Function

    ''' <summary>
    ''' Has the (IRibbonUI) signature Office uses for the ribbon's load callback. It does no more
    ''' than keep the reference.
    ''' </summary>
    Public Sub Ribbon_Load(ByVal ribbonUI As IRibbonUI)
        Me.ribbon = ribbonUI
    End Sub

    ''' <summary>
    ''' From here on, each handler has the (IRibbonControl) signature used for button actions. None
    ''' reads control, so the same action runs whichever control raises it. Each forwards straight
    ''' to a ThisAddIn member with a matching name and returns nothing to Office.
    ''' </summary>
    Public Sub Show_ADDTEXT_Form(ByVal control As IRibbonControl)
        ThisAddIn.oXL_Show_ADDTEXT_Form()
    End Sub

    ''' <summary>
    ''' The text handlers from here to Custom_Delete pass no cell, range or text argument. ThisAddIn
    ''' must therefore work out by itself what to act on.
    ''' </summary>
    Public Sub Reverse_Text(ByVal control As IRibbonControl)
        ThisAddIn.oXL_Reverse_Text()
    End Sub

    Public Sub Extract_Digits(ByVal control As IRibbonControl)
        ThisAddIn.oXL_Extract_Digits()
    End Sub

    Public Sub Extract_Alpha(ByVal control As IRibbonControl)
        ThisAddIn.oXL_Extract_Alpha()
    End Sub

    Public Sub ChangeUCase(ByVal control As IRibbonControl)
        ThisAddIn.oXL_ChangeUCase()
    End Sub

    Public Sub ChangeLCase(ByVal control As IRibbonControl)
        ThisAddIn.oXL_ChangeLCase()
    End Sub

    Public Sub ChangePCase(ByVal control As IRibbonControl)
        ThisAddIn.oXL_ChangePCase()
    End Sub

    Public Sub ChangeSCase(ByVal control As IRibbonControl)
        ThisAddIn.oXL_ChangeSCase()
    End Sub

    Public Sub ChangeTCase(ByVal control As IRibbonControl)
        ThisAddIn.oXL_ChangeTCase()
    End Sub

    Public Sub TrimLText(ByVal control As IRibbonControl)
        ThisAddIn.oXL_TrimLText()
    End Sub

    Public Sub TrimRText(ByVal control As IRibbonControl)
        ThisAddIn.oXL_TrimRText()
    End Sub

    Public Sub TrimBText(ByVal control As IRibbonControl)
        ThisAddIn.oXL_TrimBText()
    End Sub

    Public Sub TrimEText(ByVal control As IRibbonControl)
        ThisAddIn.oXL_TrimEText()
    End Sub

    Public Sub Left_Delete(ByVal control As IRibbonControl)
        ThisAddIn.oXL_Left_Delete()
    End Sub

    Public Sub Right_Delete(ByVal control As IRibbonControl)
        ThisAddIn.oXL_Right_Delete()
    End Sub

    Public Sub Custom_Delete(ByVal control As IRibbonControl)
        ThisAddIn.oXL_Custom_Delete()
    End Sub

    ''' <summary>
    ''' The two rainbow handlers differ only in the ThisAddIn member they call, one for dark colors
    ''' and one for light.
    ''' </summary>
    Public Sub RainBowColors_Dark(ByVal control As IRibbonControl)
        ThisAddIn.oXL_RainBowColors_Dark()
    End Sub

    Public Sub RainBowColors_Light(ByVal control As IRibbonControl)
        ThisAddIn.oXL_RainBowColors_Light()
    End Sub

    ''' <summary>
    ''' The four handlers for the first and last characters each call a separate ThisAddIn member.
    ''' No position or script flag is passed as an argument.
    ''' </summary>
    Public Sub SuperScriptFirstCharacter(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SuperScriptFirstCharacter()
    End Sub

    Public Sub SuperScriptLastCharacter(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SuperScriptLastCharacter()
    End Sub

    Public Sub SubScriptFirstCharacter(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SubScriptFirstCharacter()
    End Sub

    Public Sub SubScriptLastCharacter(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SubScriptLastCharacter()
    End Sub

    ''' <summary>
    ''' The conversion and number handlers down to Spell_Numbers hand over no values of their own.
    ''' Each one is only a trigger.
    ''' </summary>
    Public Sub Convert_Formulas_to_Values(ByVal control As IRibbonControl)
        ThisAddIn.oXL_Convert_Formulas_to_Values()
    End Sub

    Public Sub Convert_Textual_Numbers_to_Values(ByVal control As IRibbonControl)
        ThisAddIn.oXL_Convert_Textual_Numbers_to_Values()
    End Sub

    Public Sub Convert_Numbers_to_Textual_Values(ByVal control As IRibbonControl)
        ThisAddIn.oXL_Convert_Numbers_to_Textual_Values()
    End Sub

    Public Sub Change_Number_Sign(ByVal control As IRibbonControl)
        ThisAddIn.oXL_Change_Number_Sign()
    End Sub

    Public Sub Spell_Numbers(ByVal control As IRibbonControl)
        ThisAddIn.oXL_Spell_Numbers()
    End Sub

    ''' <summary>
    ''' The name of the ThisAddIn member is the only link between this button and its action. The
    ''' "2" in the name must match the member ThisAddIn exposes, or the call will not compile.
    ''' </summary>
    Public Sub DeleteBlankRows2(ByVal control As IRibbonControl)
        ThisAddIn.oXL_DeleteBlankRows2()
    End Sub

    Public Sub DelEmptyCols(ByVal control As IRibbonControl)
        ThisAddIn.oXL_DelEmptyCols()
    End Sub

    Public Sub Insert_Multiple_Blank_Rows(ByVal control As IRibbonControl)
        ThisAddIn.oXL_Insert_Multiple_Blank_Rows()
    End Sub

    ''' <summary>
    ''' The odd/even selection handlers come in pairs that differ only in the member they call.
    ''' Adding a variant means adding a new ThisAddIn member, not a parameter.
    ''' </summary>
    Public Sub SelectAlternateOddRows(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectAlternateOddRows()
    End Sub

    Public Sub SelectAlternateEvenRows(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectAlternateEvenRows()
    End Sub

    Public Sub SelectAlternateOddColumns(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectAlternateOddColumns()
    End Sub

    Public Sub SelectAlternateEvenColumns(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectAlternateEvenColumns()
    End Sub

    Public Sub InvertSelection(ByVal control As IRibbonControl)
        ThisAddIn.oXL_InvertSelection()
    End Sub

    Public Sub SelectEntireRow(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectEntireRow()
    End Sub

    Public Sub SelectEntireColumn(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectEntireColumn()
    End Sub

    Public Sub SelectActiveCellValue(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectActiveCellValue()
    End Sub

    Public Sub SelectEmptyCells(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectEmptyCells()
    End Sub

    Public Sub SelectNonEmptyCells(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectNonEmptyCells()
    End Sub

    Public Sub SelectProtectedCells(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectProtectedCells()
    End Sub

    Public Sub SelectNonProtectedCells(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectNonProtectedCells()
    End Sub

    Public Sub SelectHiddenCells(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectHiddenCells()
    End Sub

    Public Sub SelectFormulaCells(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectFormulaCells()
    End Sub

    Public Sub SelectNonNumericCells(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectNonNumericCells()
    End Sub

    Public Sub SelectNumericCells(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectNumericCells()
    End Sub

    Public Sub SelectErroneousCells(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectErroneousCells()
    End Sub

    Public Sub SelectOddNumbers(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectOddNumbers()
    End Sub

    Public Sub SelectEvenNumbers(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectEvenNumbers()
    End Sub

    Public Sub SelectDuplicateValues(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectDuplicateValues()
    End Sub

    Public Sub SelectUniqueValues(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectUniqueValues()
    End Sub

    Public Sub SelectHyperlinkedCells(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectHyperlinkedCells()
    End Sub

    Public Sub SelectedCommentedCells(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectedCommentedCells()
    End Sub

    Public Sub SelectActiveFontColorCells(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectActiveFontColorCells()
    End Sub

    Public Sub SelectActiveInteriorColorCells(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectActiveInteriorColorCells()
    End Sub

    Public Sub SelectBoldCells(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectBoldCells()
    End Sub

    Public Sub SelectItalicCells(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectItalicCells()
    End Sub

    Public Sub SelectUnderlinedCells(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectUnderlinedCells()
    End Sub

    Public Sub SelectLimitedTextLengthCells(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectLimitedTextLengthCells()
    End Sub

    ''' <summary>
    ''' The date calculation handlers pass no dates. Any inputs they need must come from inside
    ''' ThisAddIn.
    ''' </summary>
    Public Sub CalculateBusinessDays(ByVal control As IRibbonControl)
        ThisAddIn.oXL_CalculateBusinessDays()
    End Sub

    Public Sub CalculateTotalDays(ByVal control As IRibbonControl)
        ThisAddIn.oXL_CalculateTotalDays()
    End Sub

    Public Sub CalculateWeekDifferences(ByVal control As IRibbonControl)
        ThisAddIn.oXL_CalculateWeekDifferences()
    End Sub

    Public Sub CalculateTotalMonths(ByVal control As IRibbonControl)
        ThisAddIn.oXL_CalculateTotalMonths()
    End Sub

    Public Sub CalculateTotalQuarters(ByVal control As IRibbonControl)
        ThisAddIn.oXL_CalculateTotalQuarters()
    End Sub

    Public Sub CalculateTotalYears(ByVal control As IRibbonControl)
        ThisAddIn.oXL_CalculateTotalYears()
    End Sub

    Public Sub SelectCurrentYearDates(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectCurrentYearDates()
    End Sub

    Public Sub SelectCurrentFYDates(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectCurrentFYDates()
    End Sub

    ''' <summary>
    ''' The sheet and workbook handlers down to SaveSelectedSheets are one-line forwards, like the
    ''' rest. They add no confirmation or error handling, so whatever checks exist must live in
    ''' ThisAddIn.
    ''' </summary>
    Public Sub InsertBlankSheets(ByVal control As IRibbonControl)
        ThisAddIn.oXL_InsertBlankSheets()
    End Sub

    Public Sub DeleteBlankSheets(ByVal control As IRibbonControl)
        ThisAddIn.oXL_DeleteBlankSheets()
    End Sub

    Public Sub ColorSheetsTabs(ByVal control As IRibbonControl)
        ThisAddIn.oXL_ColorSheetsTabs()
    End Sub

    Public Sub RemoveColorSheetsTabs(ByVal control As IRibbonControl)
        ThisAddIn.oXL_RemoveColorSheetsTabs()
    End Sub

    Public Sub UnhideAllSheets(ByVal control As IRibbonControl)
        ThisAddIn.oXL_UnhideAllSheets()
    End Sub

    Public Sub SuperHideSheet(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SuperHideSheet()
    End Sub

    Public Sub SortALLSheets(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SortALLSheets()
    End Sub

    Public Sub ExportasWorkBook(ByVal control As IRibbonControl)
        ThisAddIn.oXL_ExportasWorkBook()
    End Sub

    Public Sub SaveShtsAsBook(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SaveShtsAsBook()
    End Sub

    Public Sub MergeWorksheets(ByVal control As IRibbonControl)
        ThisAddIn.oXL_MergeWorksheets()
    End Sub

    Public Sub ProtectAll(ByVal control As IRibbonControl)
        ThisAddIn.oXL_ProtectAll()
    End Sub

    Public Sub UnProtectAll(ByVal control As IRibbonControl)
        ThisAddIn.oXL_UnProtectAll()
    End Sub

    Public Sub SaveSelectedSheets(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SaveSelectedSheets()
    End Sub

    ''' <summary>
    ''' Two separate counting actions: one for duplicates in general and one for duplicates of the
    ''' active cell, each reached through its own ThisAddIn member.
    ''' </summary>
    Public Sub CountDuplicates(ByVal control As IRibbonControl)
        ThisAddIn.oXL_CountDuplicates()
    End Sub

    Public Sub CountDuplicatesofActiveCell(ByVal control As IRibbonControl)
        ' The blank line before End Sub has no effect. The handler still makes only this single
        ' call.
        ThisAddIn.oXL_CountDuplicatesofActiveCell()

    End Sub

    Public Sub CountSelectedCells(ByVal control As IRibbonControl)
        ThisAddIn.oXL_CountSelectedCells()
    End Sub

    Public Sub CountColoredCells(ByVal control As IRibbonControl)
        ThisAddIn.oXL_CountColoredCells()
    End Sub

    Public Sub SaveRangeAsGif(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SaveRangeAsGif()
    End Sub

    ''' <summary>
    ''' Deleting actions pass straight through with no prompt here. Anything that guards against
    ''' losing data has to be inside the ThisAddIn member.
    ''' </summary>
    Public Sub DeleteAllVBACode(ByVal control As IRibbonControl)
        ThisAddIn.oXL_DeleteAllVBACode()
    End Sub

    Public Sub DeleteExternalLinks(ByVal control As IRibbonControl)
        ThisAddIn.oXL_DeleteExternalLinks()
    End Sub

    Public Sub DeleteHyperLinks(ByVal control As IRibbonControl)
        ThisAddIn.oXL_DeleteHyperLinks()
    End Sub

    Public Sub CloseSavedFiles(ByVal control As IRibbonControl)
        ThisAddIn.oXL_CloseSavedFiles()
    End Sub

    Public Sub ForceSave(ByVal control As IRibbonControl)
        ThisAddIn.oXL_ForceSave()
    End Sub

    Public Sub CopyWorksheetsToWord(ByVal control As IRibbonControl)
        ThisAddIn.oXL_CopyWorksheetsToWord()

    End Sub

    Public Sub DeleteAllPivots(ByVal control As IRibbonControl)
        ThisAddIn.oXL_DeleteAllPivots()

    End Sub

    Public Sub CountPivotTables(ByVal control As IRibbonControl)
        ThisAddIn.oXL_CountPivotTables()

    End Sub

    Public Sub CountCharts(ByVal control As IRibbonControl)
        ThisAddIn.oXL_CountCharts()

    End Sub

    Public Sub ChartSlideShow(ByVal control As IRibbonControl)
        ThisAddIn.oXL_ChartSlideShow()

    End Sub

    Public Sub DeleteAllCharts(ByVal control As IRibbonControl)
        ThisAddIn.oXL_DeleteAllCharts()
    End Sub

    ''' <summary>
    ''' The handler name and the ThisAddIn member name are not spelled the same. Office binds to
    ''' Selection_Copy, while the call goes to oXL_SelectionCopy.
    ''' </summary>
    Public Sub Selection_Copy(ByVal control As IRibbonControl)
        ThisAddIn.oXL_SelectionCopy()
    End Sub

    ''' <summary>
    ''' The search handlers differ only in the uppercase key literal they pass to oxl_OpenIE. A
    ''' handler's name does not have to match its key, as SearchExcel shows.
    ''' </summary>
    Public Sub SearchLive(ByVal control As IRibbonControl)
        ThisAddIn.oxl_OpenIE("LIVE")
    End Sub

    Public Sub SearchGoogle(ByVal control As IRibbonControl)
        ThisAddIn.oxl_OpenIE("GOOGLE")
    End Sub

    Public Sub SearchYahoo(ByVal control As IRibbonControl)
        ThisAddIn.oxl_OpenIE("YAHOO")
    End Sub

    Public Sub SearchExcel(ByVal control As IRibbonControl)
        ThisAddIn.oxl_OpenIE("ZENBEREN")
    End Sub

    ''' <summary>
    ''' The blank line inside this Sub does not change behavior. It still makes one oxl_OpenIE call
    ''' with its key.
    ''' </summary>
    Public Sub SearchEbay(ByVal control As IRibbonControl)

        ThisAddIn.oxl_OpenIE("EBAY")
    End Sub

    '--------------- XL WEB COMMANDS -----------------'
    Public Sub ViewForums(ByVal control As IRibbonControl)
        ' The web command handlers follow the same pattern as the search ones. One shared
        ' oxl_OpenIE entry point receives a different literal per button, so a new link button
        ' needs only a new key.
        ThisAddIn.oxl_OpenIE("FORUMS")
    End Sub

    Public Sub ViewVBA(ByVal control As IRibbonControl)
        ThisAddIn.oxl_OpenIE("VBAMACROS")
    End Sub

    Public Sub ViewVSTO(ByVal control As IRibbonControl)
        ThisAddIn.oxl_OpenIE("VSTOMACROS")
    End Sub

    Public Sub VIEWDOWNLOADS(ByVal control As IRibbonControl)
        ThisAddIn.oxl_OpenIE("XLDOWNLOADS")
    End Sub

    Public Sub CallTrainer(ByVal control As IRibbonControl)
        ThisAddIn.oxl_OpenIE("TRAINER")
    End Sub

    ''' <summary>
    ''' DonateUs and AboutUs also go through oxl_OpenIE and pass only their key.
    ''' </summary>
    Public Sub DonateUs(ByVal control As IRibbonControl)
        ThisAddIn.oxl_OpenIE("DONATE")
    End Sub

    Public Sub AboutUs(ByVal control As IRibbonControl)
        ThisAddIn.oxl_OpenIE("ABOUTUS")
    End Sub


    ''' <summary>
    ''' Searches this assembly's embedded resources for one whose name equals resourceName without
    ''' regard to case. It returns the whole text of the first match, or Nothing if there is no
    ''' match.
    ''' </summary>
    Private Shared Function GetResourceText(ByVal resourceName As String) As String
        ' Uses the assembly running this code, which is where the ribbon XML is embedded.
        Dim asm As Reflection.Assembly = Reflection.Assembly.GetExecutingAssembly()
        ' Names are listed first so the comparison can ignore case. Passing resourceName straight
        ' to GetManifestResourceStream would need the exact case.
        Dim resourceNames() As String = asm.GetManifestResourceNames()
        For i As Integer = 0 To resourceNames.Length - 1
            ' Ordinal ignore-case matching means, for example, that "open_xl.RBNOPENXL.XML" finds
            ' a resource named "Open_XL.rbnOpenXL.xml". The loop returns on the first match, so if
            ' two names differ only in case, the earlier one in the list wins.
            If String.Compare(resourceName, resourceNames(i), StringComparison.OrdinalIgnoreCase) = 0 Then
                ' The stream is opened by the exact name found, not by resourceName, so
                ' differences in case cannot cause a failed lookup. Using disposes the reader even
                ' when reading throws.
                Using resourceReader As New IO.StreamReader(asm.GetManifestResourceStream(resourceNames(i)))
                    If resourceReader IsNot Nothing Then
                        ' ReadToEnd returns the full resource text in one string. An empty
                        ' resource gives an empty string, not Nothing.
                        Return resourceReader.ReadToEnd()
                    End If
                End Using
            End If
        Next
        ' Reached only when no resource name matched, so the caller receives Nothing rather than
        ' an exception.
        Return Nothing
    End Function
End Class
