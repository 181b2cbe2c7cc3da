' Stand-in for Microsoft Excel's object model (interop), which can't be had here. The application,
' its workbooks and their sheets live in memory; a workbook is read from and written to the plain XML
' file form of ExcelFile.vb. Ranges and cells are in ExcelRange.vb, charts and pivots in ExcelChart.vb.
Namespace Microsoft.Office.Interop.Excel

    Public Enum XlCalculation
        xlCalculationAutomatic = -4105
        xlCalculationManual = -4135
    End Enum

    Public Enum XlDirection
        xlDown = -4121
        xlToLeft = -4159
        xlToRight = -4161
        xlUp = -4162
    End Enum

    Public Enum XlInsertShiftDirection
        xlShiftDown = -4121
        xlShiftToRight = -4161
    End Enum

    Public Enum XlDeleteShiftDirection
        xlShiftToLeft = -4159
        xlShiftUp = -4162
    End Enum

    Public Enum XlCellType
        xlCellTypeFormulas = -4123
    End Enum

    Public Enum XlSpecialCellsValue
        xlErrors = 16
    End Enum

    Public Enum XlFindLookIn
        xlValues = -4163
    End Enum

    Public Enum XlLookAt
        xlWhole = 1
        xlPart = 2
    End Enum

    Public Enum XlSearchDirection
        xlNext = 1
    End Enum

    Public Enum XlUnderlineStyle
        xlUnderlineStyleNone = -4142
        xlUnderlineStyleSingle = 2
    End Enum

    Public Enum XlColorIndex
        xlColorIndexAutomatic = -4105
        xlColorIndexNone = -4142
    End Enum

    Public Enum XlSheetVisibility
        xlSheetVisible = -1
        xlSheetHidden = 0
        xlSheetVeryHidden = 2
    End Enum

    Public Enum XlWBATemplate
        xlWBATWorksheet = -4167
    End Enum

    Public Enum XlSaveAsAccessMode
        xlNoChange = 1
    End Enum

    Public Enum XlPasteType
        xlPasteValues = -4163
    End Enum

    Public Enum XlPasteSpecialOperation
        xlPasteSpecialOperationNone = -4142
    End Enum

    Public Enum XlCopyPictureFormat
        xlPicture = -4147
        xlBitmap = 2
    End Enum

    Public Enum XlChartLocation
        xlLocationAsNewSheet = 1
    End Enum

    Public Enum XlPTSelectionMode
        xlDataAndLabel = 0
    End Enum

    ' A collection numbered from 1, enumerated over a snapshot.
    Public Class Coll(Of T)
        Implements IEnumerable
        Friend L As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return L.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As T
            Get
                Return L(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return L.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Application
        ' The shown text of the cells last copied, rows joined by vbCrLf and cells by vbTab (Word pastes it).
        Friend Shared CopiedText As String = ""
        Friend Books As New List(Of Workbook), Act As Workbook, Clip As Clip, BookNo As Integer
        Public Property ScreenUpdating As Boolean = True
        Public Property EnableEvents As Boolean = True
        Public Property DisplayAlerts As Boolean = True
        Public Property DisplayFullScreen As Boolean
        Public Property StatusBar As Object = False
        Public Property CutCopyMode As Object = False
        Public Property Calculation As XlCalculation = XlCalculation.xlCalculationAutomatic
        Public ReadOnly Property Workbooks As Workbooks
        Public ReadOnly Property WorksheetFunction As New WorksheetFunction

        Public Sub New()
            Workbooks = New Workbooks With {.App = Me, .L = Books}
        End Sub

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return Act
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return Act?.Act
            End Get
        End Property

        Private Function Ws() As Worksheet
            Return TryCast(ActiveSheet, Worksheet)
        End Function

        Public ReadOnly Property ActiveCell As Range
            Get
                Return Ws()?.Act
            End Get
        End Property

        Public ReadOnly Property Selection As Object
            Get
                Return If(Ws()?.Obj, Ws()?.Sel)
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return New Window With {.Wb = Act}
            End Get
        End Property

        Public ReadOnly Property ActiveChart As Chart
            Get
                If Ws() Is Nothing Then Return TryCast(ActiveSheet, Chart)
                Return TryCast(Ws().Obj, ChartObject)?.Chart
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return Act.Worksheets
            End Get
        End Property

        Public ReadOnly Property Charts As Sheets
            Get
                Return Act.Charts
            End Get
        End Property

        Public Function Union(ParamArray Args() As Range) As Range
            Dim l As New List(Of Rect)
            For Each r In Args
                For Each a In r.Ar
                    AddArea(l, a)
                Next
            Next
            Return New Range(Args(0).Ws, l)
        End Function

        Public Function Intersect(ParamArray Args() As Range) As Range
            Dim l = Args(0).Ar
            For Each r In Args.Skip(1)
                Dim n As New List(Of Rect)
                For Each a In l
                    For Each b In r.Ar
                        Dim x As New Rect(Math.Max(a.R1, b.R1), Math.Max(a.C1, b.C1), Math.Min(a.R2, b.R2), Math.Min(a.C2, b.C2))
                        If r.Ws Is Args(0).Ws AndAlso x.R1 = Math.Max(a.R1, b.R1) AndAlso x.C1 = Math.Max(a.C1, b.C1) Then AddArea(n, x)
                    Next
                Next
                l = n
            Next
            Return If(l.Count = 0, Nothing, New Range(Args(0).Ws, l))
        End Function

        ' Asks through VB's InputBox; Type 8 gives the Range of the address typed, on the active sheet.
        Public Function InputBox(Prompt As String, Optional Title As Object = Nothing, Optional [Default] As Object = Nothing, Optional Left As Object = Nothing,
                                 Optional Top As Object = Nothing, Optional HelpFile As Object = Nothing, Optional HelpContextID As Object = Nothing,
                                 Optional [Type] As Object = Nothing) As Object
            Dim s = Interaction.InputBox(Prompt, If(Title Is Nothing, "Input", CStr(Title)), If([Default] Is Nothing, "", CStr([Default])))
            If s = "" Then Return False
            If Eq([Type], 8) Then Return ActiveSheet.Range(s)
            Return s
        End Function

        Public Function GetSaveAsFilename(Optional InitialFilename As Object = Nothing, Optional FileFilter As Object = Nothing) As Object
            Dim s = Interaction.InputBox("File name to save as (" & CStr(FileFilter) & "):", "Save As", CStr(InitialFilename))
            Return If(s = "", CObj(False), s)
        End Function
    End Class

    Public Class Workbooks
        Inherits Coll(Of Workbook)
        Friend App As Application

        Public Function Add(Optional Template As Object = Nothing) As Workbook
            App.BookNo += 1
            Dim b As New Workbook(App) With {.Name = "Book" & App.BookNo}
            b.L.Add(New Worksheet(b, "Sheet1"))
            Return Opened(b)
        End Function

        Public Function Open(Filename As String) As Workbook
            Dim b = RBook(App, XElement.Load(Filename))
            b.SetFile(Filename)
            Return Opened(b)
        End Function

        Private Function Opened(b As Workbook) As Workbook
            If b.Act Is Nothing Then b.Act = b.L(0)
            b.Last = b.Form()
            L.Add(b)
            App.Act = b
            Return b
        End Function
    End Class

    Public Class Workbook
        Friend App As Application, L As New List(Of SheetBase), Act As SheetBase, NameList As New List(Of Name), File As String = "", Last As String
        Public Property Name As String
        Public ReadOnly Property VBProject As New Microsoft.Vbe.Interop.VBProject

        Friend Sub New(app As Application)
            Me.App = app
        End Sub

        Friend Sub SetFile(f As String)
            File = IO.Path.GetFullPath(f)
            Name = File.Substring(File.LastIndexOfAny({"/"c, "\"c}) + 1)
        End Sub

        Friend Function Form() As String
            Return WBook(Me, False).ToString()
        End Function

        Public ReadOnly Property Path As String
            Get
                Return File.Substring(0, Math.Max(0, File.LastIndexOfAny({"/"c, "\"c})))
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return New Sheets With {.Wb = Me}
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return New Sheets With {.Wb = Me, .K = 1}
            End Get
        End Property

        Public ReadOnly Property Charts As Sheets
            Get
                Return New Sheets With {.Wb = Me, .K = 2}
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return Act
            End Get
        End Property

        Public ReadOnly Property Names As Names
            Get
                Return New Names With {.L = NameList.ToList()}
            End Get
        End Property

        Public ReadOnly Property Saved As Boolean
            Get
                Return Form() = Last
            End Get
        End Property

        Public Sub Save()
            SaveAs(If(File = "", Name, File))
        End Sub

        Public Sub SaveAs(Filename As Object, Optional AccessMode As XlSaveAsAccessMode = XlSaveAsAccessMode.xlNoChange)
            SaveCopyAs(Filename)
            SetFile(CStr(Filename))
            Last = Form()
        End Sub

        Public Sub SaveCopyAs(Filename As Object)
            WBook(Me, True).Save(CStr(Filename))
        End Sub

        Public Sub Close(Optional SaveChanges As Object = Nothing)
            If SaveChanges IsNot Nothing AndAlso CBool(SaveChanges) Then Save()
            App.Books.Remove(Me)
            If App.Act Is Me Then App.Act = App.Books.LastOrDefault()
        End Sub
    End Class

    ' Sheets (K 0), Worksheets (K 1) or chart sheets (K 2) of a workbook, or a fixed list of sheets.
    Public Class Sheets
        Implements IEnumerable
        Friend Wb As Workbook, K As Integer, Fix As List(Of SheetBase)

        Friend Function Items() As List(Of SheetBase)
            Return If(Fix, Wb.L.Where(Function(s) K = 0 OrElse (K = 1) = TypeOf s Is Worksheet).ToList())
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Items().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                Dim l = Items(), s As SheetBase = Nothing
                If TypeOf Index Is String Then
                    s = l.FirstOrDefault(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                ElseIf CInt(Index) >= 1 AndAlso CInt(Index) <= l.Count Then
                    s = l(CInt(Index) - 1)
                End If
                If s Is Nothing Then Throw Fail("Subscript out of range")
                Return s
            End Get
        End Property

        ' A new worksheet "SheetN" before the active sheet, or before/after the given one; it becomes active.
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing) As Object
            Dim n = Wb.L.Count + 1
            Do While Wb.L.Exists(Function(s) s.Name = "Sheet" & n)
                n += 1
            Loop
            Dim w As New Worksheet(Wb, "Sheet" & n)
            Wb.L.Insert(Wb.L.IndexOf(If(Before, If(After, Wb.Act))) + If(Before Is Nothing AndAlso After IsNot Nothing, 1, 0), w)
            w.Activate()
            Return w
        End Function

        ' Copies these sheets into a new workbook, which becomes active.
        Public Sub Copy()
            Dim b = Wb.App.Workbooks.Add()
            b.L.Clear()
            For Each s In Items()
                b.L.Add(RSheet(b, WSheet(s, True)))
            Next
            b.Act = b.L(0)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items().ToList().GetEnumerator()
        End Function
    End Class

    Public Class Window
        Friend Wb As Workbook

        ' The sheets marked selected, or else the active sheet.
        Public ReadOnly Property SelectedSheets As Sheets
            Get
                Dim l = Wb.L.Where(Function(s) s.Selected).ToList()
                If Not l.Contains(Wb.Act) Then l = New List(Of SheetBase) From {Wb.Act}
                Return New Sheets With {.Wb = Wb, .Fix = l}
            End Get
        End Property
    End Class

    ' What worksheets and chart sheets share.
    Public MustInherit Class SheetBase
        Friend Wb As Workbook, Vis As Integer = -1, Selected As Boolean
        Public Property Name As String

        Public ReadOnly Property Index As Integer
            Get
                Return Wb.L.IndexOf(Me) + 1
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Wb.App
            End Get
        End Property

        Private Function Shown() As Integer
            Return Wb.L.Where(Function(s) s.Vis = -1).Count()
        End Function

        ' True or -1 visible, 0 hidden, 2 very hidden; the last visible sheet can't be hidden.
        Public Property Visible As Object
            Get
                Return CType(Vis, XlSheetVisibility)
            End Get
            Set(v As Object)
                Dim n = If(TypeOf v Is Boolean, If(CBool(v), -1, 0), CInt(v))
                If n <> -1 AndAlso Vis = -1 AndAlso Shown() = 1 Then Throw Fail("Unable to set the Visible property of the Worksheet class")
                If n <> -1 Then Away()
                Vis = n
            End Set
        End Property

        Public Sub Activate()
            If Not Selected Then Wb.L.ForEach(Sub(s) s.Selected = False)
            Wb.Act = Me
            Wb.App.Act = Wb
        End Sub

        Public Overridable Sub Delete()
            If Vis = -1 AndAlso Shown() = 1 Then Throw Fail("A workbook must contain at least one visible worksheet.")
            Away()
            Wb.L.Remove(Me)
        End Sub

        ' When this sheet is the active one, the next visible sheet (else the previous) becomes active.
        Private Sub Away()
            Dim o = Wb.L.Where(Function(s) s.Vis = -1 AndAlso s IsNot Me)
            If Wb.Act Is Me Then Wb.Act = If(o.FirstOrDefault(Function(s) s.Index > Index), o.LastOrDefault())
        End Sub

        Public Sub Move(Optional Before As Object = Nothing, Optional After As Object = Nothing)
            Wb.L.Remove(Me)
            Wb.L.Insert(Wb.L.IndexOf(If(Before, After)) + If(Before Is Nothing, 1, 0), Me)
        End Sub
    End Class

    Public Class Worksheet
        Inherits SheetBase
        Friend D As New Dictionary(Of Long, Cell), Sel As Range, Act As Range, Obj As Object, Pw As String
        Friend Charts As New List(Of ChartObject), Pivots As New List(Of PivotTable)
        Public ReadOnly Property Tab As New Tab

        Friend Sub New(wb As Workbook, name As String)
            Me.Wb = wb
            Me.Name = name
            Sel = Rng(1, 1)
            Act = Sel
        End Sub

        Friend Function Rng(r As Integer, c As Integer) As Range
            Return New Range(Me, Ok(New Rect(r, c, r, c)))
        End Function

        Friend Function Rng(k As Long) As Range
            Return Rng(CInt(k \ 20000), CInt(k Mod 20000))
        End Function

        Friend Function GetC(r As Integer, c As Integer, make As Boolean) As Cell
            Dim x As Cell = Nothing
            If Not D.TryGetValue(Key(r, c), x) AndAlso make Then x = New Cell : D(Key(r, c)) = x
            Return x
        End Function

        ' The keys of the stored cells inside a, row by row.
        Friend Function Keys(a As Rect) As List(Of Long)
            Dim l As New List(Of Long)
            If CLng(a.Rows()) * a.Cols() > D.Count Then
                l = D.Keys.Where(Function(k) a.Has(k)).ToList()
                l.Sort()
                Return l
            End If
            For r = a.R1 To a.R2
                For c = a.C1 To a.C2
                    If D.ContainsKey(Key(r, c)) Then l.Add(Key(r, c))
                Next
            Next
            Return l
        End Function

        Friend Sub SetV(r As Integer, c As Integer, v As Object)
            Dim x = GetC(r, c, False)
            v = Conv(v, x?.Fmt)
            If x Is Nothing AndAlso v Is Nothing Then Return
            x = GetC(r, c, True)
            x.V = v : x.F = Nothing : x.Ch.Clear()
        End Sub

        Friend Function Used() As Rect
            Dim ks = D.Where(Function(p) Not p.Value.IsDefault()).Select(Function(p) p.Key).ToList()
            If ks.Count = 0 Then Return New Rect(1, 1, 1, 1)
            Return New Rect(CInt(ks.Min() \ 20000), CInt(ks.Min(Function(k) k Mod 20000)), CInt(ks.Max() \ 20000), CInt(ks.Max(Function(k) k Mod 20000)))
        End Function

        ' Inserts (cells move down or right) or deletes (cells move up or left) the cells of a.
        Friend Sub Shift(a As Rect, vert As Boolean, ins As Boolean)
            Dim n = If(vert, a.Rows(), a.Cols()), nd As New Dictionary(Of Long, Cell)
            For Each p In D
                Dim r = CInt(p.Key \ 20000), c = CInt(p.Key Mod 20000), m = If(vert, r, c)
                If If(vert, c >= a.C1 AndAlso c <= a.C2 AndAlso r >= a.R1, r >= a.R1 AndAlso r <= a.R2 AndAlso c >= a.C1) Then
                    If Not ins AndAlso m <= If(vert, a.R2, a.C2) Then Continue For
                    m += If(ins, n, -n)
                End If
                If m <= If(vert, MR, MC) Then nd(If(vert, Key(m, c), Key(r, m))) = p.Value
            Next
            D = nd
        End Sub

        ' Puts copied cells at (r0, c0): everything, or only the values.
        Friend Function PasteCells(r0 As Integer, c0 As Integer, cl As Clip, vals As Boolean) As Rect
            Dim a As New Rect(r0, c0, Math.Min(MR, r0 + cl.H - 1), Math.Min(MC, c0 + cl.W - 1))
            For Each k In Keys(a)
                If vals Then D(k).V = Nothing : D(k).F = Nothing Else D.Remove(k)
            Next
            For Each p In cl.Cells
                Dim r = r0 + CInt(p.Key \ 20000), c = c0 + CInt(p.Key Mod 20000)
                If r > MR OrElse c > MC Then Continue For
                If vals Then GetC(r, c, True).V = p.Value.V Else D(Key(r, c)) = p.Value.Clone()
            Next
            Return a
        End Function

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, New Rect(1, 1, MR, MC))
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Me, New Rect(1, 1, MR, MC), 1)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, New Rect(1, 1, MR, MC), 2)
            End Get
        End Property

        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim a = ToR(Cell1)
                If Cell2 Is Nothing Then Return a
                Return New Range(Me, a.Ar(0).Box(ToR(Cell2).Ar(0)))
            End Get
        End Property

        Private Function ToR(x As Object) As Range
            Return If(TypeOf x Is Range, x, New Range(Me, ParseAddr(CStr(x))))
        End Function

        Public ReadOnly Property UsedRange As Range
            Get
                Return New Range(Me, Used())
            End Get
        End Property

        Public ReadOnly Property Hyperlinks As Hyperlinks
            Get
                Return Cells.Hyperlinks
            End Get
        End Property

        Public ReadOnly Property Comments As Comments
            Get
                Return New Comments With {.L = D.Keys.Where(Function(k) D(k).Comment IsNot Nothing).OrderBy(Function(k) k).Select(Function(k) New Comment With {.Parent = Rng(k)}).ToList()}
            End Get
        End Property

        Public Function ChartObjects(Optional Index As Object = Nothing) As Object
            Dim c As New ChartObjects With {.Ws = Me, .L = Charts}
            Return If(Index Is Nothing, c, CObj(c(Index)))
        End Function

        Public Function PivotTables(Optional Index As Object = Nothing) As Object
            Dim p As New PivotTables With {.L = Pivots.ToList()}
            Return If(Index Is Nothing, p, CObj(p(Index)))
        End Function

        Public Sub Protect(Optional Password As Object = Nothing)
            Pw = If(Password Is Nothing, "", CStr(Password))
        End Sub

        Public Sub Unprotect(Optional Password As Object = Nothing)
            If Pw <> "" AndAlso CStr(Password) <> Pw Then Throw Fail("The password you supplied is not correct.")
            Pw = Nothing
        End Sub

        Public Sub SaveAs(Filename As Object)
            Wb.SaveAs(Filename)
        End Sub

        ' Pastes the clipboard: cells at the selection's top left (then selected), a chart as a new chart object.
        Public Sub Paste(Optional Destination As Object = Nothing)
            Dim cl = Wb.App.Clip
            If cl Is Nothing Then Throw Fail("Paste method of Worksheet class failed")
            If cl.Chart IsNot Nothing Then
                Obj = DirectCast(ChartObjects(), ChartObjects).Add(cl.Chart.Lf, cl.Chart.Tp, cl.Chart.W, cl.Chart.H)
            ElseIf cl.Cells Is Nothing Then
                PasteSpecial()
            Else
                Dim d As Range = If(Destination, Sel), a = PasteCells(d.Ar(0).R1, d.Ar(0).C1, cl, False)
                Sel = New Range(Me, a) : Act = Rng(a.R1, a.C1) : Obj = Nothing
            End If
        End Sub

        ' Pastes the clipboard as a picture, which becomes the selection.
        Public Sub PasteSpecial(Optional Format As Object = Nothing)
            Dim cl = Wb.App.Clip
            If cl Is Nothing Then Throw Fail("PasteSpecial method of Worksheet class failed")
            Obj = New Picture With {.Ws = Me, .Width = cl.PW, .Height = cl.PH}
        End Sub
    End Class

    Public Class Tab
        Public Property ColorIndex As Integer = XlColorIndex.xlColorIndexNone
    End Class

    Public Class Name
        Friend Wb As Workbook
        Public Property Name As String
        Public Property RefersTo As String

        Public Sub Delete()
            Wb.NameList.Remove(Me)
        End Sub
    End Class

    Public Class Names
        Inherits Coll(Of Name)
    End Class

    Public Class WorksheetFunction
        ' Counts non-empty cells by walking the stored cells, and other non-empty arguments.
        Public Function CountA(ParamArray Args() As Object) As Double
            Dim n = 0.0
            For Each x In Args
                Dim r = TryCast(x, Range)
                If r Is Nothing AndAlso x IsNot Nothing Then n += 1
                If r Is Nothing Then Continue For
                For Each a In r.Ar
                    n += r.Ws.Keys(a).LongCount(Function(k) r.Ws.D(k).V IsNot Nothing OrElse r.Ws.D(k).F IsNot Nothing)
                Next
            Next
            Return n
        End Function

        ' Capitalises every letter that follows a non-letter and lowers the others.
        Public Function Proper(Arg1 As Object) As String
            Dim b As New System.Text.StringBuilder, prev = False
            For Each ch In CStr(Arg1)
                b.Append(If(prev, Char.ToLower(ch), Char.ToUpper(ch)))
                prev = Char.IsLetter(ch)
            Next
            Return b.ToString()
        End Function

        Public Function Substitute(Arg1 As Object, Arg2 As Object, Arg3 As Object) As String
            Return CStr(Arg1).Replace(CStr(Arg2), CStr(Arg3))
        End Function
    End Class

End Namespace
