Imports Xunit
Imports System.Windows.Forms

Public Class TextTests
    Const Refusal = "This operation can't be applied to the whole column due to " & vbCrLf & "large amount of rows in Excel 2007. Please select limited data" & vbCrLf & " and reapply the operation."

    ' Opens sheet S with the given cell attributes in A1, A2... and selects them.
    Private Shared Sub Col(ParamArray cs() As String)
        Open("<sheet name='S'>" & String.Concat(cs.Select(Function(c, i) $"<c r='A{i + 1}' {c}/>")) & "</sheet>", "A1:A" & cs.Length)
    End Sub

    Private Shared Function Ctl(f As Form, name As String) As Object
        ' Find searches nested controls too, and the first match is taken. A name that matches
        ' nothing gives an empty array, so the index throws and the test fails.
        Return f.Controls.Find(name, True)(0)
    End Function

    ' p: superscript, b: subscript, -: neither, per character of the cell's text.
    Private Shared Function Marks(a As String) As String
        Dim s = ""
        ' The loop runs once per character of the displayed text. In WholeColumnIsRefused, " aB1 "
        ' has five characters, so an unformatted cell gives "-----".
        For i = 1 To Len(Cell(a).Text)
            Dim f = Cell(a).Characters(i, 1).Font
            ' Superscript is tested before subscript, so a character flagged as both reads as "p".
            s &= If(f.Superscript, "p", If(f.Subscript, "b", "-"))
        Next
        Return s
    End Function

    <Fact>
    Public Sub AddTextFormOpensAndCancelLeavesCells()
        Col("v='abc'")
        Click("Show_ADDTEXT_Form")
        ' The form is found by name among the open forms, so Click must leave it open.
        Dim f = Application.OpenForms("frm_InsertText")
        ' Beginning is the default insertion choice when the form opens.
        Assert.True(CType(Ctl(f, "optBeginning"), RadioButton).Checked)
        Ctl(f, "txtText").Text = "x"
        CType(Ctl(f, "btnCancel"), Button).PerformClick()
        Assert.Equal("abc", Cell("A1").Value)
        ' Cancel must close the form as well as leave A1 untouched.
        Assert.Equal(0, Application.OpenForms.Count)
    End Sub

    <Theory>
    <InlineData("0", "optBeginning", "", "v='12'", "012")>
    <InlineData("x", "optEnd", "", "v='abc'", "abcx")>
    <InlineData("x", "optMiddle", "", "v='abcde'", "abxcde")>
    <InlineData("x", "optMiddle", "", "v='a'", "ax")>
    <InlineData("x", "optAfter", "2", "v='abcde'", "abxcde")>
    <InlineData("x", "optAfter", "9", "v='abc'", "abcx")>
    Public Sub AddTextInsertsAtTheChosenPosition(t As String, opt As String, n As String, c As String, expected As String)
        ' Insertion after position 2 of "abcde" gives "abxcde", and position 9 on "abc" appends.
        ' Middle gives "abxcde" for "abcde" and "ax" for "a".
        Col(c)
        Click("Show_ADDTEXT_Form")
        Dim f = Application.OpenForms("frm_InsertText")
        Ctl(f, "txtText").Text = t
        CType(Ctl(f, opt), RadioButton).Checked = True
        ' Only the optAfter rows use a position; the other rows leave it empty.
        Ctl(f, "txtPosition").Text = n
        CType(Ctl(f, "btnOK"), Button).PerformClick()
        Assert.Equal(expected, Cell("A1").Value)
        ' The text format "@" is applied in every case, so "012" keeps its leading zero.
        Assert.Equal("@", Cell("A1").NumberFormat)
        Assert.Equal(0, Application.OpenForms.Count)
    End Sub

    <Fact>
    Public Sub ReverseText()
        Col("v='abc'", "v='120'")
        Click("Reverse_Text")
        Assert.Equal("cba", Cell("A1").Value)
        ' "120" reversed is "021", which is read back as the number 21.0, so the leading zero is
        ' lost.
        Assert.Equal(21.0, Cell("A2").Value)
    End Sub

    <Theory>
    <InlineData("Extract_Digits", "ab0071cd5", 71.0)>
    <InlineData("Extract_Digits", "abc", Nothing)>
    <InlineData("Extract_Digits", "no 12345678901234567.", 12345678901234568.0)>
    <InlineData("Extract_Alpha", "12abC3de", "abC")>
    <InlineData("Extract_Alpha", "123", Nothing)>
    Public Sub ExtractKeepsTheFirstRun(id As String, v As String, expected As Object)
        ' Only the first contiguous run is kept: "ab0071cd5" yields "0071", stored as 71.0, and
        ' the later "5" is dropped. With no run, the cell ends up empty. A 17-digit run is beyond
        ' double precision and rounds to ...568.
        Col($"v='{v}'")
        Click(id)
        Assert.Equal(expected, Cell("A1").Value)
    End Sub

    <Theory>
    <InlineData("Extract_Digits")>
    <InlineData("Extract_Alpha")>
    Public Sub ExtractRefusesTwoColumns(id As String)
        ' With two columns selected, both cells stay as they were and no message is recorded, so
        ' the refusal is silent.
        Open("<sheet name='S'><c r='A1' v='a1b'/><c r='B1' v='c2d'/></sheet>", "A1:B1")
        Click(id)
        Assert.Equal("a1b", Cell("A1").Value)
        Assert.Equal("c2d", Cell("B1").Value)
        Assert.Empty(Dialogs.Shown)
    End Sub

    <Theory>
    <InlineData("ChangeUCase", "HELLO WORLD", 5.0)>
    <InlineData("ChangeLCase", "hello world", 5.0)>
    <InlineData("ChangePCase", "Hello World", 5.0)>
    <InlineData("ChangeSCase", "Hello world", 5.0)>
    <InlineData("ChangeTCase", "HeLlO WoRlD", 5.0)>
    Public Sub CaseChanges(id As String, expected As String, number As Double)
        ' A2 holds the number 5 and must stay numeric after every case command. T alternates upper
        ' and lower case by position across the whole string, including the space. S capitalises
        ' only the first letter.
        Col("v='hELLO wORLD'", "v='5'")
        Click(id)
        Assert.Equal(expected, Cell("A1").Value)
        Assert.Equal(number, Cell("A2").Value)
    End Sub

    <Theory>
    <InlineData("TrimLText", "a   b  ")>
    <InlineData("TrimRText", "  a   b")>
    <InlineData("TrimBText", "a   b")>
    <InlineData("TrimEText", "a b")>
    Public Sub Trims(id As String, expected As String)
        ' TrimE also collapses inner runs of spaces to one. TrimL and TrimR each trim one side
        ' only.
        Col("v='  a   b  '")
        Click(id)
        Assert.Equal(expected, Cell("A1").Value)
    End Sub

    <Theory>
    <InlineData("Left_Delete", "2", "cdefg", 345.0)>
    <InlineData("Right_Delete", "2", "abcde", 123.0)>
    <InlineData("Custom_Delete", "2|4", "aefg", 15.0)>
    Public Sub Deletes(id As String, r As String, expected As String, number As Double)
        Col("v='abcdefg'", "v='12345'", "v='ab'")
        ' The extra arguments are the responses the command receives; Custom_Delete takes a start
        ' and an end. Deleting 2 through 4 removes "bcd" and "234", and "15" comes back as the
        ' number 15.0. A3, "ab", stays as is in all three cases.
        Click(id, r.Split("|"c))
        Assert.Equal(expected, Cell("A1").Value)
        Assert.Equal(number, Cell("A2").Value)
        Assert.Equal("ab", Cell("A3").Value)
    End Sub

    <Fact>
    Public Sub DeletesIgnoreBadInput()
        Col("v='abcde'")
        ' The end, 3, comes before the start, 4. The recorded messages are the two prompt texts
        ' followed by the invalid-data message, and A1 is left unchanged.
        Click("Custom_Delete", "4", "3")
        Assert.Equal({"Please provide start position of text to be deleted.", "Please provide end position of text to be deleted.", "Invalid Data Entered !"}, Dialogs.Shown)
        Assert.Equal("abcde", Cell("A1").Value)
        ' A fresh sheet is opened, and from here Last() checks only the newest message.
        Col("v='abcdefg'", "v='12345'", "v='10' f='=B1*2'")
        Click("Left_Delete", "x")
        Assert.Equal("Only numeric values are processed.", Dialogs.Shown.Last())
        ' Right_Delete gets no response here. It still reports the numeric-only message, and all
        ' three cells, including the formula in A3, keep their contents.
        Click("Right_Delete")
        Assert.Equal("Only numeric values are processed.", Dialogs.Shown.Last())
        Assert.Equal("abcdefg", Cell("A1").Value)
        Assert.Equal(12345.0, Cell("A2").Value)
        Assert.Equal("=B1*2", Cell("A3").Formula)
    End Sub

    <Theory>
    <InlineData("RainBowColors_Dark", "11 5 51 12 54 30 13 11")>
    <InlineData("RainBowColors_Light", "39 17 50 44 46 3 41 39")>
    Public Sub Rainbows(id As String, expected As String)
        Col("v='abcdefgh'")
        Click(id)
        ' Each of the eight characters gets its own colour index. The first and eighth match, so
        ' the sequence repeats after seven.
        Assert.Equal(expected, String.Join(" ", Enumerable.Range(1, 8).Select(Function(i) Cell("A1").Characters(i, 1).Font.ColorIndex)))
    End Sub

    <Theory>
    <InlineData("SuperScriptFirstCharacter", "p--", "p-")>
    <InlineData("SuperScriptLastCharacter", "--p", "-p")>
    <InlineData("SubScriptFirstCharacter", "b--", "b-")>
    <InlineData("SubScriptLastCharacter", "--b", "-b")>
    Public Sub SuperAndSubscripts(id As String, text As String, number As String)
        ' The third cell has no attributes and stays blank. One mark is recorded per character, so
        ' "p--" means only the first of three is superscript.
        Col("v='abc'", "v='12'", "")
        Click(id)
        Assert.Equal(text, Marks("A1"))
        Assert.Equal(number, Marks("A2"))
        Assert.Equal("abc", Cell("A1").Value)
    End Sub

    <Theory>
    <InlineData("Convert_Formulas_to_Values", "v='2' f='=1+1'", 2.0, "General")>
    <InlineData("Convert_Formulas_to_Values", "v='#DIV/0!' t='e' f='=1/0'", -2146826281, "General")>
    <InlineData("Convert_Formulas_to_Values", "v='007' t='s' f='=&quot;007&quot;'", "007", "General")>
    <InlineData("Convert_Textual_Numbers_to_Values", "v='12' t='s' fmt='@'", 12.0, "General")>
    <InlineData("Convert_Numbers_to_Textual_Values", "v='12.5'", "12.5", "@")>
    <InlineData("Change_Number_Sign", "v='-2.5'", 2.5, "General")>
    Public Sub Conversions(id As String, c As String, expected As Object, fmt As String)
        ' A2 holds text and A3 a boolean, and both must pass through every conversion unchanged.
        ' A1 must always lose its formula while keeping its computed value, including the error
        ' value and the text "007".
        Col(c, "v='abc'", "v='TRUE'")
        Click(id)
        Assert.Equal(expected, Cell("A1").Value)
        Assert.Equal(fmt, Cell("A1").NumberFormat)
        Assert.Equal(False, Cell("A1").HasFormula)
        Assert.Equal("abc", Cell("A2").Value)
        Assert.Equal(True, Cell("A3").Value)
    End Sub

    <Theory>
    <InlineData("1234", "One Thousand Two Hundred Thirty Four")>
    <InlineData("13", "Thirteen")>
    <InlineData("90", "Ninety")>
    <InlineData("47.9", "Forty Seven")>
    <InlineData("300", "Three Hundred")>
    <InlineData("7005", "Seven Thousand Five")>
    <InlineData("2000019", "Two Million Nineteen")>
    <InlineData("0", "Zero")>
    <InlineData("-15.5", "Minus Fifteen")>
    <InlineData("abc", "abc")>
    Public Sub SpellNumbers(v As String, expected As String)
        ' Fractions are dropped: "47.9" gives "Forty Seven" and "-15.5" gives "Minus Fifteen".
        ' Zero groups are skipped, as in "Seven Thousand Five", and text such as "abc" is left
        ' alone.
        Col($"v='{v}'")
        Click("Spell_Numbers")
        Assert.Equal(expected, Cell("A1").Value)
    End Sub

    <Theory>
    <InlineData("ChangeUCase")> <InlineData("ChangeLCase")> <InlineData("ChangePCase")> <InlineData("ChangeSCase")>
    <InlineData("ChangeTCase")> <InlineData("TrimLText")> <InlineData("TrimRText")> <InlineData("TrimBText")>
    <InlineData("TrimEText")> <InlineData("Left_Delete")> <InlineData("Right_Delete")> <InlineData("Custom_Delete")>
    <InlineData("Reverse_Text")> <InlineData("Extract_Digits")> <InlineData("Extract_Alpha")>
    <InlineData("RainBowColors_Dark")> <InlineData("RainBowColors_Light")> <InlineData("SuperScriptFirstCharacter")>
    <InlineData("SuperScriptLastCharacter")> <InlineData("SubScriptFirstCharacter")> <InlineData("SubScriptLastCharacter")>
    <InlineData("Convert_Formulas_to_Values")> <InlineData("Convert_Textual_Numbers_to_Values")>
    <InlineData("Convert_Numbers_to_Textual_Values")> <InlineData("Change_Number_Sign")> <InlineData("Spell_Numbers")>
    Public Sub WholeColumnIsRefused(id As String)
        ' The cell has outer spaces, mixed case, a digit, a formula and a colour, so any command
        ' that ran on the whole column would change something visible.
        Open("<sheet name='S'><c r='A1' v=' aB1 ' f='=X' color='3'/></sheet>", "A:A")
        ' Two responses are supplied so that commands which ask for input would get answers. The
        ' refusal must be the only message, which means it comes before any prompt.
        Click(id, "1", "2")
        Assert.Equal({Refusal}, Dialogs.Shown)
        Assert.Equal(" aB1 ", Cell("A1").Value)
        Assert.Equal("=X", Cell("A1").Formula)
        Assert.Equal("-----", Marks("A1"))
        Assert.Equal(3, Cell("A1").Characters(1, 1).Font.ColorIndex)
        ' Screen updating must still be on after the refusal.
        Assert.True(App.ScreenUpdating)
    End Sub
End Class
