' Stand-in for Microsoft Word's object model (interop), which can't be had here: a document is a list
' of paragraphs, Range.Paste inserts the cells that the Excel stand-in copied as tab-separated rows,
' a page break is a paragraph holding Chr(12), and showing Word prints the active document's text.
Namespace Microsoft.Office.Interop.Word

    Public Enum WdCollapseDirection
        wdCollapseEnd = 0
        wdCollapseStart = 1
    End Enum

    Public Enum WdBreakType
        wdPageBreak = 7
    End Enum

    Public Enum WdSpecialPane
        wdPaneNone = 0
    End Enum

    Public Enum WdViewType
        wdNormalView = 1
        wdPrintView = 3
    End Enum

    Public Class Application
        Public ReadOnly Property Documents() As New Documents
        Public ReadOnly Property ActiveWindow() As New Window

        Private shown As Boolean

        ''' <summary>
        ''' Showing Word prints its last document, page breaks shown as Word's normal view does.
        ''' </summary>
        Public Property Visible() As Boolean
            Get
                Return shown
            End Get
            Set(ByVal value As Boolean)
                shown = value
                If value AndAlso Documents.Last IsNot Nothing Then
                    For Each p As String In Documents.Last.Lines
                        Console.WriteLine(If(p = Chr(12), "----- Page Break -----", p))
                    Next
                End If
            End Set
        End Property
    End Class

    Public Class Documents
        Friend Last As Document

        Public Function Add() As Document
            Last = New Document
            Return Last
        End Function
    End Class

    Public Class Window
        Public ReadOnly Property View() As New View
        Public ReadOnly Property ActivePane() As New Pane
    End Class

    Public Class Pane
        Public ReadOnly Property View() As New View
    End Class

    Public Class View
        Public Property SplitSpecial() As WdSpecialPane = WdSpecialPane.wdPaneNone
        Public Property Type() As WdViewType = WdViewType.wdPrintView
    End Class

    Public Class Document
        ' A new document holds one empty paragraph.
        Friend Lines As New List(Of String) From {""}

        Public ReadOnly Property Paragraphs() As Paragraphs
            Get
                Return New Paragraphs(Me)
            End Get
        End Property
    End Class

    Public Class Paragraphs
        Private ReadOnly doc As Document

        Friend Sub New(ByVal doc As Document)
            Me.doc = doc
        End Sub

        Public ReadOnly Property Count() As Integer
            Get
                Return doc.Lines.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal Index As Integer) As Paragraph
            Get
                Return New Paragraph(New Range(doc, Index - 1, Index - 1))
            End Get
        End Property
    End Class

    Public Class Paragraph
        Public ReadOnly Property Range() As Range

        Friend Sub New(ByVal range As Range)
            Me.Range = range
        End Sub
    End Class

    ''' <summary>
    ''' The paragraphs first to last (0-based) of a document; collapsed to its end, the point after the last one.
    ''' </summary>
    Public Class Range
        Private ReadOnly doc As Document
        Private first, last As Integer
        Private atEnd As Boolean

        Friend Sub New(ByVal doc As Document, ByVal first As Integer, ByVal last As Integer)
            Me.doc = doc
            Me.first = first
            Me.last = last
        End Sub

        Public Property Text() As String
            Get
                Return String.Join(vbCr, doc.Lines.GetRange(first, last - first + 1))
            End Get
            Set(ByVal value As String)
                Replace(value.Split(CChar(vbCr)))
            End Set
        End Property

        Private Sub Replace(ByVal lines As IList(Of String))
            doc.Lines.RemoveRange(first, last - first + 1)
            doc.Lines.InsertRange(first, lines)
            last = first + lines.Count - 1
        End Sub

        Public Sub InsertParagraphAfter()
            doc.Lines.Insert(last + 1, "")
            last += 1
        End Sub

        Public Sub InsertParagraphBefore()
            doc.Lines.Insert(first, "")
            last += 1
        End Sub

        ''' <summary>
        ''' Pastes the cells that Excel copied, one paragraph a row, cells separated by tabs.
        ''' </summary>
        Public Sub Paste()
            Replace(Microsoft.Office.Interop.Excel.Application.CopiedText.Split(New String() {vbCrLf}, StringSplitOptions.None))
        End Sub

        Public Sub Collapse(Optional ByVal Direction As WdCollapseDirection = WdCollapseDirection.wdCollapseStart)
            atEnd = (Direction = WdCollapseDirection.wdCollapseEnd)
            If atEnd Then first = last Else last = first
        End Sub

        Public Sub InsertBreak(Optional ByVal Type As WdBreakType = WdBreakType.wdPageBreak)
            doc.Lines.Insert(If(atEnd, last + 1, first), Chr(12))
        End Sub
    End Class

End Namespace
