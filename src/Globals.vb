''' <summary>
''' Holds shared references for the add-in: one ThisAddIn instance that can be set only once, and a
''' ribbon collection created on first read. The private constructor blocks instances, so all access
''' goes through the shared properties.
''' </summary>
<System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "9.0.0.0")> _
<System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend NotInheritable Class Globals

    Private Shared _ThisAddIn As Open_XL.ThisAddIn

    Private Shared _ThisRibbonCollection As ThisRibbonCollection

    Private Sub New()

    End Sub

    Friend Shared Property ThisAddIn() As Open_XL.ThisAddIn
        Get
            Return _ThisAddIn
        End Get
        Set(ByVal value As Open_XL.ThisAddIn)
            ' Only the first non-Nothing value is kept; any later set throws
            ' NotSupportedException, even if it passes the same instance.
            If (_ThisAddIn Is Nothing) Then
                _ThisAddIn = value
            Else
                Throw New System.NotSupportedException()
            End If
        End Set
    End Property

    Friend Shared ReadOnly Property Ribbons() As ThisRibbonCollection
        Get
            ' Created lazily on the first read and reused on every later read.
            If (_ThisRibbonCollection Is Nothing) Then
                _ThisRibbonCollection = New ThisRibbonCollection
            End If
            Return _ThisRibbonCollection
        End Get
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Tools.Office.ProgrammingModel.dll", "9.0.0.0")> _
<System.Diagnostics.DebuggerNonUserCodeAttribute()> _
Friend NotInheritable Class ThisRibbonCollection
    Inherits Microsoft.Office.Tools.Ribbon.RibbonReadOnlyCollection

    <System.Diagnostics.DebuggerNonUserCodeAttribute()> _
    Public Sub New()

    End Sub

End Class
