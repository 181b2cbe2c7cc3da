' Stand-in for the ribbon interfaces of Microsoft Office's shared library (Microsoft.Office.Core),
' which can't be had here: just the members that the add-in and the host example use. Office (here
' the host example) hands in the IRibbonUI and IRibbonControl objects.
Namespace Microsoft.Office.Core

    Public Interface IRibbonExtensibility
        Function GetCustomUI(ByVal RibbonID As String) As String
    End Interface

    Public Interface IRibbonUI
    End Interface

    Public Interface IRibbonControl
        ReadOnly Property Id() As String
    End Interface

End Namespace
