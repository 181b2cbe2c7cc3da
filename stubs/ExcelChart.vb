' Stand-in for Microsoft Excel's object model (interop), which can't be had here: charts (embedded
' or chart sheets of the in-memory workbook, kept as name and size only), pasted pictures and pivot tables.
Namespace Microsoft.Office.Interop.Excel

    Public Class Chart
        Inherits SheetBase
        Friend Owner As ChartObject, Left As Double, Top As Double, Width As Double = 360, Height As Double = 216

        ' Its ChartObject, or the workbook for a chart sheet.
        Public ReadOnly Property Parent As Object
            Get
                Return If(Owner, CObj(Book))
            End Get
        End Property

        Public ReadOnly Property ChartArea As ChartArea
            Get
                Return New ChartArea With {.Chart = Me}
            End Get
        End Property

        ' What a chart shows is not kept, so pasting into it only needs something on the clipboard.
        Public Sub Paste(Optional Type As Object = Nothing)
            If Book.App.Clipboard Is Nothing Then Throw Fail("Paste method of Chart class failed")
        End Sub

        ' Writes a blank GIF of the chart's size: Excel's chart renderer is not rebuilt.
        Public Function Export(Filename As String, Optional FilterName As Object = Nothing) As Boolean
            Using bitmap As New Drawing.Bitmap(Math.Max(1, CInt(Width)), Math.Max(1, CInt(Height))), graphics = Drawing.Graphics.FromImage(bitmap), file = IO.File.Create(Filename)
                graphics.Clear(Drawing.Color.White)
                bitmap.Save(file, Drawing.Imaging.ImageFormat.Gif)
            End Using
            Return True
        End Function

        ' Moves the chart to a new chart sheet before the active sheet; that sheet becomes active.
        Public Function Location(Where As XlChartLocation, Optional Name As Object = Nothing) As Chart
            ' Excel also takes xlLocationAsObject to embed the chart on a worksheet, but this stub
            ' throws for any location other than a new sheet.
            If Where <> XlChartLocation.xlLocationAsNewSheet Then Throw Fail("Location method of Chart class failed")
            If Owner IsNot Nothing Then Owner.Delete()
            Owner = Nothing
            Me.Name = If(Name Is Nothing, "Chart" & (Book.SheetList.Count + 1), CStr(Name))
            Book.SheetList.Insert(Math.Max(0, Book.SheetList.IndexOf(Book.CurrentSheet)), Me)
            Activate()
            Return Me
        End Function

        Public Overrides Sub Delete()
            If Owner IsNot Nothing Then Owner.Delete() Else MyBase.Delete()
        End Sub
    End Class

    Public Class ChartArea
        Friend Chart As Chart

        Public Sub Copy()
            Chart.Book.App.Clipboard = New Clip With {.Chart = Chart, .PictureWidth = Chart.Width, .PictureHeight = Chart.Height}
        End Sub
    End Class

    Public Class ChartObject
        Friend Sheet As Worksheet
        Public Property Name As String
        Public Property Chart As Chart

        Public Sub Delete()
            Sheet.Charts.Remove(Me)
            If Sheet.SelectedObject Is Me Then Sheet.SelectedObject = Nothing
        End Sub
    End Class

    Public Class ChartObjects
        Inherits Coll(Of ChartObject)
        Friend Sheet As Worksheet

        Public Function Add(Left As Double, Top As Double, Width As Double, Height As Double) As ChartObject
            Dim n = ItemList.Count + 1
            Do While ItemList.Exists(Function(o) o.Name = "Chart " & n)
                n += 1
            Loop
            Dim newChart As New Chart With {.Book = Sheet.Book, .Left = Left, .Top = Top, .Width = Width, .Height = Height}
            newChart.Owner = New ChartObject With {.Sheet = Sheet, .Name = "Chart " & n, .Chart = newChart}
            ItemList.Add(newChart.Owner)
            Return newChart.Owner
        End Function

        Public Sub Delete()
            For Each o In ItemList.ToList()
                o.Delete()
            Next
        End Sub
    End Class

    Public Class Picture
        Friend Sheet As Worksheet
        Public Property Width As Double
        Public Property Height As Double

        ''' <summary>
        ''' Appearance and Format are ignored and only the picture's size goes on the clipboard,
        ''' whereas Excel copies the image.
        ''' </summary>
        Public Sub CopyPicture(Optional Appearance As Object = Nothing, Optional Format As Object = Nothing)
            Sheet.Book.App.Clipboard = New Clip With {.PictureWidth = Width, .PictureHeight = Height}
        End Sub

        ''' <summary>
        ''' Excel removes the picture, but this stub only clears the selection.
        ''' </summary>
        Public Sub Delete()
            If Sheet.SelectedObject Is Me Then Sheet.SelectedObject = Nothing
        End Sub
    End Class

    Public Class PivotTable
        Friend Sheet As Worksheet, Area As Rect
        Public Property Name As String

        Public ReadOnly Property TableRange1 As Range
            Get
                Return New Range(Sheet, Area)
            End Get
        End Property

        ''' <summary>
        ''' Name, Mode and UseStandardName are ignored and the whole table is selected, whereas
        ''' Excel selects only the part that Name names.
        ''' </summary>
        Public Sub PivotSelect(Name As String, Optional Mode As XlPTSelectionMode = XlPTSelectionMode.xlDataAndLabel, Optional UseStandardName As Object = Nothing)
            TableRange1.Select()
        End Sub
    End Class

    Public Class PivotTables
        Inherits Coll(Of PivotTable)
    End Class

End Namespace
