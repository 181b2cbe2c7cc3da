' Applies text and number operations to each cell of the active worksheet's current selection,
' plus three helpers that turn one cell value into a new one. The commands that edit cells share
' one path: they read the Selection through the shared application object oEXA, call
' ToggleStuff(False), ask CheckSelection whether the selection may be processed, write each cell's
' result back to its Value or character formatting, and on the normal path finish with
' ToggleStuff(True). On Error Resume Next is active during the cell loops, so a cell whose read or
' write fails is passed over and the loop carries on. ExtractDigits, ExtractAlpha and SpellNumber
' hold the per-cell logic. oXL_appendtext takes its text and position as arguments instead of
' prompting for them.
Imports System.IO.File
Imports System.Runtime.InteropServices
Imports Microsoft.Office.Interop
Imports Microsoft.Office.Interop.Excel
Imports System.Windows.Forms
Partial Public NotInheritable Class ThisAddIn
    Inherits Microsoft.Office.Tools.AddIn

#Region "Text Menu Functions"
    ''' <summary>
    ''' Trims leading and trailing spaces from each selected cell; inner runs of spaces are kept,
    ''' unlike in oXL_TrimEText.
    ''' </summary>
    Public Shared Sub oXL_TrimBText()
        Dim oXLRng, oXLSelection As Excel.Range
        Dim oXLSheet As Worksheet
        oXLSheet = oEXA.ActiveSheet
        oXLSelection = oXLSheet.Cells.Application.Selection

        ' From here any runtime error moves on to the next statement, so a cell that cannot be
        ' read or written is skipped instead of stopping the loop.
        On Error Resume Next
        ToggleStuff(False)

        ' CheckSelection is asked after ToggleStuff(False); a False result ends the method with a
        ' message and no cell changed.
        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbNewLine & "large amount of rows in Excel 2007. Please select limited data" & vbNewLine & " and reapply the operation.")
            Exit Sub
        End If

        For Each oXLRng In oXLSelection.Cells
            ' VB Trim strips spaces only at both ends: "  a  b  " becomes "a  b".
            oXLRng.Value = Trim(oXLRng.Value)
        Next

        ' Pairs with the ToggleStuff(False) call above on the normal path through the method.
        ToggleStuff(True)
        ' Drops this method's references to the Excel objects once the loop is done.
        oXLSheet = Nothing
        oXLSelection = Nothing
        oXLRng = Nothing
        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' Trims both ends of each selected cell and also collapses inner runs of spaces.
    ''' </summary>
    Public Shared Sub oXL_TrimEText()
        Dim oXLRng, oXLSelection As Excel.Range
        Dim oXLSheet As Worksheet
        oXLSheet = oEXA.ActiveSheet
        oXLSelection = oXLSheet.Cells.Application.Selection

        On Error Resume Next
        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbNewLine & "large amount of rows in Excel 2007. Please select limited data" & vbNewLine & " and reapply the operation.")
            Exit Sub
        End If


        For Each oXLRng In oXLSelection.Cells
            ' Four Substitute passes replace every run of five, four, three and then two spaces
            ' with one space, trimming before each pass. With six spaces between two words, the
            ' first pass turns five of them into one and leaves two, which the last pass joins, so
            ' "a      b" ends as "a b".
            oXLRng.Value = oEXA.WorksheetFunction.Substitute(Trim(oXLRng.Value), "     ", " ")
            oXLRng.Value = oEXA.WorksheetFunction.Substitute(Trim(oXLRng.Value), "    ", " ")
            oXLRng.Value = oEXA.WorksheetFunction.Substitute(Trim(oXLRng.Value), "   ", " ")
            oXLRng.Value = oEXA.WorksheetFunction.Substitute(Trim(oXLRng.Value), "  ", " ")
        Next

        ToggleStuff(True)
        oXLSheet = Nothing
        oXLSelection = Nothing
        oXLRng = Nothing
        On Error GoTo 0

    End Sub

    ''' <summary>
    ''' Removes a user-given number of characters from the start of each selected cell.
    ''' </summary>
    Public Shared Sub oXL_Left_Delete()
        Dim oXLRng, oXLSelection As Excel.Range
        Dim loc As String
        Dim oXLSheet As Worksheet
        oXLSheet = oEXA.ActiveSheet
        oXLSelection = oXLSheet.Cells.Application.Selection

        On Error Resume Next
        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbNewLine & "large amount of rows in Excel 2007. Please select limited data" & vbNewLine & " and reapply the operation.")
            Exit Sub
        End If


        ' InputBox returns a String, showing 0 as the default; Cancel gives an empty string, which
        ' IsNumeric rejects, so the else branch reports it.
        loc = InputBox("Please provide length of text to be deleted from left.", "Delete Text", 0)

        If IsNumeric(loc) Then
            For Each oXLRng In oXLSelection.Cells
                ' loc stays a String, so both the comparison and loc + 1 convert it to a number.
                ' With "ABCDEF" and loc 2, the length 6 exceeds 2 and Mid from position 3 gives
                ' "CDEF"; a cell whose text is no longer than loc is left as it is, never emptied.
                If Len(CStr(oXLRng.Value)) > loc Then oXLRng.Value = Mid(oXLRng.Value, loc + 1, Len(CStr(oXLRng.Value)))
            Next
        Else
            MsgBox("Only numeric values are processed.")
        End If
        ToggleStuff(True)
        oXLSheet = Nothing
        oXLSelection = Nothing
        oXLRng = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Removes a user-given number of characters from the end of each selected cell.
    ''' </summary>
    Public Shared Sub oXL_Right_Delete()
        Dim oXLRng, oXLSelection As Excel.Range
        Dim loc As String
        Dim oXLSheet As Worksheet
        oXLSheet = oEXA.ActiveSheet
        oXLSelection = oXLSheet.Cells.Application.Selection

        On Error Resume Next
        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbNewLine & "large amount of rows in Excel 2007. Please select limited data" & vbNewLine & " and reapply the operation.")
            Exit Sub
        End If


        loc = InputBox("Please provide length of text to be deleted from right.", "Delete Text", 0)

        If IsNumeric(loc) Then
            For Each oXLRng In oXLSelection.Cells
                ' Keeps the first Len - loc characters: "ABCDEF" with loc 2 gives Mid from 1 for 4
                ' characters, "ABCD"; cells no longer than loc are unchanged.
                If Len(CStr(oXLRng.Value)) > loc Then oXLRng.Value = Mid(oXLRng.Value, 1, Len(CStr(oXLRng.Value)) - loc)
            Next
        Else
            MsgBox("Only numeric values are processed.")
        End If
        ToggleStuff(True)
        oXLSheet = Nothing
        oXLSelection = Nothing
        oXLRng = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Removes an inclusive span of character positions, given as start and end, from each selected
    ''' cell.
    ''' </summary>
    Public Shared Sub oXL_Custom_Delete()
        Dim oXLRng, oXLSelection As Excel.Range
        Dim Startloc, Endloc As Integer
        Dim oXLSheet As Worksheet
        oXLSheet = oEXA.ActiveSheet
        oXLSelection = oXLSheet.Cells.Application.Selection

        On Error Resume Next
        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbNewLine & "large amount of rows in Excel 2007. Please select limited data" & vbNewLine & " and reapply the operation.")
            Exit Sub
        End If


        ' Both variables are Integer, so the replies are converted on assignment; a reply that
        ' cannot be converted, Cancel included, raises an error that Resume Next passes over,
        ' leaving the variable at 0.
        Startloc = InputBox("Please provide start position of text to be deleted.", "Delete Text", 0)
        Endloc = InputBox("Please provide end position of text to be deleted.", "Delete Text", 0)

        ' Accepts a start below the end, or equal positions above zero; two zero replies fall
        ' through to the message.
        If Startloc < Endloc Or (Startloc = Endloc And Startloc > 0) Then
            For Each oXLRng In oXLSelection.Cells
                ' Keeps the text before Startloc and after Endloc: "ABCDEFGH" with 3 and 5 gives
                ' "AB" & "FGH", "ABFGH". The cell must be longer than Endloc, so "ABCDE" with the
                ' same span is left whole.
                If Len(CStr(oXLRng.Value)) > Endloc Then oXLRng.Value = Mid(oXLRng.Value, 1, Startloc - 1) & Mid(oXLRng.Value, Endloc + 1, Len(CStr(oXLRng.Value)))
            Next
        Else
            MsgBox("Invalid Data Entered !")
        End If
        ToggleStuff(True)
        oXLSheet = Nothing
        oXLSelection = Nothing
        oXLRng = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Opens the insert-text form; Show returns at once without waiting for the form to close, so
    ''' ToggleStuff(True) runs straight after it.
    ''' </summary>
    Public Shared Sub oXL_Show_ADDTEXT_Form()
        On Error Resume Next
        ToggleStuff(False)

        Dim frm As New frm_InsertText
        frm.Show()
        ToggleStuff(True)
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Inserts atext into each selected cell at a place chosen by apos: 0 puts it in front, -2 at
    ''' the end, -1 in the middle, and any other value after that many characters.
    ''' </summary>
    Public Shared Sub oXL_appendtext(ByVal atext As String, ByVal apos As Int32)

        Dim oXLRng, oXLSelection As Excel.Range
        Dim oXLSheet As Worksheet
        oXLSheet = oEXA.ActiveSheet
        oXLSelection = oXLSheet.Cells.Application.Selection


        On Error Resume Next
        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbNewLine & "large amount of rows in Excel 2007. Please select limited data" & vbNewLine & " and reapply the operation.")
            Exit Sub
        End If


        If apos = 0 Then
            For Each oXLRng In oXLSelection.Cells
                ' Sets the Text format before writing, so the joined result is stored as text: "0"
                ' in front of 12 stays "012" rather than being read back as a number.
                oXLRng.NumberFormat = "@"
                oXLRng.Value = atext & oXLRng.Value

            Next
        ElseIf apos = -2 Then
            For Each oXLRng In oXLSelection.Cells
                oXLRng.NumberFormat = "@"
                oXLRng.Value = oXLRng.Value & atext

            Next
        ElseIf apos = -1 Then
            For Each oXLRng In oXLSelection.Cells
                oXLRng.NumberFormat = "@"
                If Len(CStr(oXLRng.Value)) > 1 Then
                    ' The middle is CInt(length / 2), which rounds halves to even: "ABCDE" gives
                    ' 2.5, rounded to 2, so the result is "AB" & atext & "CDE"; a seven-character
                    ' value gives 3.5 and splits after 4.
                    oXLRng.Value = Mid(oXLRng.Value, 1, CInt(Len(CStr(oXLRng.Value)) / 2)) & atext & Mid(oXLRng.Value, CInt(Len(CStr(oXLRng.Value)) / 2) + 1, Len(CStr(oXLRng.Value)))
                Else
                    ' A value of one character or none has no middle, so the text goes on the end.
                    oXLRng.Value = oXLRng.Value & atext
                End If

            Next
        Else
            For Each oXLRng In oXLSelection.Cells
                oXLRng.NumberFormat = "@"
                ' For a position inside the text, apos 3 on "ABCDEF" gives "ABC" & atext & "DEF";
                ' when the text has apos characters or fewer, atext is appended instead.
                If Len(CStr(oXLRng.Value)) > apos Then
                    oXLRng.Value = Mid(oXLRng.Value, 1, apos) & atext & Mid(oXLRng.Value, apos + 1, Len(CStr(oXLRng.Value)))
                Else
                    oXLRng.Value = oXLRng.Value & atext
                End If

            Next

        End If



        ToggleStuff(True)
        oXLSheet = Nothing
        oXLSelection = Nothing
        oXLRng = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Reverses the character order of each selected cell's value.
    ''' </summary>
    Public Shared Sub oXL_Reverse_Text()


        Dim oXLRng, oXLSelection As Excel.Range
        Dim oXLSheet As Worksheet
        oXLSheet = oEXA.ActiveSheet
        oXLSelection = oXLSheet.Cells.Application.Selection


        On Error Resume Next
        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbNewLine & "large amount of rows in Excel 2007. Please select limited data" & vbNewLine & " and reapply the operation.")
            Exit Sub
        End If


        For Each oXLRng In oXLSelection.Cells
            ' StrReverse works on the value as a string, so the number 123 becomes "321".
            oXLRng.Value = StrReverse(oXLRng.Value)
        Next

        ToggleStuff(True)
        oXLSheet = Nothing
        oXLSelection = Nothing
        oXLRng = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Replaces each selected cell with the first run of digits found in it, but only when all
    ''' selected cells share one column.
    ''' </summary>
    Public Shared Sub oXL_Extract_Digits()


        Dim oXLRng, oXLSelection As Excel.Range
        Dim CurrentColumn As Integer
        Dim oXLSheet As Worksheet
        Dim flg As Boolean
        oXLSheet = oEXA.ActiveSheet
        oXLSelection = oXLSheet.Cells.Application.Selection
        ' The selection's Column is the column of its first cell, used as the reference for the
        ' check below.
        CurrentColumn = oXLSelection.Column


        On Error Resume Next
        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbNewLine & "large amount of rows in Excel 2007. Please select limited data" & vbNewLine & " and reapply the operation.")
            Exit Sub
        End If


        'Check if the entire selection is from a single column...
        For Each oXLRng In oXLSelection.Cells
            ' A cell in any other column ends the method at once, with no message and no cell
            ' changed.
            If oXLRng.Column <> CurrentColumn Then
                flg = False
                Exit Sub
            Else
                flg = True
            End If
        Next
        If flg Then
            For Each oXLRng In oXLSelection.Cells
                ' The cell value is passed as a String, so a number is first turned into its text
                ' form.
                oXLRng.Value = ExtractDigits(oXLRng.Value)
            Next
        End If

        ToggleStuff(True)
        oXLSheet = Nothing
        oXLSelection = Nothing
        oXLRng = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Collects the first unbroken run of the characters 0 to 9 in cell and stops at the first
    ''' non-digit after it; a string with no digit yields "".
    ''' </summary>
    Public Shared Function ExtractDigits(ByVal cell As String) As Object
        Dim flag As Long
        Dim I As Long
        flag = 0
        ExtractDigits = ""
        For I = 1 To Len(cell)
            ' Until a digit is seen, flag stays 0 and leading non-digits are skipped; after that,
            ' flag 1 makes the next non-digit end the scan.
            If Mid(cell, I, 1) >= "0" And Mid(cell, I, 1) <= "9" Then
                flag = 1
                ExtractDigits = ExtractDigits & Mid(cell, I, 1)
                ' CDec turns the digits into a number on each pass, so leading zeros drop:
                ' "ab0071cd5" gives 71. A Decimal keeps up to 28 digits without an exponent.
                ExtractDigits = CDec(ExtractDigits)
            ElseIf flag = 1 Then
                ' Only the first run counts: "ab12cd34" returns 12, not 1234.
                Exit Function
            End If
        Next I
    End Function

    ''' <summary>
    ''' Follows the same flow as oXL_Extract_Digits, but writes the first run of letters instead.
    ''' </summary>
    Public Shared Sub oXL_Extract_Alpha()


        Dim oXLRng, oXLSelection As Excel.Range
        Dim CurrentColumn As Integer
        Dim oXLSheet As Worksheet
        Dim flg As Boolean
        oXLSheet = oEXA.ActiveSheet
        oXLSelection = oXLSheet.Cells.Application.Selection
        CurrentColumn = oXLSelection.Column


        On Error Resume Next
        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbNewLine & "large amount of rows in Excel 2007. Please select limited data" & vbNewLine & " and reapply the operation.")
            Exit Sub
        End If


        'Check if the entire selection is from a single column...
        For Each oXLRng In oXLSelection.Cells
            If oXLRng.Column <> CurrentColumn Then
                flg = False
                Exit Sub
            Else
                flg = True
            End If
        Next
        If flg Then
            For Each oXLRng In oXLSelection.Cells
                oXLRng.Value = ExtractAlpha(oXLRng.Value)
            Next
        End If
        ToggleStuff(True)
        oXLSheet = Nothing
        oXLSelection = Nothing
        oXLRng = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Gathers the first unbroken run of ASCII letters in cell and stops at the next character that
    ''' is not one; a string with no letters gives "".
    ''' </summary>
    Public Shared Function ExtractAlpha(ByVal cell As String) As Object
        Dim flag As Long
        Dim I As Long
        flag = 0
        ExtractAlpha = ""
        For I = 1 To Len(cell)
            ' Character codes 65 to 90 are A to Z and 97 to 122 are a to z, so digits, spaces,
            ' punctuation and accented letters all count as breaks.
            If (Asc(Mid(cell, I, 1)) >= 65 And Asc(Mid(cell, I, 1)) <= 90) Or (Asc(Mid(cell, I, 1)) >= 97 And Asc(Mid(cell, I, 1)) <= 122) Then
                flag = 1
                ExtractAlpha = ExtractAlpha & Mid(cell, I, 1)
            ElseIf flag = 1 Then
                ' "12ab3cd" returns "ab"; the "cd" after the digit is dropped.
                Exit Function
            End If
        Next I
    End Function

    ''' <summary>
    ''' Colours each character of each selected cell in turn from the array Colorarr, after
    ''' oXL_ColorArray_Dark has run.
    ''' </summary>
    Public Shared Sub oXL_RainBowColors_Dark()
        Dim oXLRng, oXLSelection As Excel.Range
        Dim count As Integer
        Dim oXLSheet As Worksheet

        ' Called before the loop; the loop below reads its colour indexes from Colorarr.
        oXL_ColorArray_Dark()

        oXLSheet = oEXA.ActiveSheet
        oXLSelection = oXLSheet.Cells.Application.Selection

        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbNewLine & "large amount of rows in Excel 2007. Please select limited data" & vbNewLine & " and reapply the operation.")
            Exit Sub
        End If

        ' Error skipping starts only here, after the CheckSelection test, so it covers the
        ' colouring loop.
        On Error Resume Next
        For Each oXLRng In oXLSelection.Cells

            For count = 1 To Len(oXLRng.Value)
                With oXLRng.Characters(count, 1).Font
                    ' count Mod 7 cycles through indexes 1 to 6 and then 0: characters 1 to 6 take
                    ' entries 1 to 6, character 7 takes entry 0, and character 8 takes entry 1
                    ' again, so up to seven entries of Colorarr are read.
                    .ColorIndex = Colorarr(count Mod 7)
                End With
            Next
        Next
        ToggleStuff(True)
        oXLSheet = Nothing
        oXLSelection = Nothing
        oXLRng = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Runs the same colouring loop as the dark version, with oXL_ColorArray_Light run first.
    ''' </summary>
    Public Shared Sub oXL_RainBowColors_Light()
        Dim oXLRng, oXLSelection As Excel.Range
        Dim count As Integer
        Dim oXLSheet As Worksheet

        oXL_ColorArray_Light()

        oXLSheet = oEXA.ActiveSheet
        oXLSelection = oXLSheet.Cells.Application.Selection

        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbNewLine & "large amount of rows in Excel 2007. Please select limited data" & vbNewLine & " and reapply the operation.")
            Exit Sub
        End If

        On Error Resume Next
        For Each oXLRng In oXLSelection.Cells

            For count = 1 To Len(oXLRng.Value)
                With oXLRng.Characters(count, 1).Font
                    .ColorIndex = Colorarr(count Mod 7)
                End With
            Next
        Next
        ToggleStuff(True)
        oXLSheet = Nothing
        oXLSelection = Nothing
        oXLRng = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Sets superscript on the first character of each non-empty selected cell.
    ''' </summary>
    Public Shared Sub oXL_SuperScriptFirstCharacter()
        Dim oXLRng, oXLSelection As Excel.Range
        Dim oXLSheet As Worksheet
        oXLSheet = oEXA.ActiveSheet
        oXLSelection = oXLSheet.Cells.Application.Selection

        On Error Resume Next
        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbNewLine & "large amount of rows in Excel 2007. Please select limited data" & vbNewLine & " and reapply the operation.")
            Exit Sub
        End If

        For Each oXLRng In oXLSelection.Cells
            ' Characters count along the shown text; Len of a number's Value would be its byte size.
            If Len(oXLRng.Text) > 0 Then oXLRng.Characters(1, 1).Font.Superscript = True
        Next

        ToggleStuff(True)
        oXLSheet = Nothing
        oXLSelection = Nothing
        oXLRng = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Sets superscript on the last character of each non-empty selected cell.
    ''' </summary>
    Public Shared Sub oXL_SuperScriptLastCharacter()
        Dim oXLRng, oXLSelection As Excel.Range
        Dim oXLSheet As Worksheet
        oXLSheet = oEXA.ActiveSheet
        oXLSelection = oXLSheet.Cells.Application.Selection

        On Error Resume Next
        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbNewLine & "large amount of rows in Excel 2007. Please select limited data" & vbNewLine & " and reapply the operation.")
            Exit Sub
        End If

        For Each oXLRng In oXLSelection.Cells
            ' The length of the shown text picks the last visible character: a cell showing "m2"
            ' gets its "2" raised.
            If Len(oXLRng.Text) > 0 Then oXLRng.Characters(Len(oXLRng.Text), 1).Font.Superscript = True
        Next

        ToggleStuff(True)
        oXLSheet = Nothing
        oXLSelection = Nothing
        oXLRng = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Subscript counterpart of the first-character superscript command.
    ''' </summary>
    Public Shared Sub oXL_SubScriptFirstCharacter()
        Dim oXLRng, oXLSelection As Excel.Range
        Dim oXLSheet As Worksheet
        oXLSheet = oEXA.ActiveSheet
        oXLSelection = oXLSheet.Cells.Application.Selection

        On Error Resume Next
        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbNewLine & "large amount of rows in Excel 2007. Please select limited data" & vbNewLine & " and reapply the operation.")
            Exit Sub
        End If

        For Each oXLRng In oXLSelection.Cells
            If Len(oXLRng.Text) > 0 Then oXLRng.Characters(1, 1).Font.Subscript = True
        Next

        ToggleStuff(True)
        oXLSheet = Nothing
        oXLSelection = Nothing
        oXLRng = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Subscript counterpart of the last-character superscript command.
    ''' </summary>
    Public Shared Sub oXL_SubScriptLastCharacter()
        Dim oXLRng, oXLSelection As Excel.Range
        Dim oXLSheet As Worksheet
        oXLSheet = oEXA.ActiveSheet
        oXLSelection = oXLSheet.Cells.Application.Selection

        On Error Resume Next
        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbNewLine & "large amount of rows in Excel 2007. Please select limited data" & vbNewLine & " and reapply the operation.")
            Exit Sub
        End If

        For Each oXLRng In oXLSelection.Cells
            If Len(oXLRng.Text) > 0 Then oXLRng.Characters(Len(oXLRng.Text), 1).Font.Subscript = True
        Next

        ToggleStuff(True)
        oXLSheet = Nothing
        oXLSelection = Nothing
        oXLRng = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Replaces each formula in the selection with its current result.
    ''' </summary>
    Public Shared Sub oXL_Convert_Formulas_to_Values()
        Dim oXLRng, oXLSelection As Excel.Range
        Dim oXLSheet As Worksheet
        oXLSheet = oEXA.ActiveSheet
        oXLSelection = oXLSheet.Cells.Application.Selection

        On Error Resume Next
        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbNewLine & "large amount of rows in Excel 2007. Please select limited data" & vbNewLine & " and reapply the operation.")
            Exit Sub
        End If

        For Each oXLRng In oXLSelection.Cells
            ' Pasting the value onto the cell removes the formula; errors and text stay as they are.
            If oXLRng.HasFormula Then
                oXLRng.Copy()
                oXLRng.PasteSpecial(Paste:=Excel.XlPasteType.xlPasteValues)
            End If
        Next
        ' Turns off copy mode after the loop, so the outline left by the last Copy is cleared.
        oEXA.CutCopyMode = False

        ToggleStuff(True)
        oXLSheet = Nothing
        oXLSelection = Nothing
        oXLRng = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Turns numbers stored as text into real numbers.
    ''' </summary>
    Public Shared Sub oXL_Convert_Textual_Numbers_to_Values()
        Dim oXLRng, oXLSelection As Excel.Range
        Dim oXLSheet As Worksheet
        oXLSheet = oEXA.ActiveSheet
        oXLSelection = oXLSheet.Cells.Application.Selection

        On Error Resume Next
        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbNewLine & "large amount of rows in Excel 2007. Please select limited data" & vbNewLine & " and reapply the operation.")
            Exit Sub
        End If

        For Each oXLRng In oXLSelection.Cells
            ' Only String values that IsNumeric accepts are changed; true numbers, empty cells and
            ' other text are left alone.
            If TypeOf oXLRng.Value Is String And IsNumeric(oXLRng.Value) Then
                ' The format is reset from Text first; a Double written into a Text-formatted cell
                ' would be kept as text again.
                oXLRng.NumberFormat = "General"
                ' CDbl parses the string, so the text "42.50" becomes the number 42.5.
                oXLRng.Value = CDbl(oXLRng.Value)
            End If
        Next

        ToggleStuff(True)
        oXLSheet = Nothing
        oXLSelection = Nothing
        oXLRng = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Turns numeric cell values into text.
    ''' </summary>
    Public Shared Sub oXL_Convert_Numbers_to_Textual_Values()
        Dim oXLRng, oXLSelection As Excel.Range
        Dim oXLSheet As Worksheet
        oXLSheet = oEXA.ActiveSheet
        oXLSelection = oXLSheet.Cells.Application.Selection

        On Error Resume Next
        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbNewLine & "large amount of rows in Excel 2007. Please select limited data" & vbNewLine & " and reapply the operation.")
            Exit Sub
        End If

        For Each oXLRng In oXLSelection.Cells
            ' Excel hands numbers over as Double; text, TRUE/FALSE, dates and empty cells are left.
            If TypeOf oXLRng.Value Is Double Then
                ' The Text format is set before the write, so Excel keeps the string from CStr as
                ' text rather than reading it back as a number.
                oXLRng.NumberFormat = "@"
                oXLRng.Value = CStr(oXLRng.Value)
            End If
        Next

        ToggleStuff(True)
        oXLSheet = Nothing
        oXLSelection = Nothing
        oXLRng = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Negates each numeric cell value: 5 becomes -5 and -2.5 becomes 2.5, while text that looks
    ''' like a number is not touched.
    ''' </summary>
    Public Shared Sub oXL_Change_Number_Sign()
        Dim oXLRng, oXLSelection As Excel.Range
        Dim oXLSheet As Worksheet
        oXLSheet = oEXA.ActiveSheet
        oXLSelection = oXLSheet.Cells.Application.Selection

        On Error Resume Next
        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbNewLine & "large amount of rows in Excel 2007. Please select limited data" & vbNewLine & " and reapply the operation.")
            Exit Sub
        End If

        For Each oXLRng In oXLSelection.Cells
            If TypeOf oXLRng.Value Is Double Then oXLRng.Value = -oXLRng.Value
        Next

        ToggleStuff(True)
        oXLSheet = Nothing
        oXLSelection = Nothing
        oXLRng = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Replaces each numeric cell value with its spelling from SpellNumber; text, empty cells and
    ''' numbers stored as text stay as they are.
    ''' </summary>
    Public Shared Sub oXL_Spell_Numbers()
        Dim oXLRng, oXLSelection As Excel.Range
        Dim oXLSheet As Worksheet
        oXLSheet = oEXA.ActiveSheet
        oXLSelection = oXLSheet.Cells.Application.Selection

        On Error Resume Next
        ToggleStuff(False)

        If CheckSelection() = False Then
            MsgBox("This operation can't be applied to the whole column due to " & vbNewLine & "large amount of rows in Excel 2007. Please select limited data" & vbNewLine & " and reapply the operation.")
            Exit Sub
        End If

        For Each oXLRng In oXLSelection.Cells
            ' The written value is text, so any fraction is lost: 12.75 becomes "Twelve".
            If TypeOf oXLRng.Value Is Double Then oXLRng.Value = SpellNumber(oXLRng.Value)
        Next

        ToggleStuff(True)
        oXLSheet = Nothing
        oXLSelection = Nothing
        oXLRng = Nothing
        On Error GoTo 0
    End Sub

    ''' <summary>
    ''' Whole part of dNum in English words, without "and": 1234 gives "One Thousand Two Hundred
    ''' Thirty Four", 0 "Zero", -15 "Minus Fifteen".
    ''' </summary>
    Public Shared Function SpellNumber(ByVal dNum As Double) As String
        ' Split with no delimiter breaks on spaces, so sWords holds "Zero" to "Nineteen" at
        ' indexes 0 to 19.
        Dim sWords() As String = Split("Zero One Two Three Four Five Six Seven Eight Nine Ten Eleven Twelve Thirteen Fourteen Fifteen Sixteen Seventeen Eighteen Nineteen")
        ' sTens starts at Twenty, so index 0 stands for the tens digit 2; hence the - 2 below.
        Dim sTens() As String = Split("Twenty Thirty Forty Fifty Sixty Seventy Eighty Ninety")
        Dim sScale() As String = Split("Billion Million Thousand Hundred")
        ' The divisors line up with sScale by index, from 1000000000 with Billion down to 100 with
        ' Hundred, and are tried largest first.
        Dim dSize() As Double = {1000000000.0#, 1000000.0#, 1000.0#, 100.0#}
        Dim i As Integer
        ' Fix drops the fraction toward zero, so -7.9 becomes -7 before the sign test.
        dNum = Fix(dNum)
        ' Recurses with the positive value, so -15 gives "Minus " & "Fifteen".
        If dNum < 0 Then Return "Minus " & SpellNumber(-dNum)
        ' The largest scale that fits names the leading part; the remainder is spelled after it.
        For i = 0 To 3
            If dNum >= dSize(i) Then
                ' The part above the scale is spelled by a recursive call. 1234 first fits 1000,
                ' and Fix(1.234) is 1, giving "One Thousand"; the remainder 234 then fits 100,
                ' giving "Two Hundred" followed by "Thirty Four".
                SpellNumber = SpellNumber(Fix(dNum / dSize(i))) & " " & sScale(i)
                ' A zero remainder adds nothing, so 3000 is just "Three Thousand". Counts of
                ' billions above 999 are spelled with inner scales, so 2000000000000 reads "Two
                ' Thousand Billion".
                If dNum Mod dSize(i) > 0 Then SpellNumber = SpellNumber & " " & SpellNumber(dNum Mod dSize(i))
                Exit Function
            End If
        Next
        ' Below 20 the Double is used directly as an index; by this point dNum is a whole number
        ' from 0 to 19.
        If dNum < 20 Then Return sWords(dNum)
        ' 47 gives Fix(4.7) - 2 = 2, which is "Forty", and 47 Mod 10 = 7 adds "Seven"; 40 stops at
        ' "Forty".
        SpellNumber = sTens(Fix(dNum / 10) - 2)
        If dNum Mod 10 > 0 Then SpellNumber = SpellNumber & " " & sWords(dNum Mod 10)
    End Function


#End Region


End Class
