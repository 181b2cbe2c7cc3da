' The host example: it does Excel's and the VSTO runtime's part for the add-in, with the Excel
' stand-in in stubs/. OpenXLHost <workbook file> <selection address> <button id> [<button id> ...]
Imports System.Xml.Linq
Imports Microsoft.Office.Core
Imports Microsoft.VisualStudio.Tools.Office
Imports Excel = Microsoft.Office.Interop.Excel

Public Module Host

    Public Function Main(ByVal args() As String) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: OpenXLHost <workbook file> <selection address> <button id> [<button id> ...]")
            Return 2
        End If
        Dim app As New Excel.Application
        OpenWorkbook(app, args(0), args(1))
        Dim addIn As IOfficeEntryPoint = StartAddIn(app)
        Dim ribbon As Ribbon = LoadRibbon(addIn)
        For Each id As String In args.Skip(2)
            ribbon.Click(id)
        Next
        ' frm_InsertText is modeless: it works until the user closes it.
        If Windows.Forms.Application.OpenForms.Count > 0 Then Windows.Forms.Application.Run(Windows.Forms.Application.OpenForms(0))
        addIn.OnShutdown()
        PrintWorkbook(app)
        Return 0
    End Function

    ''' <summary>
    ''' Opens the workbook and selects the address on its active sheet.
    ''' </summary>
    Public Sub OpenWorkbook(ByVal app As Excel.Application, ByVal file As String, ByVal address As String)
        app.Workbooks.Open(file)
        app.ActiveSheet.Range(address).Select()
    End Sub

    ''' <summary>
    ''' Runs the VSTO runtime's start sequence on a new ThisAddIn, handing it the Excel Application.
    ''' </summary>
    Public Function StartAddIn(ByVal app As Excel.Application) As IOfficeEntryPoint
        Dim addIn As IOfficeEntryPoint = New Open_XL.ThisAddIn()
        addIn.Initialize(New HostContext(app))
        addIn.InitializeDataBindings()
        addIn.FinishInitialization()
        Return addIn
    End Function

    ''' <summary>
    ''' Asks the add-in for its ribbon, reads the ribbon XML and calls its onLoad callback.
    ''' </summary>
    Public Function LoadRibbon(ByVal addIn As IOfficeEntryPoint) As Ribbon
        Dim ribbon As New Ribbon
        ribbon.Callbacks = addIn.RequestService(GetType(IRibbonExtensibility).GUID)
        ribbon.Xml = XDocument.Parse(ribbon.Callbacks.GetCustomUI("Microsoft.Excel.Workbook"))
        ribbon.Invoke(ribbon.Xml.Root.Attribute("onLoad").Value, New RibbonUI)
        Return ribbon
    End Function

    Public Sub PrintWorkbook(ByVal app As Excel.Application)
        If app.ActiveWorkbook Is Nothing Then
            Console.WriteLine("No workbook is open.")
            Return
        End If
        Dim file As String = IO.Path.GetTempFileName()
        app.ActiveWorkbook.SaveCopyAs(file)
        Console.WriteLine(IO.File.ReadAllText(file))
        IO.File.Delete(file)
        Console.WriteLine("Active sheet: " & app.ActiveSheet.Name)
        If TypeOf app.Selection Is Excel.Range Then Console.WriteLine("Selection: " & app.Selection.Address(False, False))
    End Sub

    Public Class Ribbon
        Public Callbacks As IRibbonExtensibility
        Public Xml As XDocument

        ''' <summary>
        ''' Finds the button in the ribbon XML and calls its onAction method by name, as Office does.
        ''' An unknown id, or an error that the callback raises, is printed and the run goes on.
        ''' </summary>
        Public Sub Click(ByVal id As String)
            Dim button As XElement = Xml.Descendants().FirstOrDefault(Function(e) e.Name.LocalName = "button" AndAlso CStr(e.Attribute("id")) = id)
            If button Is Nothing Then
                Console.WriteLine("No button " & id & " in the ribbon.")
            Else
                Invoke(button.Attribute("onAction").Value, New RibbonControl(id))
            End If
        End Sub

        Friend Sub Invoke(ByVal method As String, ByVal argument As Object)
            Try
                Callbacks.GetType().GetMethod(method).Invoke(Callbacks, New Object() {argument})
            Catch ex As Reflection.TargetInvocationException
                Console.WriteLine("Open XL: " & ex.InnerException.Message)
            End Try
        End Sub
    End Class

    Private Class HostContext
        Implements IServiceProvider

        Private ReadOnly app As Excel.Application

        Public Sub New(ByVal app As Excel.Application)
            Me.app = app
        End Sub

        Public Function GetService(ByVal serviceType As Type) As Object Implements IServiceProvider.GetService
            Return If(serviceType Is GetType(Excel.Application), app, Nothing)
        End Function
    End Class

    Private Class RibbonUI
        Implements IRibbonUI
    End Class

    Private Class RibbonControl
        Implements IRibbonControl

        Private ReadOnly controlId As String

        Public Sub New(ByVal id As String)
            controlId = id
        End Sub

        Public ReadOnly Property Id() As String Implements IRibbonControl.Id
            Get
                Return controlId
            End Get
        End Property
    End Class

End Module
