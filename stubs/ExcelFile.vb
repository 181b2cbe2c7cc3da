' Stand-in for Microsoft Excel's object model (interop), which can't be had here. This part holds the
' rules the in-memory workbook shares (addresses, values typed in, shown text) and the workbook's
' plain XML file form that Workbooks.Open, Save, SaveAs and SaveCopyAs read and write.
Namespace Microsoft.Office.Interop.Excel

    Friend Module XL
        Friend Const MaxRows As Integer = 1048576, MaxColumns As Integer = 16384
        Friend ReadOnly Invariant As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Friend ReadOnly ErrorCodes As Integer() = {-2146826288, -2146826281, -2146826273, -2146826265, -2146826259, -2146826252, -2146826246}
        Friend ReadOnly ErrorTexts As String() = {"#NULL!", "#DIV/0!", "#VALUE!", "#REF!", "#NAME?", "#NUM!", "#N/A"}

        ' A cell's key: row * 20000 + column, so keys sort row by row.
        Friend Function Key(r As Integer, c As Integer) As Long
            Return CLng(r) * 20000 + c
        End Function

        Friend Function Fail(msg As String) As Exception
            Return New System.Runtime.InteropServices.COMException(msg, &H800A03EC)
        End Function

        Friend Function ArgIs(arg As Object, value As Integer) As Boolean
            Return arg IsNot Nothing AndAlso CInt(arg) = value
        End Function

        Friend Function InSheet(area As Rect) As Rect
            If area.R1 < 1 OrElse area.C1 < 1 OrElse area.R2 > MaxRows OrElse area.C2 > MaxColumns Then Throw Fail("Application-defined or object-defined error")
            Return area
        End Function

        Friend Function ColName(c As Integer) As String
            Dim letters = ""
            Do While c > 0
                letters = ChrW(65 + (c - 1) Mod 26) & letters
                c = (c - 1) \ 26
            Loop
            Return letters
        End Function

        Friend Function AddressText(area As Rect, rowAbsolute As Boolean, colAbsolute As Boolean) As String
            Dim rowMark = If(rowAbsolute, "$", ""), colMark = If(colAbsolute, "$", "")
            If area.FullRows() Then Return rowMark & area.R1 & ":" & rowMark & area.R2
            If area.FullCols() Then Return colMark & ColName(area.C1) & ":" & colMark & ColName(area.C2)
            Dim topLeft = colMark & ColName(area.C1) & rowMark & area.R1
            Return If(area.Rows() = 1 AndAlso area.Cols() = 1, topLeft, topLeft & ":" & colMark & ColName(area.C2) & rowMark & area.R2)
        End Function

        ' "A1", "$A$1:C5", "A:C", "1:3", areas joined by ",".
        Friend Function ParseAddress(text As String) As List(Of Rect)
            Dim areas As New List(Of Rect)
            For Each part In text.Replace("$", "").Split(","c)
                Dim ends = part.Split(":"c), first = RowAndColumn(ends(0)), last = RowAndColumn(ends(ends.Length - 1))
                If ends.Length > 2 Then Throw Fail("Method 'Range' failed")
                areas.Add(InSheet(New Rect(If(first(0) = 0, 1, first(0)), If(first(1) = 0, 1, first(1)), If(last(0) = 0, MaxRows, last(0)), If(last(1) = 0, MaxColumns, last(1)))))
            Next
            Return areas
        End Function

        Private Function RowAndColumn(text As String) As Integer()
            Dim match = System.Text.RegularExpressions.Regex.Match(text.Trim(), "^([A-Za-z]{0,3})(\d{0,7})$"), col = 0
            If Not match.Success OrElse text.Trim() = "" Then Throw Fail("Method 'Range' failed")
            For Each ch In match.Groups(1).Value.ToUpper()
                col = col * 26 + AscW(ch) - 64
            Next
            Return {If(match.Groups(2).Value = "", 0, CInt(match.Groups(2).Value)), col}
        End Function

        ' Adds an area to a union, merging it with areas it extends to one rectangle, as Excel does.
        Friend Sub AddArea(areas As List(Of Rect), area As Rect)
            Dim i = 0, pos = areas.Count
            Do While i < areas.Count
                Dim other = areas(i)
                If area.Inside(other) Then Return
                If other.Inside(area) OrElse (area.C1 = other.C1 AndAlso area.C2 = other.C2 AndAlso area.R1 <= other.R2 + 1 AndAlso other.R1 <= area.R2 + 1) OrElse
                   (area.R1 = other.R1 AndAlso area.R2 = other.R2 AndAlso area.C1 <= other.C2 + 1 AndAlso other.C1 <= area.C2 + 1) Then
                    area = area.Box(other) : areas.RemoveAt(i) : pos = Math.Min(pos, i) : i = 0
                Else
                    i += 1
                End If
            Loop
            areas.Insert(Math.Min(pos, areas.Count), area)
        End Sub

        ' A value as Excel stores it when it is typed in: numbers, TRUE/FALSE, error texts and dates
        ' are converted unless the cell's format is text ("@"); "" empties the cell.
        Friend Function TypedValue(value As Object, fmt As String) As Object
            If value Is Nothing OrElse TypeOf value Is DBNull Then Return Nothing
            If TypeOf value Is Boolean OrElse TypeOf value Is Date OrElse TypeOf value Is Double Then Return value
            If TypeOf value IsNot String AndAlso IsNumeric(value) Then Return CDbl(value)
            Dim text = CStr(value), number As Double, upper = text.ToUpper()
            If text = "" Then Return Nothing
            If fmt = "@" Then Return text
            ' A percentage such as "5%" fails this parse and is kept as text, whereas Excel stores
            ' it as the number 0.05.
            If text Like "*#*" AndAlso Double.TryParse(text, Globalization.NumberStyles.Float Or Globalization.NumberStyles.AllowThousands, Globalization.CultureInfo.CurrentCulture, number) Then Return number
            If upper = "TRUE" OrElse upper = "FALSE" Then Return upper = "TRUE"
            If Array.IndexOf(ErrorTexts, upper) >= 0 Then Return ErrorCodes(Array.IndexOf(ErrorTexts, upper))
            If IsDate(text) Then Return CDate(text)
            Return text
        End Function

        ' The text a cell shows.
        Friend Function ShownText(cell As Cell) As String
            If cell Is Nothing OrElse cell.Value Is Nothing Then Return ""
            Dim value = cell.Value, fmt = cell.Fmt
            If TypeOf value Is Boolean Then Return If(CBool(value), "TRUE", "FALSE")
            If TypeOf value Is Integer Then Return ErrorTexts(Array.IndexOf(ErrorCodes, CInt(value)))
            If TypeOf value Is Date Then Return Format(value, If(fmt Like "*[dy]*", If(fmt.Contains("h"), fmt, fmt.Replace("m", "M")), "d-MMM-yy"))
            ' Formats are applied with Visual Basic's Format function, whose codes only partly
            ' match Excel's number format codes.
            If TypeOf value Is Double AndAlso fmt IsNot Nothing AndAlso fmt <> "@" Then Return Format(value, fmt)
            ' A number with no format is shown with all its digits, whereas Excel's General format
            ' rounds it to about eleven characters.
            Return CStr(value)
        End Function

        Private Function AttrText(element As XElement, name As String) As String
            Return element.Attribute(name)?.Value
        End Function

        Private Function AttrNumber(element As XElement, name As String, fallback As Double) As Double
            Return If(AttrText(element, name) Is Nothing, fallback, Double.Parse(AttrText(element, name), Invariant))
        End Function

        Private Sub WriteAttr(element As XElement, name As String, value As Object, fallback As Object)
            If value IsNot Nothing AndAlso Not value.Equals(fallback) Then element.SetAttributeValue(name, If(TypeOf value Is Boolean, If(CBool(value), "1", "0"), value))
        End Sub

        ' The file form; without view state (active sheet, selections) it tells whether a workbook changed.
        Friend Function WriteWorkbook(book As Workbook, view As Boolean) As XElement
            Dim xml As New XElement("workbook")
            If view AndAlso book.CurrentSheet IsNot Nothing Then xml.SetAttributeValue("active", book.CurrentSheet.Name)
            For Each sheet In book.SheetList
                xml.Add(WriteSheet(sheet, view))
            Next
            For Each definedName In book.NameList
                xml.Add(New XElement("name", New XAttribute("name", definedName.Name), New XAttribute("ref", definedName.RefersTo)))
            Next
            For Each component As Microsoft.Vbe.Interop.VBComponent In book.VBProject.VBComponents.ItemList
                xml.Add(New XElement("vba", New XAttribute("name", component.Name), New XAttribute("type", CInt(component.Type)), String.Join(vbLf, component.CodeModule.Lines)))
            Next
            Return xml
        End Function

        Friend Function WriteSheet(sheet As SheetBase, view As Boolean) As XElement
            Dim ws = TryCast(sheet, Worksheet), xml As New XElement(If(ws Is Nothing, "chartsheet", "sheet"), New XAttribute("name", sheet.Name))
            If view AndAlso ws IsNot Nothing Then WriteAttr(xml, "sel", ws.SelectedRange.Address(False, False), "A1")
            WriteAttr(xml, "visible", sheet.Visibility, -1)
            WriteAttr(xml, "tab", sheet.Tab.ColorIndex, -4142)
            If ws IsNot Nothing Then WriteAttr(xml, "password", ws.SheetPassword, Nothing)
            If view Then WriteAttr(xml, "selected", sheet.Selected, False)
            If ws Is Nothing Then Return xml
            For Each cellKey In ws.StoredCells.Keys.OrderBy(Function(n) n)
                Dim stored = ws.StoredCells(cellKey), cellXml As New XElement("c", New XAttribute("r", ColName(CInt(cellKey Mod 20000)) & (cellKey \ 20000)))
                If stored.IsDefault() Then Continue For
                Dim value = stored.Value, kind = If(TypeOf value Is Double, "n", If(TypeOf value Is Boolean, "b", If(TypeOf value Is Date, "d", If(TypeOf value Is Integer, "e", "s"))))
                If value IsNot Nothing Then cellXml.Add(New XAttribute("v", If(kind = "n", CDbl(value).ToString("R", Invariant), If(kind = "d", CDate(value).ToString("s", Invariant), ShownText(stored)))), New XAttribute("t", kind))
                WriteAttr(cellXml, "f", stored.Formula, Nothing) : WriteAttr(cellXml, "fmt", stored.Fmt, Nothing) : WriteAttr(cellXml, "color", stored.Color, -4105) : WriteAttr(cellXml, "bold", stored.Bold, False)
                WriteAttr(cellXml, "italic", stored.Italic, False) : WriteAttr(cellXml, "underline", stored.Underline, -4142) : WriteAttr(cellXml, "fill", stored.Fill, -4142)
                WriteAttr(cellXml, "locked", stored.Locked, True) : WriteAttr(cellXml, "hidden", stored.Hidden, False) : WriteAttr(cellXml, "comment", stored.Comment, Nothing) : WriteAttr(cellXml, "link", stored.Link, Nothing)
                For Each pair In stored.CharFormats.OrderBy(Function(q) q.Key)
                    Dim charXml As New XElement("ch", New XAttribute("i", pair.Key))
                    WriteAttr(charXml, "color", pair.Value.Color, 0) : WriteAttr(charXml, "sup", pair.Value.Superscript, False) : WriteAttr(charXml, "sub", pair.Value.Subscript, False)
                    If charXml.Attributes().Count() > 1 Then cellXml.Add(charXml)
                Next
                xml.Add(cellXml)
            Next
            For Each chartObject In ws.Charts
                xml.Add(New XElement("chart", New XAttribute("name", chartObject.Name), New XAttribute("left", chartObject.Chart.Left), New XAttribute("top", chartObject.Chart.Top),
                                   New XAttribute("width", chartObject.Chart.Width), New XAttribute("height", chartObject.Chart.Height)))
            Next
            ' Only a pivot table's name and range are kept here, not the source data and fields
            ' that Excel saves with it.
            For Each pivot In ws.Pivots
                xml.Add(New XElement("pivot", New XAttribute("name", pivot.Name), New XAttribute("range", AddressText(pivot.Area, False, False))))
            Next
            Return xml
        End Function

        ''' <summary>
        ''' Only this XML form is read, so a workbook file saved by Excel itself cannot be opened
        ''' here.
        ''' </summary>
        Friend Function ReadWorkbook(app As Application, xml As XElement) As Workbook
            Dim book As New Workbook(app)
            For Each element In xml.Elements()
                Select Case element.Name.LocalName
                    Case "sheet", "chartsheet" : book.SheetList.Add(ReadSheet(book, element))
                    Case "name" : book.NameList.Add(New Name With {.Book = book, .Name = AttrText(element, "name"), .RefersTo = AttrText(element, "ref")})
                    Case "vba"
                        Dim component As New Microsoft.Vbe.Interop.VBComponent With {.Name = AttrText(element, "name"), .Type = CInt(AttrNumber(element, "type", 1))}
                        If element.Value <> "" Then component.CodeModule.Lines.AddRange(element.Value.Replace(vbCr, "").Split(CChar(vbLf)))
                        book.VBProject.VBComponents.ItemList.Add(component)
                End Select
            Next
            book.CurrentSheet = If(book.SheetList.FirstOrDefault(Function(s) s.Name = AttrText(xml, "active")), book.SheetList.FirstOrDefault(Function(s) s.Visibility = -1))
            Return book
        End Function

        Friend Function ReadSheet(book As Workbook, xml As XElement) As SheetBase
            Dim ws As Worksheet = Nothing, sheet As SheetBase
            If xml.Name.LocalName = "sheet" Then ws = New Worksheet(book, AttrText(xml, "name")) : sheet = ws Else sheet = New Chart With {.Book = book, .Name = AttrText(xml, "name")}
            sheet.Visibility = CInt(AttrNumber(xml, "visible", -1)) : sheet.Selected = AttrText(xml, "selected") = "1"
            sheet.Tab.ColorIndex = CInt(AttrNumber(xml, "tab", -4142))
            If ws Is Nothing Then Return sheet
            ws.SheetPassword = AttrText(xml, "password")
            For Each cellXml In xml.Elements("c")
                Dim pos = ParseAddress(AttrText(cellXml, "r"))(0), text = AttrText(cellXml, "v")
                Dim cell As New Cell With {.Fmt = AttrText(cellXml, "fmt"), .Formula = AttrText(cellXml, "f"), .Color = CInt(AttrNumber(cellXml, "color", -4105)), .Bold = AttrText(cellXml, "bold") = "1",
                    .Italic = AttrText(cellXml, "italic") = "1", .Underline = CInt(AttrNumber(cellXml, "underline", -4142)), .Fill = CInt(AttrNumber(cellXml, "fill", -4142)),
                    .Locked = AttrText(cellXml, "locked") <> "0", .Hidden = AttrText(cellXml, "hidden") = "1", .Comment = AttrText(cellXml, "comment"), .Link = AttrText(cellXml, "link")}
                Select Case AttrText(cellXml, "t")
                    Case "n" : cell.Value = Double.Parse(text, Invariant)
                    Case "b" : cell.Value = text.ToUpper() = "TRUE"
                    Case "d" : cell.Value = Date.Parse(text, Invariant)
                    Case "e" : cell.Value = ErrorCodes(Array.IndexOf(ErrorTexts, text))
                    Case "s" : cell.Value = text
                    Case Else : cell.Value = TypedValue(text, cell.Fmt)
                End Select
                For Each charXml In cellXml.Elements("ch")
                    cell.CharFormats(CInt(AttrText(charXml, "i"))) = New CharFmt With {.Color = CInt(AttrNumber(charXml, "color", 0)), .Superscript = AttrText(charXml, "sup") = "1", .Subscript = AttrText(charXml, "sub") = "1"}
                Next
                ws.StoredCells(Key(pos.R1, pos.C1)) = cell
            Next
            For Each chartXml In xml.Elements("chart")
                Dim chartObject As ChartObject = ws.ChartObjects().Add(AttrNumber(chartXml, "left", 0), AttrNumber(chartXml, "top", 0), AttrNumber(chartXml, "width", 360), AttrNumber(chartXml, "height", 216))
                chartObject.Name = AttrText(chartXml, "name")
            Next
            For Each pivotXml In xml.Elements("pivot")
                ws.Pivots.Add(New PivotTable With {.Sheet = ws, .Name = AttrText(pivotXml, "name"), .Area = ParseAddress(AttrText(pivotXml, "range"))(0)})
            Next
            If AttrText(xml, "sel") IsNot Nothing Then ws.Range(AttrText(xml, "sel")).Select()
            Return sheet
        End Function
    End Module

End Namespace
