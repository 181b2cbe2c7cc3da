' Stand-in for Microsoft Excel's object model (interop), which can't be had here. This part holds the
' rules the in-memory workbook shares (addresses, values typed in, shown text) and the workbook's
' plain XML file form that Workbooks.Open, Save, SaveAs and SaveCopyAs read and write.
Namespace Microsoft.Office.Interop.Excel

    Friend Module XL
        Friend Const MR As Integer = 1048576, MC As Integer = 16384
        Friend ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Friend ReadOnly ErrNo As Integer() = {-2146826288, -2146826281, -2146826273, -2146826265, -2146826259, -2146826252, -2146826246}
        Friend ReadOnly ErrTx As String() = {"#NULL!", "#DIV/0!", "#VALUE!", "#REF!", "#NAME?", "#NUM!", "#N/A"}

        ' A cell's key: row * 20000 + column, so keys sort row by row.
        Friend Function Key(r As Integer, c As Integer) As Long
            Return CLng(r) * 20000 + c
        End Function

        Friend Function Fail(msg As String) As Exception
            Return New System.Runtime.InteropServices.COMException(msg, &H800A03EC)
        End Function

        Friend Function Eq(o As Object, n As Integer) As Boolean
            Return o IsNot Nothing AndAlso CInt(o) = n
        End Function

        Friend Function Ok(a As Rect) As Rect
            If a.R1 < 1 OrElse a.C1 < 1 OrElse a.R2 > MR OrElse a.C2 > MC Then Throw Fail("Application-defined or object-defined error")
            Return a
        End Function

        Friend Function ColName(c As Integer) As String
            Dim s = ""
            Do While c > 0
                s = ChrW(65 + (c - 1) Mod 26) & s
                c = (c - 1) \ 26
            Loop
            Return s
        End Function

        Friend Function Addr(a As Rect, ra As Boolean, ca As Boolean) As String
            Dim rp = If(ra, "$", ""), cp = If(ca, "$", "")
            If a.FullRows() Then Return rp & a.R1 & ":" & rp & a.R2
            If a.FullCols() Then Return cp & ColName(a.C1) & ":" & cp & ColName(a.C2)
            Dim s = cp & ColName(a.C1) & rp & a.R1
            Return If(a.Rows() = 1 AndAlso a.Cols() = 1, s, s & ":" & cp & ColName(a.C2) & rp & a.R2)
        End Function

        ' "A1", "$A$1:C5", "A:C", "1:3", areas joined by ",".
        Friend Function ParseAddr(s As String) As List(Of Rect)
            Dim l As New List(Of Rect)
            For Each part In s.Replace("$", "").Split(","c)
                Dim p = part.Split(":"c), a = Ref(p(0)), b = Ref(p(p.Length - 1))
                If p.Length > 2 Then Throw Fail("Method 'Range' failed")
                l.Add(Ok(New Rect(If(a(0) = 0, 1, a(0)), If(a(1) = 0, 1, a(1)), If(b(0) = 0, MR, b(0)), If(b(1) = 0, MC, b(1)))))
            Next
            Return l
        End Function

        Private Function Ref(s As String) As Integer()
            Dim m = System.Text.RegularExpressions.Regex.Match(s.Trim(), "^([A-Za-z]{0,3})(\d{0,7})$"), c = 0
            If Not m.Success OrElse s.Trim() = "" Then Throw Fail("Method 'Range' failed")
            For Each ch In m.Groups(1).Value.ToUpper()
                c = c * 26 + AscW(ch) - 64
            Next
            Return {If(m.Groups(2).Value = "", 0, CInt(m.Groups(2).Value)), c}
        End Function

        ' Adds an area to a union, merging it with areas it extends to one rectangle, as Excel does.
        Friend Sub AddArea(l As List(Of Rect), a As Rect)
            Dim i = 0, pos = l.Count
            Do While i < l.Count
                Dim b = l(i)
                If a.Inside(b) Then Return
                If b.Inside(a) OrElse (a.C1 = b.C1 AndAlso a.C2 = b.C2 AndAlso a.R1 <= b.R2 + 1 AndAlso b.R1 <= a.R2 + 1) OrElse
                   (a.R1 = b.R1 AndAlso a.R2 = b.R2 AndAlso a.C1 <= b.C2 + 1 AndAlso b.C1 <= a.C2 + 1) Then
                    a = a.Box(b) : l.RemoveAt(i) : pos = Math.Min(pos, i) : i = 0
                Else
                    i += 1
                End If
            Loop
            l.Insert(Math.Min(pos, l.Count), a)
        End Sub

        ' A value as Excel stores it when it is typed in: numbers, TRUE/FALSE, error texts and dates
        ' are converted unless the cell's format is text ("@"); "" empties the cell.
        Friend Function Conv(v As Object, fmt As String) As Object
            If v Is Nothing OrElse TypeOf v Is DBNull Then Return Nothing
            If TypeOf v Is Boolean OrElse TypeOf v Is Date OrElse TypeOf v Is Double Then Return v
            If TypeOf v IsNot String AndAlso IsNumeric(v) Then Return CDbl(v)
            Dim s = CStr(v), d As Double, u = s.ToUpper()
            If s = "" Then Return Nothing
            If fmt = "@" Then Return s
            If s Like "*#*" AndAlso Double.TryParse(s, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.CurrentCulture, d) Then Return d
            If u = "TRUE" OrElse u = "FALSE" Then Return u = "TRUE"
            If Array.IndexOf(ErrTx, u) >= 0 Then Return ErrNo(Array.IndexOf(ErrTx, u))
            If IsDate(s) Then Return CDate(s)
            Return s
        End Function

        ' The text a cell shows.
        Friend Function Show(c As Cell) As String
            If c Is Nothing OrElse c.V Is Nothing Then Return ""
            Dim v = c.V, f = c.Fmt
            If TypeOf v Is Boolean Then Return If(CBool(v), "TRUE", "FALSE")
            If TypeOf v Is Integer Then Return ErrTx(Array.IndexOf(ErrNo, CInt(v)))
            If TypeOf v Is Date Then Return Format(v, If(f Like "*[dy]*", If(f.Contains("h"), f, f.Replace("m", "M")), "d-MMM-yy"))
            If TypeOf v Is Double AndAlso f IsNot Nothing AndAlso f <> "@" Then Return Format(v, f)
            Return CStr(v)
        End Function

        Private Function At(e As XElement, n As String) As String
            Return e.Attribute(n)?.Value
        End Function

        Private Function Num(e As XElement, n As String, d As Double) As Double
            Return If(At(e, n) Is Nothing, d, Double.Parse(At(e, n), Inv))
        End Function

        Private Sub Att(e As XElement, n As String, v As Object, d As Object)
            If v IsNot Nothing AndAlso Not v.Equals(d) Then e.SetAttributeValue(n, If(TypeOf v Is Boolean, If(CBool(v), "1", "0"), v))
        End Sub

        ' The file form; without view state (active sheet, selections) it tells whether a workbook changed.
        Friend Function WBook(b As Workbook, view As Boolean) As XElement
            Dim x As New XElement("workbook")
            If view AndAlso b.Act IsNot Nothing Then x.SetAttributeValue("active", b.Act.Name)
            For Each s In b.L
                x.Add(WSheet(s, view))
            Next
            For Each n In b.NameList
                x.Add(New XElement("name", New XAttribute("name", n.Name), New XAttribute("ref", n.RefersTo)))
            Next
            For Each m As Microsoft.Vbe.Interop.VBComponent In b.VBProject.VBComponents.L
                x.Add(New XElement("vba", New XAttribute("name", m.Name), New XAttribute("type", CInt(m.Type)), String.Join(vbLf, m.CodeModule.Lines)))
            Next
            Return x
        End Function

        Friend Function WSheet(s As SheetBase, view As Boolean) As XElement
            Dim w = TryCast(s, Worksheet), x As New XElement(If(w Is Nothing, "chartsheet", "sheet"), New XAttribute("name", s.Name))
            If view AndAlso w IsNot Nothing Then Att(x, "sel", w.Sel.Address(False, False), "A1")
            Att(x, "visible", s.Vis, -1)
            If w IsNot Nothing Then Att(x, "tab", w.Tab.ColorIndex, -4142) : Att(x, "password", w.Pw, Nothing)
            If view Then Att(x, "selected", s.Selected, False)
            If w Is Nothing Then Return x
            For Each k In w.D.Keys.OrderBy(Function(n) n)
                Dim c = w.D(k), e As New XElement("c", New XAttribute("r", ColName(CInt(k Mod 20000)) & (k \ 20000)))
                If c.IsDefault() Then Continue For
                Dim v = c.V, t = If(TypeOf v Is Double, "n", If(TypeOf v Is Boolean, "b", If(TypeOf v Is Date, "d", If(TypeOf v Is Integer, "e", "s"))))
                If v IsNot Nothing Then e.Add(New XAttribute("v", If(t = "n", CDbl(v).ToString("R", Inv), If(t = "d", CDate(v).ToString("s", Inv), Show(c)))), New XAttribute("t", t))
                Att(e, "f", c.F, Nothing) : Att(e, "fmt", c.Fmt, Nothing) : Att(e, "color", c.Color, -4105) : Att(e, "bold", c.Bold, False)
                Att(e, "italic", c.Italic, False) : Att(e, "underline", c.Underline, -4142) : Att(e, "fill", c.Fill, -4142)
                Att(e, "locked", c.Locked, True) : Att(e, "hidden", c.Hidden, False) : Att(e, "comment", c.Comment, Nothing) : Att(e, "link", c.Link, Nothing)
                For Each p In c.Ch.OrderBy(Function(q) q.Key)
                    Dim h As New XElement("ch", New XAttribute("i", p.Key))
                    Att(h, "color", p.Value.Color, 0) : Att(h, "sup", p.Value.Sup, False) : Att(h, "sub", p.Value.Subs, False)
                    If h.Attributes().Count() > 1 Then e.Add(h)
                Next
                x.Add(e)
            Next
            For Each o In w.Charts
                x.Add(New XElement("chart", New XAttribute("name", o.Name), New XAttribute("left", o.Chart.Lf), New XAttribute("top", o.Chart.Tp),
                                   New XAttribute("width", o.Chart.W), New XAttribute("height", o.Chart.H)))
            Next
            For Each p In w.Pivots
                x.Add(New XElement("pivot", New XAttribute("name", p.Name), New XAttribute("range", Addr(p.Rc, False, False))))
            Next
            Return x
        End Function

        Friend Function RBook(app As Application, x As XElement) As Workbook
            Dim b As New Workbook(app)
            For Each e In x.Elements()
                Select Case e.Name.LocalName
                    Case "sheet", "chartsheet" : b.L.Add(RSheet(b, e))
                    Case "name" : b.NameList.Add(New Name With {.Wb = b, .Name = At(e, "name"), .RefersTo = At(e, "ref")})
                    Case "vba"
                        Dim m As New Microsoft.Vbe.Interop.VBComponent With {.Name = At(e, "name"), .Type = CInt(Num(e, "type", 1))}
                        If e.Value <> "" Then m.CodeModule.Lines.AddRange(e.Value.Replace(vbCr, "").Split(CChar(vbLf)))
                        b.VBProject.VBComponents.L.Add(m)
                End Select
            Next
            b.Act = If(b.L.FirstOrDefault(Function(s) s.Name = At(x, "active")), b.L.FirstOrDefault(Function(s) s.Vis = -1))
            Return b
        End Function

        Friend Function RSheet(b As Workbook, e As XElement) As SheetBase
            Dim w As Worksheet = Nothing, s As SheetBase
            If e.Name.LocalName = "sheet" Then w = New Worksheet(b, At(e, "name")) : s = w Else s = New Chart With {.Wb = b, .Name = At(e, "name")}
            s.Vis = CInt(Num(e, "visible", -1)) : s.Selected = At(e, "selected") = "1"
            If w Is Nothing Then Return s
            w.Tab.ColorIndex = CInt(Num(e, "tab", -4142)) : w.Pw = At(e, "password")
            For Each c In e.Elements("c")
                Dim a = ParseAddr(At(c, "r"))(0), v = At(c, "v")
                Dim x As New Cell With {.Fmt = At(c, "fmt"), .F = At(c, "f"), .Color = CInt(Num(c, "color", -4105)), .Bold = At(c, "bold") = "1",
                    .Italic = At(c, "italic") = "1", .Underline = CInt(Num(c, "underline", -4142)), .Fill = CInt(Num(c, "fill", -4142)),
                    .Locked = At(c, "locked") <> "0", .Hidden = At(c, "hidden") = "1", .Comment = At(c, "comment"), .Link = At(c, "link")}
                Select Case At(c, "t")
                    Case "n" : x.V = Double.Parse(v, Inv)
                    Case "b" : x.V = v.ToUpper() = "TRUE"
                    Case "d" : x.V = Date.Parse(v, Inv)
                    Case "e" : x.V = ErrNo(Array.IndexOf(ErrTx, v))
                    Case "s" : x.V = v
                    Case Else : x.V = Conv(v, x.Fmt)
                End Select
                For Each h In c.Elements("ch")
                    x.Ch(CInt(At(h, "i"))) = New CharFmt With {.Color = CInt(Num(h, "color", 0)), .Sup = At(h, "sup") = "1", .Subs = At(h, "sub") = "1"}
                Next
                w.D(Key(a.R1, a.C1)) = x
            Next
            For Each c In e.Elements("chart")
                Dim o As ChartObject = w.ChartObjects().Add(Num(c, "left", 0), Num(c, "top", 0), Num(c, "width", 360), Num(c, "height", 216))
                o.Name = At(c, "name")
            Next
            For Each c In e.Elements("pivot")
                w.Pivots.Add(New PivotTable With {.Ws = w, .Name = At(c, "name"), .Rc = ParseAddr(At(c, "range"))(0)})
            Next
            If At(e, "sel") IsNot Nothing Then w.Range(At(e, "sel")).Select()
            Return s
        End Function
    End Module

End Namespace
