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

    Public Enum XlFileFormat
        xlExcel8 = 56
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

    Public Enum XlPictureAppearance
        xlScreen = 1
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
        Friend ItemList As New List(Of T)

        Public ReadOnly Property Count As Integer
            Get
                Return ItemList.Count
            End Get
        End Property

        ''' <summary>
        ''' Only numeric indexes work in this stub, since CInt fails on a name; Excel's Workbooks
        ''' and Names collections also accept an item's name.
        ''' </summary>
        Default Public ReadOnly Property Item(Index As Object) As T
            Get
                Return ItemList(CInt(Index) - 1)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return ItemList.ToList().GetEnumerator()
        End Function
    End Class

    Public Class Application
        ' The shown text of the cells last copied, rows joined by vbCrLf and cells by vbTab (Word pastes it).
        Friend Shared CopiedText As String = ""
        Friend OpenBooks As New List(Of Workbook), CurrentBook As Workbook, Clipboard As Clip, BooksAdded As Integer
        Public Property ScreenUpdating As Boolean = True
        Public Property EnableEvents As Boolean = True
        ''' <summary>
        ''' In this stub, DisplayAlerts is only stored: SaveAs overwrites a file and Delete removes
        ''' a sheet without any prompt whatever its value. Excel asks before both when it is True.
        ''' </summary>
        Public Property DisplayAlerts As Boolean = True
        Public Property DisplayFullScreen As Boolean
        Public Property StatusBar As Object = False
        Public Property CutCopyMode As Object = False
        Public Property Calculation As XlCalculation = XlCalculation.xlCalculationAutomatic
        Public ReadOnly Property Workbooks As Workbooks
        Public ReadOnly Property WorksheetFunction As New WorksheetFunction

        Public Sub New()
            Workbooks = New Workbooks With {.App = Me, .ItemList = OpenBooks}
        End Sub

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return CurrentBook
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return CurrentBook?.CurrentSheet
            End Get
        End Property

        Private Function ActiveWorksheet() As Worksheet
            Return TryCast(ActiveSheet, Worksheet)
        End Function

        Public ReadOnly Property ActiveCell As Range
            Get
                Return ActiveWorksheet()?.CurrentCell
            End Get
        End Property

        Public ReadOnly Property Selection As Object
            Get
                Return If(ActiveWorksheet()?.SelectedObject, ActiveWorksheet()?.SelectedRange)
            End Get
        End Property

        Public ReadOnly Property ActiveWindow As Window
            Get
                Return New Window With {.Book = CurrentBook}
            End Get
        End Property

        Public ReadOnly Property ActiveChart As Chart
            Get
                If ActiveWorksheet() Is Nothing Then Return TryCast(ActiveSheet, Chart)
                Return TryCast(ActiveWorksheet().SelectedObject, ChartObject)?.Chart
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return CurrentBook.Worksheets
            End Get
        End Property

        Public ReadOnly Property Charts As Sheets
            Get
                Return CurrentBook.Charts
            End Get
        End Property

        ''' <summary>
        ''' This stub does not check that the ranges share a sheet and builds the result on the
        ''' first range's sheet, unlike Excel, which fails on ranges from different sheets.
        ''' </summary>
        Public Function Union(ParamArray Args() As Range) As Range
            Dim areas As New List(Of Rect)
            For Each rng In Args
                For Each area In rng.Rects
                    AddArea(areas, area)
                Next
            Next
            Return New Range(Args(0).Sheet, areas)
        End Function

        Public Function Intersect(ParamArray Args() As Range) As Range
            Dim areas = Args(0).Rects
            For Each rng In Args.Skip(1)
                Dim common As New List(Of Rect)
                For Each area In areas
                    For Each other In rng.Rects
                        Dim overlap As New Rect(Math.Max(area.R1, other.R1), Math.Max(area.C1, other.C1), Math.Min(area.R2, other.R2), Math.Min(area.C2, other.C2))
                        If rng.Sheet Is Args(0).Sheet AndAlso overlap.R1 = Math.Max(area.R1, other.R1) AndAlso overlap.C1 = Math.Max(area.C1, other.C1) Then AddArea(common, overlap)
                    Next
                Next
                areas = common
            Next
            Return If(areas.Count = 0, Nothing, New Range(Args(0).Sheet, areas))
        End Function

        ' Asks through VB's InputBox; Type 8 gives the Range of the address typed, on the active sheet
        ' or on the sheet it names ("Sheet2!C1").
        Public Function InputBox(Prompt As String, Optional Title As Object = Nothing, Optional [Default] As Object = Nothing, Optional Left As Object = Nothing,
                                 Optional Top As Object = Nothing, Optional HelpFile As Object = Nothing, Optional HelpContextID As Object = Nothing,
                                 Optional [Type] As Object = Nothing) As Object
            Dim answer = Interaction.InputBox(Prompt, If(Title Is Nothing, "Input", CStr(Title)), If([Default] Is Nothing, "", CStr([Default])))
            ' VB's InputBox returns an empty string both for Cancel and for an empty answer, so
            ' here both give False; Excel returns False only on Cancel.
            If answer = "" Then Return False
            If ArgIs([Type], 8) AndAlso answer.Contains("!") Then Return ActiveWorkbook.Sheets(answer.Split("!"c)(0)).Range(answer.Split("!"c)(1))
            If ArgIs([Type], 8) Then Return ActiveSheet.Range(answer)
            Return answer
        End Function

        Public Function GetSaveAsFilename(Optional InitialFilename As Object = Nothing, Optional FileFilter As Object = Nothing) As Object
            ' This stub asks for a typed name in a plain input box and only shows the filter in
            ' the prompt; Excel shows a Save As dialog.
            Dim answer = Interaction.InputBox("File name to save as (" & CStr(FileFilter) & "):", "Save As", CStr(InitialFilename))
            Return If(answer = "", CObj(False), answer)
        End Function
    End Class

    Public Class Workbooks
        Inherits Coll(Of Workbook)
        Friend App As Application

        ''' <summary>
        ''' This stub ignores Template, and the new book always holds only Sheet1, whereas Excel
        ''' applies the template or else gives its default number of sheets.
        ''' </summary>
        Public Function Add(Optional Template As Object = Nothing) As Workbook
            App.BooksAdded += 1
            Dim book As New Workbook(App) With {.Name = "Book" & App.BooksAdded}
            book.SheetList.Add(New Worksheet(book, "Sheet1"))
            Return Opened(book)
        End Function

        Public Function Open(Filename As String) As Workbook
            Dim book = ReadWorkbook(App, XElement.Load(Filename))
            book.SetFile(Filename)
            Return Opened(book)
        End Function

        Private Function Opened(book As Workbook) As Workbook
            If book.CurrentSheet Is Nothing Then book.CurrentSheet = book.SheetList(0)
            book.SavedForm = book.Form()
            ItemList.Add(book)
            App.CurrentBook = book
            Return book
        End Function
    End Class

    Public Class Workbook
        Friend App As Application, SheetList As New List(Of SheetBase), CurrentSheet As SheetBase, NameList As New List(Of Name), File As String = "", SavedForm As String
        Public Property Name As String
        Public ReadOnly Property VBProject As New Microsoft.Vbe.Interop.VBProject

        Friend Sub New(app As Application)
            Me.App = app
        End Sub

        Friend Sub SetFile(fileName As String)
            File = IO.Path.GetFullPath(fileName)
            Name = File.Substring(File.LastIndexOfAny({"/"c, "\"c}) + 1)
        End Sub

        Friend Function Form() As String
            Return WriteWorkbook(Me, False).ToString()
        End Function

        Public ReadOnly Property Path As String
            Get
                Return File.Substring(0, Math.Max(0, File.LastIndexOfAny({"/"c, "\"c})))
            End Get
        End Property

        Public ReadOnly Property Sheets As Sheets
            Get
                Return New Sheets With {.Book = Me}
            End Get
        End Property

        Public ReadOnly Property Worksheets As Sheets
            Get
                Return New Sheets With {.Book = Me, .Kind = 1}
            End Get
        End Property

        Public ReadOnly Property Charts As Sheets
            Get
                Return New Sheets With {.Book = Me, .Kind = 2}
            End Get
        End Property

        Public ReadOnly Property ActiveSheet As Object
            Get
                Return CurrentSheet
            End Get
        End Property

        Public ReadOnly Property Names As Names
            Get
                Return New Names With {.ItemList = NameList.ToList()}
            End Get
        End Property

        ''' <summary>
        ''' Read-only in this stub; in Excel, Saved can also be set.
        ''' </summary>
        Public ReadOnly Property Saved As Boolean
            Get
                Return Form() = SavedForm
            End Get
        End Property

        Public Sub Save()
            SaveAs(If(File = "", Name, File))
        End Sub

        ' Whatever the FileFormat, the file is written in the one file form of this stand-in.
        Public Sub SaveAs(Filename As Object, Optional FileFormat As Object = Nothing, Optional AccessMode As XlSaveAsAccessMode = XlSaveAsAccessMode.xlNoChange)
            ' AccessMode is ignored as well, and an existing file is overwritten without a prompt.
            SaveCopyAs(Filename)
            SetFile(CStr(Filename))
            SavedForm = Form()
        End Sub

        Public Sub SaveCopyAs(Filename As Object)
            WriteWorkbook(Me, True).Save(CStr(Filename))
        End Sub

        Public Sub Close(Optional SaveChanges As Object = Nothing)
            ' When SaveChanges is omitted, a changed book is closed unsaved without asking,
            ' whereas Excel would prompt to save it.
            If SaveChanges IsNot Nothing AndAlso CBool(SaveChanges) Then Save()
            App.OpenBooks.Remove(Me)
            If App.CurrentBook Is Me Then App.CurrentBook = App.OpenBooks.LastOrDefault()
        End Sub
    End Class

    ' Sheets (Kind 0), Worksheets (Kind 1) or chart sheets (Kind 2) of a workbook, or a fixed list of sheets.
    Public Class Sheets
        Implements IEnumerable
        Friend Book As Workbook, Kind As Integer, FixedList As List(Of SheetBase)

        Friend Function Items() As List(Of SheetBase)
            Return If(FixedList, Book.SheetList.Where(Function(s) Kind = 0 OrElse (Kind = 1) = TypeOf s Is Worksheet).ToList())
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return Items().Count
            End Get
        End Property

        Default Public ReadOnly Property Item(Index As Object) As Object
            Get
                Dim candidates = Items(), sheet As SheetBase = Nothing
                If TypeOf Index Is String Then
                    sheet = candidates.FirstOrDefault(Function(x) String.Equals(x.Name, CStr(Index), StringComparison.OrdinalIgnoreCase))
                ElseIf CInt(Index) >= 1 AndAlso CInt(Index) <= candidates.Count Then
                    sheet = candidates(CInt(Index) - 1)
                End If
                If sheet Is Nothing Then Throw Fail("Subscript out of range")
                Return sheet
            End Get
        End Property

        ' A new worksheet "SheetN" before the active sheet, or before/after the given one; it becomes active.
        Public Function Add(Optional Before As Object = Nothing, Optional After As Object = Nothing) As Object
            Dim number = Book.SheetList.Count + 1
            Do While Book.SheetList.Exists(Function(s) s.Name = "Sheet" & number)
                number += 1
            Loop
            Dim sheet As New Worksheet(Book, "Sheet" & number)
            Book.SheetList.Insert(Book.SheetList.IndexOf(If(Before, If(After, Book.CurrentSheet))) + If(Before Is Nothing AndAlso After IsNot Nothing, 1, 0), sheet)
            sheet.Activate()
            Return sheet
        End Function

        ' Copies these sheets into a new workbook, which becomes active.
        Public Sub Copy()
            Dim newBook = Book.App.Workbooks.Add()
            newBook.SheetList.Clear()
            For Each sheet In Items()
                newBook.SheetList.Add(ReadSheet(newBook, WriteSheet(sheet, True)))
            Next
            newBook.CurrentSheet = newBook.SheetList(0)
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return Items().ToList().GetEnumerator()
        End Function
    End Class

    Public Class Window
        Friend Book As Workbook

        ' The sheets marked selected, or else the active sheet.
        Public ReadOnly Property SelectedSheets As Sheets
            Get
                Dim chosen = Book.SheetList.Where(Function(s) s.Selected).ToList()
                If Not chosen.Contains(Book.CurrentSheet) Then chosen = New List(Of SheetBase) From {Book.CurrentSheet}
                Return New Sheets With {.Book = Book, .FixedList = chosen}
            End Get
        End Property
    End Class

    ' What worksheets and chart sheets share.
    Public MustInherit Class SheetBase
        Friend Book As Workbook, Visibility As Integer = -1, Selected As Boolean
        Public Property Name As String
        Public ReadOnly Property Tab As New Tab

        Public ReadOnly Property Index As Integer
            Get
                Return Book.SheetList.IndexOf(Me) + 1
            End Get
        End Property

        Public ReadOnly Property Application As Application
            Get
                Return Book.App
            End Get
        End Property

        Private Function VisibleCount() As Integer
            Return Book.SheetList.Where(Function(s) s.Visibility = -1).Count()
        End Function

        ' True or -1 visible, 0 hidden, 2 very hidden; the last visible sheet can't be hidden.
        Public Property Visible As Object
            Get
                Return CType(Visibility, XlSheetVisibility)
            End Get
            Set(v As Object)
                Dim wanted = If(TypeOf v Is Boolean, If(CBool(v), -1, 0), CInt(v))
                If wanted <> -1 AndAlso Visibility = -1 AndAlso VisibleCount() = 1 Then Throw Fail("Unable to set the Visible property of the Worksheet class")
                If wanted <> -1 Then HandOffActive()
                Visibility = wanted
            End Set
        End Property

        Public Sub Activate()
            If Not Selected Then Book.SheetList.ForEach(Sub(s) s.Selected = False)
            Book.CurrentSheet = Me
            Book.App.CurrentBook = Book
        End Sub

        Public Overridable Sub Delete()
            If Visibility = -1 AndAlso VisibleCount() = 1 Then Throw Fail("A workbook must contain at least one visible worksheet.")
            HandOffActive()
            Book.SheetList.Remove(Me)
        End Sub

        ' When this sheet is the active one, the next visible sheet (else the previous) becomes active.
        Private Sub HandOffActive()
            Dim others = Book.SheetList.Where(Function(s) s.Visibility = -1 AndAlso s IsNot Me)
            If Book.CurrentSheet Is Me Then Book.CurrentSheet = If(others.FirstOrDefault(Function(s) s.Index > Index), others.LastOrDefault())
        End Sub

        ''' <summary>
        ''' With neither Before nor After, IndexOf(Nothing) is -1, so the sheet goes to the front of
        ''' its own book; Excel instead moves it into a new workbook.
        ''' </summary>
        Public Sub Move(Optional Before As Object = Nothing, Optional After As Object = Nothing)
            Book.SheetList.Remove(Me)
            Book.SheetList.Insert(Book.SheetList.IndexOf(If(Before, After)) + If(Before Is Nothing, 1, 0), Me)
        End Sub
    End Class

    Public Class Worksheet
        Inherits SheetBase
        Friend StoredCells As New Dictionary(Of Long, Cell), SelectedRange As Range, CurrentCell As Range, SelectedObject As Object, SheetPassword As String
        Friend Charts As New List(Of ChartObject), Pivots As New List(Of PivotTable)

        Friend Sub New(book As Workbook, name As String)
            Me.Book = book
            Me.Name = name
            SelectedRange = CellAt(1, 1)
            CurrentCell = SelectedRange
        End Sub

        Friend Function CellAt(r As Integer, c As Integer) As Range
            Return New Range(Me, InSheet(New Rect(r, c, r, c)))
        End Function

        Friend Function CellAt(k As Long) As Range
            Return CellAt(CInt(k \ 20000), CInt(k Mod 20000))
        End Function

        Friend Function GetCell(r As Integer, c As Integer, make As Boolean) As Cell
            Dim cell As Cell = Nothing
            If Not StoredCells.TryGetValue(Key(r, c), cell) AndAlso make Then cell = New Cell : StoredCells(Key(r, c)) = cell
            Return cell
        End Function

        ' The keys of the stored cells inside area, row by row.
        Friend Function Keys(area As Rect) As List(Of Long)
            Dim found As New List(Of Long)
            If CLng(area.Rows()) * area.Cols() > StoredCells.Count Then
                found = StoredCells.Keys.Where(Function(k) area.Has(k)).ToList()
                found.Sort()
                Return found
            End If
            For r = area.R1 To area.R2
                For c = area.C1 To area.C2
                    If StoredCells.ContainsKey(Key(r, c)) Then found.Add(Key(r, c))
                Next
            Next
            Return found
        End Function

        Friend Sub SetValue(r As Integer, c As Integer, value As Object)
            Dim cell = GetCell(r, c, False)
            value = TypedValue(value, cell?.Fmt)
            If cell Is Nothing AndAlso value Is Nothing Then Return
            cell = GetCell(r, c, True)
            cell.Value = value : cell.Formula = Nothing : cell.CharFormats.Clear()
        End Sub

        Friend Function Used() As Rect
            Dim filled = StoredCells.Where(Function(p) Not p.Value.IsDefault()).Select(Function(p) p.Key).ToList()
            If filled.Count = 0 Then Return New Rect(1, 1, 1, 1)
            Return New Rect(CInt(filled.Min() \ 20000), CInt(filled.Min(Function(k) k Mod 20000)), CInt(filled.Max() \ 20000), CInt(filled.Max(Function(k) k Mod 20000)))
        End Function

        ' Inserts (cells move down or right) or deletes (cells move up or left) the cells of area.
        Friend Sub Shift(area As Rect, vert As Boolean, inserting As Boolean)
            Dim size = If(vert, area.Rows(), area.Cols()), moved As New Dictionary(Of Long, Cell)
            For Each pair In StoredCells
                Dim r = CInt(pair.Key \ 20000), c = CInt(pair.Key Mod 20000), pos = If(vert, r, c)
                If If(vert, c >= area.C1 AndAlso c <= area.C2 AndAlso r >= area.R1, r >= area.R1 AndAlso r <= area.R2 AndAlso c >= area.C1) Then
                    If Not inserting AndAlso pos <= If(vert, area.R2, area.C2) Then Continue For
                    pos += If(inserting, size, -size)
                End If
                If pos <= If(vert, MaxRows, MaxColumns) Then moved(If(vert, Key(pos, c), Key(r, pos))) = pair.Value
            Next
            StoredCells = moved
        End Sub

        ' Puts copied cells at (r0, c0): everything, or only the values.
        Friend Function PasteCells(r0 As Integer, c0 As Integer, clip As Clip, valuesOnly As Boolean) As Rect
            Dim area As New Rect(r0, c0, Math.Min(MaxRows, r0 + clip.RowCount - 1), Math.Min(MaxColumns, c0 + clip.ColumnCount - 1))
            For Each k In Keys(area)
                If valuesOnly Then StoredCells(k).Value = Nothing : StoredCells(k).Formula = Nothing Else StoredCells.Remove(k)
            Next
            For Each pair In clip.Cells
                Dim r = r0 + CInt(pair.Key \ 20000), c = c0 + CInt(pair.Key Mod 20000)
                If r > MaxRows OrElse c > MaxColumns Then Continue For
                If valuesOnly Then GetCell(r, c, True).Value = pair.Value.Value Else StoredCells(Key(r, c)) = pair.Value.Clone()
            Next
            Return area
        End Function

        Public ReadOnly Property Cells As Range
            Get
                Return New Range(Me, New Rect(1, 1, MaxRows, MaxColumns))
            End Get
        End Property

        Public ReadOnly Property Rows As Range
            Get
                Return New Range(Me, New Rect(1, 1, MaxRows, MaxColumns), 1)
            End Get
        End Property

        Public ReadOnly Property Columns As Range
            Get
                Return New Range(Me, New Rect(1, 1, MaxRows, MaxColumns), 2)
            End Get
        End Property

        Public ReadOnly Property Range(Cell1 As Object, Optional Cell2 As Object = Nothing) As Range
            Get
                Dim first = AsRange(Cell1)
                If Cell2 Is Nothing Then Return first
                If first.Sheet IsNot Me OrElse AsRange(Cell2).Sheet IsNot Me Then Throw Fail("Method 'Range' of object '_Worksheet' failed")
                Return New Range(Me, first.Rects(0).Box(AsRange(Cell2).Rects(0)))
            End Get
        End Property

        Private Function AsRange(x As Object) As Range
            Return If(TypeOf x Is Range, x, New Range(Me, ParseAddress(CStr(x))))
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
                Return New Comments With {.ItemList = StoredCells.Keys.Where(Function(k) StoredCells(k).Comment IsNot Nothing).OrderBy(Function(k) k).Select(Function(k) New Comment With {.Parent = CellAt(k)}).ToList()}
            End Get
        End Property

        Public Function ChartObjects(Optional Index As Object = Nothing) As Object
            Dim result As New ChartObjects With {.Sheet = Me, .ItemList = Charts}
            Return If(Index Is Nothing, result, CObj(result(Index)))
        End Function

        Public Function PivotTables(Optional Index As Object = Nothing) As Object
            Dim result As New PivotTables With {.ItemList = Pivots.ToList()}
            Return If(Index Is Nothing, result, CObj(result(Index)))
        End Function

        Public Sub Protect(Optional Password As Object = Nothing)
            SheetPassword = If(Password Is Nothing, "", CStr(Password))
        End Sub

        Public Sub Unprotect(Optional Password As Object = Nothing)
            ' With no Password, CStr gives an empty string, so a sheet protected with a password
            ' throws here, whereas Excel would prompt for the password.
            If SheetPassword <> "" AndAlso CStr(Password) <> SheetPassword Then Throw Fail("The password you supplied is not correct.")
            SheetPassword = Nothing
        End Sub

        ' Copies this sheet into a new workbook, which becomes active.
        Public Sub Copy()
            Dim thisSheet As New Sheets With {.Book = Book, .FixedList = New List(Of SheetBase) From {Me}}
            thisSheet.Copy()
        End Sub

        ' Pastes the clipboard: cells at the selection's top left (then selected), a chart as a new chart object.
        Public Sub Paste(Optional Destination As Object = Nothing)
            Dim clip = Book.App.Clipboard
            If clip Is Nothing Then Throw Fail("Paste method of Worksheet class failed")
            If clip.Chart IsNot Nothing Then
                SelectedObject = DirectCast(ChartObjects(), ChartObjects).Add(clip.Chart.Left, clip.Chart.Top, clip.Chart.Width, clip.Chart.Height)
            ElseIf clip.Cells Is Nothing Then
                PasteSpecial()
            Else
                Dim dest As Range = If(Destination, SelectedRange), area = PasteCells(dest.Rects(0).R1, dest.Rects(0).C1, clip, False)
                SelectedRange = New Range(Me, area) : CurrentCell = CellAt(area.R1, area.C1) : SelectedObject = Nothing
            End If
        End Sub

        ' Pastes the clipboard as a picture, which becomes the selection.
        Public Sub PasteSpecial(Optional Format As Object = Nothing)
            ' Format is ignored, and the clipboard is always pasted as a picture, unlike Excel,
            ' which pastes in the format given.
            Dim clip = Book.App.Clipboard
            If clip Is Nothing Then Throw Fail("PasteSpecial method of Worksheet class failed")
            SelectedObject = New Picture With {.Sheet = Me, .Width = clip.PictureWidth, .Height = clip.PictureHeight}
        End Sub
    End Class

    Public Class Tab
        Public Property ColorIndex As Integer = XlColorIndex.xlColorIndexNone
    End Class

    Public Class Name
        Friend Book As Workbook
        Public Property Name As String
        Public Property RefersTo As String

        Public Sub Delete()
            Book.NameList.Remove(Me)
        End Sub
    End Class

    Public Class Names
        Inherits Coll(Of Name)
    End Class

    Public Class WorksheetFunction
        ' Counts non-empty cells by walking the stored cells, and other non-empty arguments.
        Public Function CountA(ParamArray Args() As Object) As Double
            Dim n = 0.0
            For Each arg In Args
                Dim rng = TryCast(arg, Range)
                If rng Is Nothing AndAlso arg IsNot Nothing Then n += 1
                If rng Is Nothing Then Continue For
                For Each area In rng.Rects
                    n += rng.Sheet.Keys(area).LongCount(Function(k) rng.Sheet.StoredCells(k).Value IsNot Nothing OrElse rng.Sheet.StoredCells(k).Formula IsNot Nothing)
                Next
            Next
            Return n
        End Function

        ' Capitalises every letter that follows a non-letter and lowers the others.
        Public Function Proper(Arg1 As Object) As String
            Dim result As New System.Text.StringBuilder, prev = False
            For Each ch In CStr(Arg1)
                result.Append(If(prev, Char.ToLower(ch), Char.ToUpper(ch)))
                prev = Char.IsLetter(ch)
            Next
            Return result.ToString()
        End Function

        Public Function Substitute(Arg1 As Object, Arg2 As Object, Arg3 As Object) As String
            ' This stub has no instance argument, so every occurrence is replaced. An empty Arg2
            ' makes String.Replace throw, whereas Excel's SUBSTITUTE returns the text unchanged.
            Return CStr(Arg1).Replace(CStr(Arg2), CStr(Arg3))
        End Function
    End Class

End Namespace
