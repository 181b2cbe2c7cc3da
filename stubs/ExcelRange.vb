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
            Return C1 = 1 AndAlso C2 = MC
        End Function

        Public Function FullCols() As Boolean
            Return R1 = 1 AndAlso R2 = MR
        End Function

        Public Function Has(k As Long) As Boolean
            Dim r = k \ 20000, c = k Mod 20000
            Return r >= R1 AndAlso r <= R2 AndAlso c >= C1 AndAlso c <= C2
        End Function

        Public Function Inside(b As Rect) As Boolean
            Return R1 >= b.R1 AndAlso R2 <= b.R2 AndAlso C1 >= b.C1 AndAlso C2 <= b.C2
        End Function

        Public Function Box(b As Rect) As Rect
            Return New Rect(Math.Min(R1, b.R1), Math.Min(C1, b.C1), Math.Max(R2, b.R2), Math.Max(C2, b.C2))
        End Function
    End Structure

    ' A stored cell: value (Double, String, Boolean, Date or an Int32 error code), formula and formats.
    Friend Class Cell
        Public V As Object, F As String, Fmt As String, Comment As String, Link As String, Bold As Boolean, Italic As Boolean, Hidden As Boolean
        Public Locked As Boolean = True, Color As Integer = -4105, Underline As Integer = -4142, Fill As Integer = -4142
        Public Ch As New Dictionary(Of Integer, CharFmt)

        Public Function Clone() As Cell
            Dim c = DirectCast(MemberwiseClone(), Cell)
            c.Ch = Ch.ToDictionary(Function(p) p.Key, Function(p) p.Value.Copy())
            Return c
        End Function

        Public Function IsDefault() As Boolean
            Return V Is Nothing AndAlso F Is Nothing AndAlso Fmt Is Nothing AndAlso Comment Is Nothing AndAlso Link Is Nothing AndAlso Not Bold AndAlso
                Not Italic AndAlso Not Hidden AndAlso Locked AndAlso Color = -4105 AndAlso Underline = -4142 AndAlso Fill = -4142 AndAlso Ch.Count = 0
        End Function
    End Class

    ' One character's font; Color 0 means the cell's colour.
    Friend Class CharFmt
        Public Color As Integer, Sup As Boolean, Subs As Boolean

        Public Function Copy() As CharFmt
            Return DirectCast(MemberwiseClone(), CharFmt)
        End Function
    End Class

    ' The clipboard: cells (keyed by offset from the top left), a chart, or a picture's size.
    Friend Class Clip
        Public Cells As Dictionary(Of Long, Cell), H As Integer, W As Integer, Chart As Chart, PW As Double, PH As Double
    End Class

    ' One or more rectangular areas of a sheet. K: 0 cells, 1 rows, 2 columns (what Item and For Each count).
    Public Class Range
        Implements IEnumerable
        Friend Ws As Worksheet, Ar As List(Of Rect), K As Integer

        Friend Sub New(ws As Worksheet, ar As List(Of Rect), Optional k As Integer = 0)
            Me.Ws = ws : Me.Ar = ar : Me.K = k
        End Sub

        Friend Sub New(ws As Worksheet, a As Rect, Optional k As Integer = 0)
            Me.New(ws, New List(Of Rect) From {a}, k)
        End Sub

        Friend Function C0(Optional make As Boolean = False) As Cell
            Return Ws.GetC(Ar(0).R1, Ar(0).C1, make)
        End Function

        Friend Sub Apply(f As Action(Of Cell))
            For Each a In Ar
                For r = a.R1 To a.R2
                    For c = a.C1 To a.C2
                        f(Ws.GetC(r, c, True))
                    Next
                Next
            Next
        End Sub

        Private Function Areas1(f As Func(Of Rect, Rect), Optional k As Integer = 0) As Range
            Dim l As New List(Of Rect)
            For Each a In Ar
                AddArea(l, Ok(f(a)))
            Next
            Return New Range(Ws, l, k)
        End Function

        Default Public ReadOnly Property Item(RowIndex As Object, Optional ColumnIndex As Object = Nothing) As Range
            Get
                Dim a = Ar(0), i = CInt(RowIndex) - 1
                If K = 1 Then Return New Range(Ws, Ok(New Rect(a.R1 + i, a.C1, a.R1 + i, a.C2)), 1)
                If K = 2 Then Return New Range(Ws, Ok(New Rect(a.R1, a.C1 + i, a.R2, a.C1 + i)), 2)
                If ColumnIndex Is Nothing Then Return Ws.Rng(a.R1 + i \ a.Cols(), a.C1 + i Mod a.Cols())
                Return Ws.Rng(a.R1 + i, a.C1 + CInt(ColumnIndex) - 1)
            End Get
        End Property

        ' One cell: its value (Nothing when empty); several: a 1-based 2-D array of the first area.
        Public Property Value As Object
            Get
                Dim a = Ar(0)
                If a.Rows() = 1 AndAlso a.Cols() = 1 Then Return C0()?.V
                Dim v = Array.CreateInstance(GetType(Object), {a.Rows(), a.Cols()}, {1, 1})
                For Each k In Ws.Keys(a)
                    v.SetValue(Ws.D(k).V, CInt(k \ 20000) - a.R1 + 1, CInt(k Mod 20000) - a.C1 + 1)
                Next
                Return v
            End Get
            Set(v As Object)
                Dim y = TryCast(v, Array)
                For Each a In Ar
                    For r = a.R1 To a.R2
                        For c = a.C1 To a.C2
                            Dim x = v, i = r - a.R1, j = c - a.C1
                            If y IsNot Nothing AndAlso y.Rank = 1 Then x = If(j < y.Length, y.GetValue(y.GetLowerBound(0) + j), "#N/A")
                            If y IsNot Nothing AndAlso y.Rank = 2 Then x = If(i < y.GetLength(0) AndAlso j < y.GetLength(1), y.GetValue(y.GetLowerBound(0) + i, y.GetLowerBound(1) + j), "#N/A")
                            Ws.SetV(r, c, x)
                        Next
                    Next
                Next
            End Set
        End Property

        Public Property Formula As Object
            Get
                Return If(C0()?.F, Show(New Cell With {.V = C0()?.V}))
            End Get
            Set(v As Object)
                If CStr(v).StartsWith("=") Then Apply(Sub(c) c.F = CStr(v)) Else Value = v
            End Set
        End Property

        ' True when every cell has a formula, False when none has, else DBNull.
        Public ReadOnly Property HasFormula As Object
            Get
                Dim n = Ar.Sum(Function(a) Ws.Keys(a).LongCount(Function(k) Ws.D(k).F IsNot Nothing))
                Return If(n = 0, False, If(n = Count, True, CObj(DBNull.Value)))
            End Get
        End Property

        Public ReadOnly Property Text As String
            Get
                Return Show(C0())
            End Get
        End Property

        Public ReadOnly Property Address(Optional RowAbsolute As Object = True, Optional ColumnAbsolute As Object = True) As String
            Get
                Return String.Join(",", Ar.Select(Function(a) Addr(a, CBool(RowAbsolute), CBool(ColumnAbsolute))))
            End Get
        End Property

        Public ReadOnly Property Areas As Areas
            Get
                Return New Areas With {.L = Ar.Select(Function(a) New Range(Ws, a)).ToList()}
            End Get
        End Property

        Public ReadOnly Property Row As Integer
            Get
                Return Ar(0).R1
            End Get
        End Property

        Public ReadOnly Property Column As Integer
            Get
                Return Ar(0).C1
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Ws, Ar, 1)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Ws, Ar, 2)
            End Get
        End Property

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Ws, Ar)
            End Get
        End Property

        Public ReadOnly Property Count As Long
            Get
                If K = 1 Then Return Ar(0).Rows()
                If K = 2 Then Return Ar(0).Cols()
                Return Ar.Sum(Function(a) CLng(a.Rows()) * a.Cols())
            End Get
        End Property

        Public Iterator Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            For Each a In Ar
                For r = a.R1 To If(K = 2, a.R1, a.R2)
                    For c = a.C1 To If(K = 1, a.C1, a.C2)
                        If K = 0 Then Yield Ws.Rng(r, c)
                        If K = 1 Then Yield New Range(Ws, New Rect(r, a.C1, r, a.C2), 1)
                        If K = 2 Then Yield New Range(Ws, New Rect(a.R1, c, a.R2, c), 2)
                    Next
                Next
            Next
        End Function

        ' An address taken relative to this range's top left.
        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Return Ws.Range(Cell1, Cell2).Offset(Ar(0).R1 - 1, Ar(0).C1 - 1)
            End Get
        End Property

        Public Function Offset(Optional RowOffset As Object = 0, Optional ColumnOffset As Object = 0) As Range
            Return Areas1(Function(a) New Rect(a.R1 + CInt(RowOffset), a.C1 + CInt(ColumnOffset), a.R2 + CInt(RowOffset), a.C2 + CInt(ColumnOffset)))
        End Function

        Public Function Resize(Optional RowSize As Object = Nothing, Optional ColumnSize As Object = Nothing) As Range
            Dim a = Ar(0)
            Return New Range(Ws, Ok(New Rect(a.R1, a.C1, a.R1 + If(RowSize Is Nothing, a.Rows(), CInt(RowSize)) - 1, a.C1 + If(ColumnSize Is Nothing, a.Cols(), CInt(ColumnSize)) - 1)))
        End Function

        ' Ctrl+arrow: inside a block to its last cell, else to the next non-empty cell, else to the sheet's edge.
        Public ReadOnly Property [End](Direction As XlDirection) As Range
            Get
                Dim r = Ar(0).R1, c = Ar(0).C1, vert = Direction = XlDirection.xlUp OrElse Direction = XlDirection.xlDown
                Dim st = If(Direction = XlDirection.xlDown OrElse Direction = XlDirection.xlToRight, 1, -1), p = If(vert, r, c)
                Dim hs As New HashSet(Of Integer)
                For Each kv In Ws.D
                    Dim kr = CInt(kv.Key \ 20000), kc = CInt(kv.Key Mod 20000)
                    If (kv.Value.V IsNot Nothing OrElse kv.Value.F IsNot Nothing) AndAlso If(vert, kc = c, kr = r) Then hs.Add(If(vert, kr, kc))
                Next
                If hs.Contains(p) AndAlso hs.Contains(p + st) Then
                    Do While hs.Contains(p + st)
                        p += st
                    Loop
                Else
                    Dim nx = hs.Where(Function(x) (x - p) * st > 0).ToList()
                    p = If(nx.Count = 0, If(st < 0, 1, If(vert, MR, MC)), If(st > 0, nx.Min(), nx.Max()))
                End If
                Return If(vert, Ws.Rng(p, c), Ws.Rng(r, p))
            End Get
        End Property

        Public ReadOnly Property EntireRow As Range
            Get
                Return Areas1(Function(a) New Rect(a.R1, 1, a.R2, MC), 1)
            End Get
        End Property

        Public ReadOnly Property EntireColumn As Range
            Get
                Return Areas1(Function(a) New Rect(1, a.C1, MR, a.C2), 2)
            End Get
        End Property

        Public Sub [Select]()
            Ws.Sel = New Range(Ws, Ar)
            Ws.Act = Ws.Rng(Ar(0).R1, Ar(0).C1)
            Ws.Obj = Nothing
        End Sub

        Public Sub Insert(Optional Shift As Object = Nothing, Optional CopyOrigin As Object = Nothing)
            For Each a In Ar.OrderByDescending(Function(x) Key(x.R1, x.C1))
                Ws.Shift(a, a.FullRows() OrElse Not a.FullCols() AndAlso Not Eq(Shift, XlInsertShiftDirection.xlShiftToRight), True)
            Next
        End Sub

        Public Sub Delete(Optional Shift As Object = Nothing)
            For Each a In Ar.OrderByDescending(Function(x) Key(x.R1, x.C1))
                Ws.Shift(a, a.FullRows() OrElse Not a.FullCols() AndAlso Not Eq(Shift, XlDeleteShiftDirection.xlShiftToLeft), False)
            Next
        End Sub

        ' Clearing a pivot table's whole range removes the pivot table.
        Public Sub ClearContents()
            For Each a In Ar
                For Each k In Ws.Keys(a)
                    Ws.D(k).V = Nothing : Ws.D(k).F = Nothing : Ws.D(k).Ch.Clear()
                Next
                Dim b = a
                Ws.Pivots.RemoveAll(Function(p) p.Rc.Inside(b))
            Next
        End Sub

        ' Copies the first area to Destination's top left, or to the clipboard (Application.CopiedText too).
        Public Sub Copy(Optional Destination As Object = Nothing)
            Dim a = Ar(0), cl As New Clip With {.Cells = New Dictionary(Of Long, Cell), .H = a.Rows(), .W = a.Cols(), .PW = 48 * a.Cols(), .PH = 15 * a.Rows()}
            For Each k In Ws.Keys(a)
                cl.Cells(Key(CInt(k \ 20000) - a.R1, CInt(k Mod 20000) - a.C1)) = Ws.D(k).Clone()
            Next
            Dim d = TryCast(Destination, Range)
            If d IsNot Nothing Then d.Ws.PasteCells(d.Ar(0).R1, d.Ar(0).C1, cl, False) : Return
            Ws.Wb.App.Clip = cl
            Dim u = Ws.Used()
            Excel.Application.CopiedText = String.Join(vbCrLf, From r In Enumerable.Range(a.R1, Math.Max(0, Math.Min(a.R2, u.R2) - a.R1 + 1))
                Select String.Join(vbTab, From c In Enumerable.Range(a.C1, Math.Max(0, Math.Min(a.C2, u.C2) - a.C1 + 1)) Select Show(Ws.GetC(r, c, False))))
        End Sub

        Public Sub PasteSpecial(Optional Paste As Object = Nothing, Optional Operation As Object = Nothing)
            Dim cl = Ws.Wb.App.Clip
            If cl?.Cells Is Nothing Then Throw Fail("PasteSpecial method of Range class failed")
            Ws.PasteCells(Ar(0).R1, Ar(0).C1, cl, Eq(Paste, XlPasteType.xlPasteValues))
        End Sub

        Public Sub CopyPicture(Optional Appearance As Object = Nothing, Optional Format As Object = Nothing)
            Ws.Wb.App.Clip = New Clip With {.PW = 48 * Ar(0).Cols(), .PH = 15 * Ar(0).Rows()}
        End Sub

        ' The first cell whose shown value, or value as text, matches What.
        Public Function Find(What As Object, Optional LookIn As Object = Nothing, Optional LookAt As Object = Nothing, Optional SearchDirection As Object = Nothing, Optional MatchCase As Object = Nothing) As Range
            Dim w = CStr(What), cmp = If(MatchCase IsNot Nothing AndAlso CBool(MatchCase), StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            For Each a In Ar
                For Each k In Ws.Keys(a)
                    Dim c = Ws.D(k)
                    If c.V Is Nothing Then Continue For
                    For Each s In {Show(c), CStr(c.V)}
                        If If(Eq(LookAt, XlLookAt.xlWhole), String.Equals(s, w, cmp), s.IndexOf(w, cmp) >= 0) Then Return Ws.Rng(k)
                    Next
                Next
            Next
            Return Nothing
        End Function

        ' Formula cells whose value is of the kinds asked (1 numbers, 2 text, 4 logical, 16 errors).
        Public Function SpecialCells(Type As XlCellType, Optional Value As Object = Nothing) As Range
            Dim l As New List(Of Rect), want = If(Value Is Nothing, 23, CInt(Value))
            For Each a In Ar
                For Each k In Ws.Keys(a)
                    Dim v = Ws.D(k).V, kind = If(TypeOf v Is Integer, 16, If(TypeOf v Is Boolean, 4, If(TypeOf v Is Double OrElse TypeOf v Is Date, 1, 2)))
                    If Ws.D(k).F IsNot Nothing AndAlso (want And kind) <> 0 Then AddArea(l, Ws.Rng(k).Ar(0))
                Next
            Next
            If l.Count = 0 Then Throw Fail("No cells were found.")
            Return New Range(Ws, l)
        End Function

        Public ReadOnly Property Hyperlinks As Hyperlinks
            Get
                Dim h As New Hyperlinks
                For Each a In Ar
                    h.L.AddRange(From k In Ws.Keys(a) Where Ws.D(k).Link IsNot Nothing Select New Hyperlink With {.Range = Ws.Rng(k)})
                Next
                Return h
            End Get
        End Property

        Public ReadOnly Property Parent As Worksheet
            Get
                Return Ws
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Ws.Wb.App
            End Get
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font With {.R = Me}
            End Get
        End Property

        Public ReadOnly Property Interior As Interior
            Get
                Return New Interior With {.R = Me}
            End Get
        End Property

        Public Property Locked As Object
            Get
                Return If(C0()?.Locked, True)
            End Get
            Set(v As Object)
                Apply(Sub(c) c.Locked = CBool(v))
            End Set
        End Property

        Public Property FormulaHidden As Object
            Get
                Return If(C0()?.Hidden, False)
            End Get
            Set(v As Object)
                Apply(Sub(c) c.Hidden = CBool(v))
            End Set
        End Property

        Public Property NumberFormat As Object
            Get
                Return If(C0()?.Fmt, "General")
            End Get
            Set(v As Object)
                Dim f = If(CStr(v) = "General", Nothing, CStr(v))
                Apply(Sub(c) c.Fmt = f)
            End Set
        End Property

        Public Function Characters(Optional Start As Object = Nothing, Optional Length As Object = Nothing) As Characters
            Dim s = If(Start Is Nothing, 1, CInt(Start))
            Return New Characters With {.R = Me, .S = s, .N = If(Length Is Nothing, Len(Text) - s + 1, CInt(Length))}
        End Function

        ' Column widths are not kept.
        Public Sub AutoFit()
        End Sub
    End Class

    Public Class Areas
        Inherits Coll(Of Range)
    End Class

    ' The font of a range's cells or, when S > 0, of characters S to S + N - 1 of its first cell.
    Public Class Font
        Friend R As Range, S As Integer, N As Integer

        Private Function Ch0() As CharFmt
            Dim x As CharFmt = Nothing
            R.C0()?.Ch.TryGetValue(Math.Max(S, 1), x)
            Return x
        End Function

        Private Sub Chars(f As Action(Of CharFmt))
            Dim c = R.C0(True), last = Len(R.Text)
            If S > 0 Then last = Math.Min(last, S + N - 1)
            For i = Math.Max(S, 1) To last
                If Not c.Ch.ContainsKey(i) Then c.Ch(i) = New CharFmt
                f(c.Ch(i))
            Next
        End Sub

        Public Property ColorIndex As Integer
            Get
                If S > 0 AndAlso If(Ch0()?.Color, 0) <> 0 Then Return Ch0().Color
                Return If(R.C0()?.Color, XlColorIndex.xlColorIndexAutomatic)
            End Get
            Set(v As Integer)
                If S > 0 Then Chars(Sub(x) x.Color = v) : Return
                R.Apply(Sub(c) c.Color = v)
                R.Apply(Sub(c) c.Ch.Values.ToList().ForEach(Sub(x) x.Color = 0))
            End Set
        End Property

        Public Property Bold As Boolean
            Get
                Return If(R.C0()?.Bold, False)
            End Get
            Set(v As Boolean)
                R.Apply(Sub(c) c.Bold = v)
            End Set
        End Property

        Public Property Italic As Boolean
            Get
                Return If(R.C0()?.Italic, False)
            End Get
            Set(v As Boolean)
                R.Apply(Sub(c) c.Italic = v)
            End Set
        End Property

        Public Property Underline As Integer
            Get
                Return If(R.C0()?.Underline, XlUnderlineStyle.xlUnderlineStyleNone)
            End Get
            Set(v As Integer)
                R.Apply(Sub(c) c.Underline = v)
            End Set
        End Property

        Public Property Superscript As Boolean
            Get
                Return If(Ch0()?.Sup, False)
            End Get
            Set(v As Boolean)
                Chars(Sub(x) x.Sup = v)
                If v Then Chars(Sub(x) x.Subs = False)
            End Set
        End Property

        Public Property Subscript As Boolean
            Get
                Return If(Ch0()?.Subs, False)
            End Get
            Set(v As Boolean)
                Chars(Sub(x) x.Subs = v)
                If v Then Chars(Sub(x) x.Sup = False)
            End Set
        End Property
    End Class

    Public Class Interior
        Friend R As Range

        Public Property ColorIndex As Integer
            Get
                Return If(R.C0()?.Fill, XlColorIndex.xlColorIndexNone)
            End Get
            Set(v As Integer)
                R.Apply(Sub(c) c.Fill = v)
            End Set
        End Property
    End Class

    ' Characters S to S + N - 1 of a range's first cell; setting Text rewrites them, leaving a string.
    Public Class Characters
        Friend R As Range, S As Integer, N As Integer

        Public Property Text As String
            Get
                Return Mid(R.Text, S, Math.Max(0, N))
            End Get
            Set(v As String)
                Dim t = R.Text, c = R.C0(True), u = Strings.Left(t, S - 1) & v & Mid(t, S + N)
                c.V = If(u = "", Nothing, u) : c.F = Nothing
            End Set
        End Property

        Public ReadOnly Property Font As Font
            Get
                Return New Font With {.R = R, .S = S, .N = N}
            End Get
        End Property
    End Class

    Public Class Hyperlink
        Public Property Range As Range
    End Class

    Public Class Hyperlinks
        Inherits Coll(Of Hyperlink)

        Public Sub Delete()
            For Each h In L
                h.Range.C0().Link = Nothing
            Next
            L.Clear()
        End Sub
    End Class

    Public Class Comment
        Public Property Parent As Range
    End Class

    Public Class Comments
        Inherits Coll(Of Comment)
    End Class

End Namespace
