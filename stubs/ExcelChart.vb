' Stand-in for Microsoft Excel's object model (interop), which can't be had here: charts (embedded
' or chart sheets of the in-memory workbook, kept as name and size only), pasted pictures and pivot tables.
Namespace Microsoft.Office.Interop.Excel

    Public Class Chart
        Inherits SheetBase
        Friend Obj As ChartObject, Lf As Double, Tp As Double, W As Double = 360, H As Double = 216

        ' Its ChartObject, or the workbook for a chart sheet.
        Public ReadOnly Property Parent As Object
            Get
                Return If(Obj, CObj(Wb))
            End Get
        End Property

        Public ReadOnly Property ChartArea As ChartArea
            Get
                Return New ChartArea With {.C = Me}
            End Get
        End Property

        ' What a chart shows is not kept, so pasting into it only needs something on the clipboard.
        Public Sub Paste(Optional Type As Object = Nothing)
            If Wb.App.Clip Is Nothing Then Throw Fail("Paste method of Chart class failed")
        End Sub

        ' Writes a blank GIF of the chart's size: Excel's chart renderer is not rebuilt.
        Public Function Export(Filename As String, Optional FilterName As Object = Nothing) As Boolean
            Using b As New Drawing.Bitmap(Math.Max(1, CInt(W)), Math.Max(1, CInt(H))), g = Drawing.Graphics.FromImage(b), f = IO.File.Create(Filename)
                g.Clear(Drawing.Color.White)
                b.Save(f, Drawing.Imaging.ImageFormat.Gif)
            End Using
            Return True
        End Function

        ' Moves the chart to a new chart sheet before the active sheet; that sheet becomes active.
        Public Function Location(Where As XlChartLocation, Optional Name As Object = Nothing) As Chart
            If Where <> XlChartLocation.xlLocationAsNewSheet Then Throw Fail("Location method of Chart class failed")
            If Obj IsNot Nothing Then Obj.Delete()
            Obj = Nothing
            Me.Name = If(Name Is Nothing, "Chart" & (Wb.L.Count + 1), CStr(Name))
            Wb.L.Insert(Math.Max(0, Wb.L.IndexOf(Wb.Act)), Me)
            Activate()
            Return Me
        End Function

        Public Overrides Sub Delete()
            If Obj IsNot Nothing Then Obj.Delete() Else MyBase.Delete()
        End Sub
    End Class

    Public Class ChartArea
        Friend C As Chart

        Public Sub Copy()
            C.Wb.App.Clip = New Clip With {.Chart = C, .PW = C.W, .PH = C.H}
        End Sub
    End Class

    Public Class ChartObject
        Friend Ws As Worksheet
        Public Property Name As String
        Public Property Chart As Chart

        Public Sub Delete()
            Ws.Charts.Remove(Me)
            If Ws.Obj Is Me Then Ws.Obj = Nothing
        End Sub
    End Class

    Public Class ChartObjects
        Inherits Coll(Of ChartObject)
        Friend Ws As Worksheet

        Public Function Add(Left As Double, Top As Double, Width As Double, Height As Double) As ChartObject
            Dim n = L.Count + 1
            Do While L.Exists(Function(o) o.Name = "Chart " & n)
                n += 1
            Loop
            Dim c As New Chart With {.Wb = Ws.Wb, .Lf = Left, .Tp = Top, .W = Width, .H = Height}
            c.Obj = New ChartObject With {.Ws = Ws, .Name = "Chart " & n, .Chart = c}
            L.Add(c.Obj)
            Return c.Obj
        End Function

        Public Sub Delete()
            For Each o In L.ToList()
                o.Delete()
            Next
        End Sub
    End Class

    Public Class Picture
        Friend Ws As Worksheet
        Public Property Width As Double
        Public Property Height As Double

        Public Sub CopyPicture(Optional Appearance As Object = Nothing, Optional Format As Object = Nothing)
            Ws.Wb.App.Clip = New Clip With {.PW = Width, .PH = Height}
        End Sub

        Public Sub Delete()
            If Ws.Obj Is Me Then Ws.Obj = Nothing
        End Sub
    End Class

    Public Class PivotTable
        Friend Ws As Worksheet, Rc As Rect
        Public Property Name As String

        Public ReadOnly Property TableRange1 As Range
            Get
                Return New Range(Ws, Rc)
            End Get
        End Property

        Public Sub PivotSelect(Name As String, Optional Mode As XlPTSelectionMode = XlPTSelectionMode.xlDataAndLabel, Optional UseStandardName As Object = Nothing)
            TableRange1.Select()
        End Sub
    End Class

    Public Class PivotTables
        Inherits Coll(Of PivotTable)
    End Class

End Namespace
