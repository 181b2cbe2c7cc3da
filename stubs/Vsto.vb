' Stand-in for the Visual Studio Tools for Office runtime, which can't be had here: just what
' ThisAddIn.vb and Globals.vb override and call. The host example plays the runtime's part: it
' drives an add-in through IOfficeEntryPoint and hands in the host's objects as an IServiceProvider.
Namespace Microsoft.VisualStudio.Tools.Office

    ''' <summary>
    ''' What the runtime calls on an add-in, in this order: Initialize, InitializeDataBindings,
    ''' FinishInitialization, RequestService for each service that Office asks for, OnShutdown.
    ''' </summary>
    Public Interface IOfficeEntryPoint
        Sub Initialize(ByVal hostContext As IServiceProvider)
        Sub InitializeDataBindings()
        Sub FinishInitialization()
        Function RequestService(ByVal serviceGuid As Guid) As Object
        Sub OnShutdown()
    End Interface

End Namespace

Namespace Microsoft.VisualStudio.Tools.Applications.Runtime

    <AttributeUsage(AttributeTargets.Class)> _
    Public NotInheritable Class StartupObjectAttribute
        Inherits Attribute

        Public Sub New(ByVal index As Integer)
        End Sub
    End Class

End Namespace

Namespace Microsoft.Office.Tools

    ''' <summary>
    ''' The cached data of a document; an add-in has none, so AddIn.DataHost is Nothing.
    ''' </summary>
    Public Interface ICachedDataHost
        ReadOnly Property IsCacheInitialized() As Boolean
        Sub FillCachedData(ByVal hostItem As Object)
        Sub StartCaching(ByVal hostItem As Object, ByVal memberName As String)
        Sub StopCaching(ByVal hostItem As Object, ByVal memberName As String)
        Function IsCached(ByVal hostItem As Object, ByVal memberName As String) As Boolean
        Function NeedsFill(ByVal hostItem As Object, ByVal memberName As String) As Boolean
    End Interface

    Public MustInherit Class AddIn
        Implements Microsoft.VisualStudio.Tools.Office.IOfficeEntryPoint

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        Private context As IServiceProvider

        Protected Sub New(ByVal primaryCookie As String, ByVal identifier As String)
        End Sub

        Protected ReadOnly Property HostContext() As IServiceProvider
            Get
                Return context
            End Get
        End Property

        Protected ReadOnly Property ItemProvider() As IServiceProvider
            Get
                Return context
            End Get
        End Property

        Protected ReadOnly Property DataHost() As ICachedDataHost
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>
        ''' Returns the host's object of the given type, as the host handed it in.
        ''' </summary>
        Protected Function GetHostItem(Of T)(ByVal type As Type, ByVal cookie As String) As T
            Return CType(context.GetService(type), T)
        End Function

        Public Sub BeginInit()
        End Sub

        Public Sub EndInit()
        End Sub

        Protected Overridable Sub Initialize()
        End Sub

        Protected Overridable Sub InitializeDataBindings()
        End Sub

        Protected Overridable Sub FinishInitialization()
        End Sub

        Protected Overridable Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Function RequestService(ByVal serviceGuid As Guid) As Object
            Return Nothing
        End Function

        Private Sub EntryInitialize(ByVal hostContext As IServiceProvider) Implements Microsoft.VisualStudio.Tools.Office.IOfficeEntryPoint.Initialize
            context = hostContext
            Initialize()
        End Sub

        Private Sub EntryInitializeDataBindings() Implements Microsoft.VisualStudio.Tools.Office.IOfficeEntryPoint.InitializeDataBindings
            InitializeDataBindings()
        End Sub

        Private Sub EntryFinishInitialization() Implements Microsoft.VisualStudio.Tools.Office.IOfficeEntryPoint.FinishInitialization
            FinishInitialization()
        End Sub

        Private Function EntryRequestService(ByVal serviceGuid As Guid) As Object Implements Microsoft.VisualStudio.Tools.Office.IOfficeEntryPoint.RequestService
            Return RequestService(serviceGuid)
        End Function

        Private Sub EntryOnShutdown() Implements Microsoft.VisualStudio.Tools.Office.IOfficeEntryPoint.OnShutdown
            OnShutdown()
        End Sub
    End Class

    ''' <summary>
    ''' The add-in's task panes. This add-in shows none, so there is nothing to set up or dispose.
    ''' </summary>
    Public Class CustomTaskPaneCollection
        Public Sub New(ByVal itemProvider As IServiceProvider, ByVal hostContext As IServiceProvider, ByVal primaryCookie As String, ByVal container As Object, ByVal identifier As String)
        End Sub

        Public Sub BeginInit()
        End Sub

        Public Sub EndInit()
        End Sub

        Public Sub Dispose()
        End Sub
    End Class

End Namespace

Namespace Microsoft.Office.Tools.Ribbon

    ''' <summary>
    ''' The ribbons made with the ribbon designer; this add-in has none (its ribbon is XML).
    ''' </summary>
    Public Class RibbonReadOnlyCollection
    End Class

End Namespace
