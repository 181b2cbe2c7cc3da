' Stand-in for Microsoft Excel's object model (interop), which can't be had here: ranges and cells
' of the in-memory workbook (values, formats, per-character fonts, addresses, copy and paste).
Namespace Microsoft.Office.Interop.Excel

    Friend Structure Rect
        Public R1, C1, R2, C2 As Integer

        Public Sub New(r1 As Integer, c1 As Integer, r2 As Integer, c2 As Integer)
            Me.R1 = Math.Min(r1, r2) : Me.R2 = Math.Max(r1, r2) : Me.C1 = Math.Min(c1, c2) : Me.C2 = Math.Max(c1, c2)
        End Sub

        Public Function Rows() As Integer
            Return R2 - R1 + 1
        End Function

        Public Function Cols() As Integer
            Return C2 - C1 + 1
        End Function

        Public Function FullRows() As Boolean
            Return C1 = 1 AndAlso C2 = MaxColumns
        End Function

        Public Function FullCols() As Boolean
            Return R1 = 1 AndAlso R2 = MaxRows
        End Function

        Public Function Has(k As Long) As Boolean
            Dim r = k \ 20000, c = k Mod 20000
            Return r >= R1 AndAlso r <= R2 AndAlso c >= C1 AndAlso c <= C2
        End Function

        Public Function Inside(other As Rect) As Boolean
            Return R1 >= other.R1 AndAlso R2 <= other.R2 AndAlso C1 >= other.C1 AndAlso C2 <= other.C2
        End Function

        Public Function Box(other As Rect) As Rect
            Return New Rect(Math.Min(R1, other.R1), Math.Min(C1, other.C1), Math.Max(R2, other.R2), Math.Max(C2, other.C2))
        End Function
    End Structure

    ' A stored cell: value (Double, String, Boolean, Date or an Int32 error code), formula and formats.
    Friend Class Cell
        Public Value As Object, Formula As String, Fmt As String, Comment As String, Link As String, Bold As Boolean, Italic As Boolean, Hidden As Boolean
        Public Locked As Boolean = True, Color As Integer = -4105, Underline As Integer = -4142, Fill As Integer = -4142
        Public CharFormats As New Dictionary(Of Integer, CharFmt)

        Public Function Clone() As Cell
            Dim copy = DirectCast(MemberwiseClone(), Cell)
            copy.CharFormats = CharFormats.ToDictionary(Function(p) p.Key, Function(p) p.Value.Copy())
            Return copy
        End Function

        Public Function IsDefault() As Boolean
            Return Value Is Nothing AndAlso Formula Is Nothing AndAlso Fmt Is Nothing AndAlso Comment Is Nothing AndAlso Link Is Nothing AndAlso Not Bold AndAlso
                Not Italic AndAlso Not Hidden AndAlso Locked AndAlso Color = -4105 AndAlso Underline = -4142 AndAlso Fill = -4142 AndAlso CharFormats.Count = 0
        End Function
    End Class

    ' One character's font; Color 0 means the cell's colour.
    Friend Class CharFmt
        Public Color As Integer, Superscript As Boolean, Subscript As Boolean

        Public Function Copy() As CharFmt
            Return DirectCast(MemberwiseClone(), CharFmt)
        End Function
    End Class

    ' The clipboard: cells (keyed by offset from the top left), a chart, or a picture's size.
    Friend Class Clip
        Public Cells As Dictionary(Of Long, Cell), RowCount As Integer, ColumnCount As Integer, Chart As Chart, PictureWidth As Double, PictureHeight As Double
    End Class

    ' One or more rectangular areas of a sheet. Kind: 0 cells, 1 rows, 2 columns (what Item and For Each count).
    Public Class Range
        Implements IEnumerable
        Friend Sheet As Worksheet, Rects As List(Of Rect), Kind As Integer

        Friend Sub New(sheet As Worksheet, rects As List(Of Rect), Optional kind As Integer = 0)
            Me.Sheet = sheet : Me.Rects = rects : Me.Kind = kind
        End Sub

        Friend Sub New(sheet As Worksheet, area As Rect, Optional kind As Integer = 0)
            Me.New(sheet, New List(Of Rect) From {area}, kind)
        End Sub

        Friend Function FirstCell(Optional make As Boolean = False) As Cell
            Return Sheet.GetCell(Rects(0).R1, Rects(0).C1, make)
        End Function

        Friend Sub Apply(change As Action(Of Cell))
            For Each area In Rects
                For r = area.R1 To area.R2
                    For c = area.C1 To area.C2
                        change(Sheet.GetCell(r, c, True))
                    Next
                Next
            Next
        End Sub

        Private Function MapRects(map As Func(Of Rect, Rect), Optional kind As Integer = 0) As Range
            Dim mapped As New List(Of Rect)
            For Each area In Rects
                AddArea(mapped, InSheet(map(area)))
            Next
            Return New Range(Sheet, mapped, kind)
        End Function

        Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Range
            Get
                Dim area = Rects(0), i = CInt(RowIndex) - 1
                If Kind = 1 Then Return New Range(Sheet, InSheet(New Rect(area.R1 + i, area.C1, area.R1 + i, area.C2)), 1)
                If Kind = 2 Then Return New Range(Sheet, InSheet(New Rect(area.R1, area.C1 + i, area.R2, area.C1 + i)), 2)
                If ColumnIndex Is Nothing Then Return Sheet.CellAt(area.R1 + i \ area.Cols(), area.C1 + i Mod area.Cols())
                Return Sheet.CellAt(area.R1 + i, area.C1 + CInt(ColumnIndex) - 1)
            End Get
        End Property

        ' One cell: its value (Nothing when empty); several: a 1-based 2-D array of the first area.
        Public Property Value As Object
            Get
                Dim area = Rects(0)
                If area.Rows() = 1 AndAlso area.Cols() = 1 Then Return FirstCell()?.Value
                Dim values = Array.CreateInstance(GetType(Object), {area.Rows(), area.Cols()}, {1, 1})
                For Each k In Sheet.Keys(area)
                    values.SetValue(Sheet.StoredCells(k).Value, CInt(k \ 20000) - area.R1 + 1, CInt(k Mod 20000) - area.C1 + 1)
                Next
                Return values
            End Get
            Set(v As Object)
                Dim values = TryCast(v, Array)
                For Each area In Rects
                    For r = area.R1 To area.R2
                        For c = area.C1 To area.C2
                            Dim cellValue = v, i = r - area.R1, j = c - area.C1
                            ' A source array shorter than the range fills the leftover cells with
                            ' the text "#N/A" here, whereas Excel writes the #N/A error value into
                            ' them.
                            If values IsNot Nothing AndAlso values.Rank = 1 Then cellValue = If(j < values.Length, values.GetValue(values.GetLowerBound(0) + j), "#N/A")
                            If values IsNot Nothing AndAlso values.Rank = 2 Then cellValue = If(i < values.GetLength(0) AndAlso j < values.GetLength(1), values.GetValue(values.GetLowerBound(0) + i, values.GetLowerBound(1) + j), "#N/A")
                            Sheet.SetValue(r, c, cellValue)
                        Next
                    Next
                Next
            End Set
        End Property

        Public Property Formula As Object
            Get
                Return If(FirstCell()?.Formula, ShownText(New Cell With {.Value = FirstCell()?.Value}))
            End Get
            Set(v As Object)
                ' Unlike Excel, a formula is only stored and never evaluated, so the cell's Value
                ' keeps what it held before, and Text, Find and SpecialCells still see that old
                ' value.
                If CStr(v).StartsWith("=") Then Apply(Sub(c) c.Formula = CStr(v)) Else Value = v
            End Set
        End Property

        ' True when every cell has a formula, False when none has, else DBNull.
        Public ReadOnly Property HasFormula As Object
            Get
                Dim withFormula = Rects.Sum(Function(a) Sheet.Keys(a).LongCount(Function(k) Sheet.StoredCells(k).Formula IsNot Nothing))
                Return If(withFormula = 0, False, If(withFormula = Count, True, CObj(DBNull.Value)))
            End Get
        End Property

        Public ReadOnly Property Text As String
            Get
                Return ShownText(FirstCell())
            End Get
        End Property

        Public ReadOnly Property Address(Optional RowAbsolute As Object = True, Optional ColumnAbsolute As Object = True) As String
            Get
                Return String.Join(",", Rects.Select(Function(a) AddressText(a, CBool(RowAbsolute), CBool(ColumnAbsolute))))
            End Get
        End Property

        Public ReadOnly Property Areas As Areas
            Get
                Return New Areas With {.ItemList = Rects.Select(Function(a) New Range(Sheet, a)).ToList()}
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return Rects(0).R1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return Rects(0).C1
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Sheet, Rects, 1)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Sheet, Rects, 2)
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Sheet, Rects)
            End Get
        End Property

        Public ReadOnly Property Count As Long
            Get
                If Kind = 1 Then Return Rects(0).Rows()
                If Kind = 2 Then Return Rects(0).Cols()
                Return Rects.Sum(Function(a) CLng(a.Rows()) * a.Cols())
            End Get
        End Property

        Public Iterator Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            For Each area In Rects
                For r = area.R1 To If(Kind = 2, area.R1, area.R2)
                    For c = area.C1 To If(Kind = 1, area.C1, area.C2)
                        If Kind = 0 Then Yield Sheet.CellAt(r, c)
                        If Kind = 1 Then Yield New Range(Sheet, New Rect(r, area.C1, r, area.C2), 1)
                        If Kind = 2 Then Yield New Range(Sheet, New Rect(area.R1, c, area.R2, c), 2)
                    Next
                Next
            Next
        End Function

        ' An address taken relative to this range's top left.
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Return Sheet.Range(Cell1, Cell2).Offset(Rects(0).R1 - 1, Rects(0).C1 - 1)
            End Get
        End Property

        Public Function Offset(Optional RowOffset As Object = 0, Optional ColumnOffset As Object = 0) As Range
            Return MapRects(Function(a) New Rect(a.R1 + CInt(RowOffset), a.C1 + CInt(ColumnOffset), a.R2 + CInt(RowOffset), a.C2 + CInt(ColumnOffset)))
        End Function

        Public Function Resize(Optional RowSize As Object = Nothing, Optional ColumnSize As Object = Nothing) As Range
            Dim area = Rects(0)
            Return New Range(Sheet, InSheet(New Rect(area.R1, area.C1, area.R1 + If(RowSize Is Nothing, area.Rows(), CInt(RowSize)) - 1, area.C1 + If(ColumnSize Is Nothing, area.Cols(), CInt(ColumnSize)) - 1)))
        End Function

        ' Ctrl+arrow: inside a block to its last cell, else to the next non-empty cell, else to the sheet's edge.
        Public ReadOnly Property [End](Direction As XlDirection) As Range
            Get
                Dim r = Rects(0).R1, c = Rects(0).C1, vert = Direction = XlDirection.xlUp OrElse Direction = XlDirection.xlDown
                Dim delta = If(Direction = XlDirection.xlDown OrElse Direction = XlDirection.xlToRight, 1, -1), pos = If(vert, r, c)
                Dim filled As New HashSet(Of Integer)
                For Each pair In Sheet.StoredCells
                    Dim row = CInt(pair.Key \ 20000), col = CInt(pair.Key Mod 20000)
                    If (pair.Value.Value IsNot Nothing OrElse pair.Value.Formula IsNot Nothing) AndAlso If(vert, col = c, row = r) Then filled.Add(If(vert, row, col))
                Next
                If filled.Contains(pos) AndAlso filled.Contains(pos + delta) Then
                    Do While filled.Contains(pos + delta)
                        pos += delta
                    Loop
                Else
                    Dim ahead = filled.Where(Function(x) (x - pos) * delta > 0).ToList()
                    pos = If(ahead.Count = 0, If(delta < 0, 1, If(vert, MaxRows, MaxColumns)), If(delta > 0, ahead.Min(), ahead.Max()))
                End If
                Return If(vert, Sheet.CellAt(pos, c), Sheet.CellAt(r, pos))
            End Get
        End Property

        Public ReadOnly Property EntireRow As Range
            Get
                Return MapRects(Function(a) New Rect(a.R1, 1, a.R2, MaxColumns), 1)
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return MapRects(Function(a) New Rect(1, a.C1, MaxRows, a.C2), 2)
            End Get
        End Property

        Public Sub [Select]()
            Sheet.SelectedRange = New Range(Sheet, Rects)
            Sheet.CurrentCell = Sheet.CellAt(Rects(0).R1, Rects(0).C1)
            Sheet.SelectedObject = Nothing
        End Sub

        Public Sub Insert(Optional Shift As Object = Nothing, Optional CopyOrigin As Object = Nothing)
            For Each area In Rects.OrderByDescending(Function(x) Key(x.R1, x.C1))
                Sheet.Shift(area, area.FullRows() OrElse Not area.FullCols() AndAlso Not ArgIs(Shift, XlInsertShiftDirection.xlShiftToRight), True)
            Next
        End Sub

        Public Sub Delete(Optional Shift As Object = Nothing)
            For Each area In Rects.OrderByDescending(Function(x) Key(x.R1, x.C1))
                Sheet.Shift(area, area.FullRows() OrElse Not area.FullCols() AndAlso Not ArgIs(Shift, XlDeleteShiftDirection.xlShiftToLeft), False)
            Next
        End Sub

        ' Clearing a pivot table's whole range removes the pivot table.
        Public Sub ClearContents()
            For Each area In Rects
                For Each k In Sheet.Keys(area)
                    Sheet.StoredCells(k).Value = Nothing : Sheet.StoredCells(k).Formula = Nothing : Sheet.StoredCells(k).CharFormats.Clear()
                Next
                Dim cleared = area
                Sheet.Pivots.RemoveAll(Function(p) p.Area.Inside(cleared))
            Next
        End Sub

        ' Copies the first area to Destination's top left, or to the clipboard (Application.CopiedText too).
        Public Sub Copy(Optional Destination As Object = Nothing)
            ' Picture size is a fixed 48 by 15 points per column and row in this stub, where Excel
            ' measures the actual column widths and row heights.
            Dim area = Rects(0), clip As New Clip With {.Cells = New Dictionary(Of Long, Cell), .RowCount = area.Rows(), .ColumnCount = area.Cols(), .PictureWidth = 48 * area.Cols(), .PictureHeight = 15 * area.Rows()}
            For Each k In Sheet.Keys(area)
                clip.Cells(Key(CInt(k \ 20000) - area.R1, CInt(k Mod 20000) - area.C1)) = Sheet.StoredCells(k).Clone()
            Next
            Dim dest = TryCast(Destination, Range)
            If dest IsNot Nothing Then dest.Sheet.PasteCells(dest.Rects(0).R1, dest.Rects(0).C1, clip, False) : Return
            Sheet.Book.App.Clipboard = clip
            Dim used = Sheet.Used()
            Excel.Application.CopiedText = String.Join(vbCrLf, From r In Enumerable.Range(area.R1, Math.Max(0, Math.Min(area.R2, used.R2) - area.R1 + 1))
                Select String.Join(vbTab, From c In Enumerable.Range(area.C1, Math.Max(0, Math.Min(area.C2, used.C2) - area.C1 + 1)) Select ShownText(Sheet.GetCell(r, c, False))))
        End Sub

        Public Sub PasteSpecial(Optional Paste As Object = Nothing, Optional Operation As Object = Nothing)
            Dim clip = Sheet.Book.App.Clipboard
            If clip?.Cells Is Nothing Then Throw Fail("PasteSpecial method of Range class failed")
            ' Operation is ignored, and every Paste type other than xlPasteValues is treated
            ' alike. Excel distinguishes formats, formulas and the like, and uses Operation to
            ' add, subtract, multiply or divide into the destination.
            Sheet.PasteCells(Rects(0).R1, Rects(0).C1, clip, ArgIs(Paste, XlPasteType.xlPasteValues))
        End Sub

        Public Sub CopyPicture(Optional Appearance As Object = Nothing, Optional Format As Object = Nothing)
            ' Appearance and Format are ignored, and the size uses the same fixed 48 by 15 points
            ' per column and row as Copy.
            Sheet.Book.App.Clipboard = New Clip With {.PictureWidth = 48 * Rects(0).Cols(), .PictureHeight = 15 * Rects(0).Rows()}
        End Sub

        ' The first cell whose shown value, or value as text, matches What.
        Public Function Find(What As Object, Optional LookIn As Object = Nothing, Optional LookAt As Object = Nothing, Optional SearchDirection As Object = Nothing, Optional MatchCase As Object = Nothing) As Range
            ' LookIn and SearchDirection are ignored, and the search starts at the area's first
            ' stored cell. Excel starts after the top-left cell, so there the top-left cell is
            ' found last. LookAt falls back to part matching here, not to Excel's remembered
            ' setting.
            Dim wanted = CStr(What), comparison = If(MatchCase IsNot Nothing AndAlso CBool(MatchCase), StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            For Each area In Rects
                For Each k In Sheet.Keys(area)
                    Dim stored = Sheet.StoredCells(k)
                    If stored.Value Is Nothing Then Continue For
                    For Each shown In {ShownText(stored), CStr(stored.Value)}
                        If If(ArgIs(LookAt, XlLookAt.xlWhole), String.Equals(shown, wanted, comparison), shown.IndexOf(wanted, comparison) >= 0) Then Return Sheet.CellAt(k)
                    Next
                Next
            Next
            Return Nothing
        End Function

        ' Formula cells whose value is of the kinds asked (1 numbers, 2 text, 4 logical, 16 errors).
        Public Function SpecialCells(Type As XlCellType, Optional Value As Object = Nothing) As Range
            ' Type is never read, so every call acts as xlCellTypeFormulas would in Excel. Asking
            ' for constants, blanks or visible cells still returns formula cells.
            Dim found As New List(Of Rect), want = If(Value Is Nothing, 23, CInt(Value))
            For Each area In Rects
                For Each k In Sheet.Keys(area)
                    Dim cellValue = Sheet.StoredCells(k).Value, valueKind = If(TypeOf cellValue Is Integer, 16, If(TypeOf cellValue Is Boolean, 4, If(TypeOf cellValue Is Double OrElse TypeOf cellValue Is Date, 1, 2)))
                    If Sheet.StoredCells(k).Formula IsNot Nothing AndAlso (want And valueKind) <> 0 Then AddArea(found, Sheet.CellAt(k).Rects(0))
                Next
            Next
            If found.Count = 0 Then Throw Fail("No cells were found.")
            Return New Range(Sheet, found)
        End Function

        Public ReadOnly Property Hyperlinks As Hyperlinks
            Get
                Dim links As New Hyperlinks
                For Each area In Rects
                    links.ItemList.AddRange(From k In Sheet.Keys(area) Where Sheet.StoredCells(k).Link IsNot Nothing Select New Hyperlink With {.Range = Sheet.CellAt(k)})
                Next
                Return links
            End Get
        End Property

        Public ReadOnly Property Parent As Worksheet
            Get
                Return Sheet
            End Get
        End Property

        Public ReadOnly Property Worksheet As Worksheet
            Get
                Return Sheet
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Sheet.Book.App
            End Get
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font With {.Target = Me}
            End Get
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior With {.Target = Me}
            End Get
        End Property

        Public Property Locked As Object
            Get
                Return If(FirstCell()?.Locked, True)
            End Get
            Set(v As Object)
                Apply(Sub(c) c.Locked = CBool(v))
            End Set
        End Property

        Public Property FormulaHidden As Object
            Get
                Return If(FirstCell()?.Hidden, False)
            End Get
            Set(v As Object)
                Apply(Sub(c) c.Hidden = CBool(v))
            End Set
        End Property

        Public Property NumberFormat As Object
            Get
                Return If(FirstCell()?.Fmt, "General")
            End Get
            Set(v As Object)
                Dim fmt = If(CStr(v) = "General", Nothing, CStr(v))
                Apply(Sub(c) c.Fmt = fmt)
            End Set
        End Property

        Public Function Characters(Optional Start As Object = Nothing, Optional Length As Object = Nothing) As Characters
            Dim first = If(Start Is Nothing, 1, CInt(Start))
            Return New Characters With {.Target = Me, .Start = first, .Length = If(Length Is Nothing, Len(Text) - first + 1, CInt(Length))}
        End Function

        ' Column widths are not kept.
        Public Sub AutoFit()
        End Sub
    End Class

    Public Class Areas
        Inherits Coll(Of Range)
    End Class

    ' The font of a range's cells or, when Start > 0, of characters Start to Start + Length - 1 of its first cell.
    Public Class Font
        Friend Target As Range, Start As Integer, Length As Integer

        Private Function FirstCharFormat() As CharFmt
            Dim format As CharFmt = Nothing
            Target.FirstCell()?.CharFormats.TryGetValue(Math.Max(Start, 1), format)
            Return format
        End Function

        Private Sub EachChar(change As Action(Of CharFmt))
            Dim cell = Target.FirstCell(True), last = Len(Target.Text)
            If Start > 0 Then last = Math.Min(last, Start + Length - 1)
            For i = Math.Max(Start, 1) To last
                If Not cell.CharFormats.ContainsKey(i) Then cell.CharFormats(i) = New CharFmt
                change(cell.CharFormats(i))
            Next
        End Sub

        Public Property ColorIndex As Integer
            Get
                If Start > 0 AndAlso If(FirstCharFormat()?.Color, 0) <> 0 Then Return FirstCharFormat().Color
                ' For cells of mixed colours this returns the first cell's colour, where Excel
                ' returns Null.
                Return If(Target.FirstCell()?.Color, XlColorIndex.xlColorIndexAutomatic)
            End Get
            Set(v As Integer)
                If Start > 0 Then EachChar(Sub(x) x.Color = v) : Return
                Target.Apply(Sub(c) c.Color = v)
                Target.Apply(Sub(c) c.CharFormats.Values.ToList().ForEach(Sub(x) x.Color = 0))
            End Set
        End Property

        Public Property Bold As Boolean
            Get
                Return If(Target.FirstCell()?.Bold, False)
            End Get
            Set(v As Boolean)
                ' Bold, Italic and Underline always set whole cells of Target and ignore Start and
                ' Length. Characters(...).Font.Bold therefore changes every character, where Excel
                ' formats only the chosen ones.
                Target.Apply(Sub(c) c.Bold = v)
            End Set
        End Property

        Public Property Italic As Boolean
            Get
                Return If(Target.FirstCell()?.Italic, False)
            End Get
            Set(v As Boolean)
                Target.Apply(Sub(c) c.Italic = v)
            End Set
        End Property

        Public Property Underline As Integer
            Get
                Return If(Target.FirstCell()?.Underline, XlUnderlineStyle.xlUnderlineStyleNone)
            End Get
            Set(v As Integer)
                Target.Apply(Sub(c) c.Underline = v)
            End Set
        End Property

        Public Property Superscript As Boolean
            Get
                Return If(FirstCharFormat()?.Superscript, False)
            End Get
            Set(v As Boolean)
                ' With Start 0, EachChar formats only the first cell's characters, whereas Excel's
                ' Range.Font.Superscript and Subscript cover every cell of the range.
                EachChar(Sub(x) x.Superscript = v)
                If v Then EachChar(Sub(x) x.Subscript = False)
            End Set
        End Property

        Public Property Subscript As Boolean
            Get
                Return If(FirstCharFormat()?.Subscript, False)
            End Get
            Set(v As Boolean)
                EachChar(Sub(x) x.Subscript = v)
                If v Then EachChar(Sub(x) x.Superscript = False)
            End Set
        End Property
    End Class

    Public Class Interior
        Friend Target As Range

        Public Property ColorIndex As Integer
            Get
                Return If(Target.FirstCell()?.Fill, XlColorIndex.xlColorIndexNone)
            End Get
            Set(v As Integer)
                Target.Apply(Sub(c) c.Fill = v)
            End Set
        End Property
    End Class

    ' Characters Start to Start + Length - 1 of a range's first cell; setting Text rewrites them, leaving a string.
    Public Class Characters
        Friend Target As Range, Start As Integer, Length As Integer

        Public Property Text As String
            Get
                Return Mid(Target.Text, Start, Math.Max(0, Length))
            End Get
            Set(v As String)
                Dim old = Target.Text, cell = Target.FirstCell(True), updated = Strings.Left(old, Start - 1) & v & Mid(old, Start + Length)
                cell.Value = If(updated = "", Nothing, updated) : cell.Formula = Nothing
            End Set
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font With {.Target = Target, .Start = Start, .Length = Length}
            End Get
        End Property
    End Class

    Public Class Hyperlink
        Public Property Range As Range
    End Class

    Public Class Hyperlinks
        Inherits Coll(Of Hyperlink)

        Public Sub Delete()
            For Each link In ItemList
                link.Range.FirstCell().Link = Nothing
            Next
            ItemList.Clear()
        End Sub
    End Class

    Public Class Comment
        Public Property Parent As Range
    End Class

    Public Class Comments
        Inherits Coll(Of Comment)
    End Class

End Namespace
