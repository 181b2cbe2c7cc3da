' Stand-in for the VBA editor's object model (Microsoft.Vbe.Interop), which can't be had here: a
' workbook's VBA components with their code lines, kept in the Excel stand-in's in-memory workbook.
Namespace Microsoft.Vbe.Interop

    Public Enum vbext_ComponentType
        vbext_ct_StdModule = 1
        vbext_ct_ClassModule = 2
        vbext_ct_MSForm = 3
        vbext_ct_ActiveXDesigner = 11
        vbext_ct_Document = 100
    End Enum

    Public Class VBProject
        Public ReadOnly Property VBComponents As New VBComponents
    End Class

    Public Class VBComponents
        Inherits Microsoft.Office.Interop.Excel.Coll(Of VBComponent)

        ' Sheet and workbook modules can't be removed.
        Public Sub Remove(VBComponent As VBComponent)
            If VBComponent.Type = vbext_ComponentType.vbext_ct_Document Then Throw New System.Runtime.InteropServices.COMException("Invalid procedure call or argument")
            ItemList.Remove(VBComponent)
        End Sub
    End Class

    Public Class VBComponent
        Public Property Name As String
        Public Property [Type] As vbext_ComponentType
        Public ReadOnly Property CodeModule As New CodeModule
    End Class

    Public Class CodeModule
        Friend Lines As New List(Of String)

        Public ReadOnly Property CountOfLines As Integer
            Get
                Return Lines.Count
            End Get
        End Property

        Public Sub DeleteLines(StartLine As Integer, Optional Count As Integer = 1)
            Lines.RemoveRange(StartLine - 1, Count)
        End Sub
    End Class

End Namespace
