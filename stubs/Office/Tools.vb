' Stand-in for the Office add-in runtime (Microsoft.Office.Tools, Microsoft.Office.Tools.Outlook and
' Microsoft.VisualStudio.Tools.Applications.Runtime): the add-in base class, its factory and task panes,
' and AddInRuntime, through which the host program loads and unloads an add-in the way the runtime does.
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Office.Core

Namespace Microsoft.Office.Tools

    Public MustInherit Class AddInBase
        Private ReadOnly factory As Factory
        Private ReadOnly services As IServiceProvider
        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        Protected Sub New(factory As Factory, serviceProvider As IServiceProvider, primaryCookie As String, identifier As String)
            Me.factory = factory
            services = serviceProvider
        End Sub

        ''' <summary>Host side: what CreateRibbonExtensibilityObject returned when the add-in was loaded.</summary>
        Public ReadOnly Property RuntimeRibbon As IRibbonExtensibility

        ''' <summary>Host side: the task panes the add-in made through its factory.</summary>
        Public ReadOnly Property RuntimeTaskPanes As CustomTaskPaneCollection
            Get
                Return factory.TaskPanes
            End Get
        End Property

        ''' <summary>No cached data host here: Nothing.</summary>
        Protected ReadOnly Property DataHost As Object

        Protected Overridable Sub Initialize()
        End Sub

        Protected Overridable Sub InitializeDataBindings()
        End Sub

        Protected Overridable Sub FinishInitialization()
        End Sub

        Protected Overridable Function CreateRibbonExtensibilityObject() As IRibbonExtensibility
            Return Nothing
        End Function

        Protected Overridable Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Protected Overridable Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub

        ''' <summary>The host object of the given type (here: the running Outlook Application).</summary>
        Protected Function GetHostItem(Of T)(type As Type, primaryCookie As String) As T
            Return CType(services.GetService(type), T)
        End Function

        Protected Sub BeginInit()
        End Sub

        Protected Sub EndInit()
        End Sub

        Friend Sub Load()
            Initialize()
            _RuntimeRibbon = CreateRibbonExtensibilityObject()
            InitializeDataBindings()
            FinishInitialization()
        End Sub

        Friend Sub Unload()
            OnShutdown()
        End Sub
    End Class

    Public Class Factory
        Friend TaskPanes As CustomTaskPaneCollection

        Public Function CreateCustomTaskPaneCollection(serviceProvider As IServiceProvider, hostItemProvider As Object, primaryCookie As String, identifier As String, containerComponent As Object) As CustomTaskPaneCollection
            TaskPanes = New CustomTaskPaneCollection()
            Return TaskPanes
        End Function
    End Class

    ''' <summary>The add-in's task panes; the host shows each one it is told of by PaneAdded.</summary>
    Public Class CustomTaskPaneCollection
        Inherits HostCollection(Of CustomTaskPane)
        Public Event PaneAdded(pane As CustomTaskPane)

        Public Function Add(control As UserControl, title As String) As CustomTaskPane
            Dim pane As New CustomTaskPane(control, title)
            List.Add(pane)
            RaiseEvent PaneAdded(pane)
            Return pane
        End Function

        Public Sub BeginInit()
        End Sub

        Public Sub EndInit()
        End Sub

        ''' <summary>Hides and drops every pane.</summary>
        Public Sub Dispose()
            For Each pane In List
                pane.Visible = False
            Next
            List.Clear()
        End Sub
    End Class

    Public Class CustomTaskPane
        Private shown As Boolean
        Public ReadOnly Property Control As UserControl
        Public ReadOnly Property Title As String
        Public Property Width As Integer
        Public Event VisibleChanged As EventHandler

        Friend Sub New(control As UserControl, title As String)
            Me.Control = control
            Me.Title = title
            Width = control.Width
        End Sub

        Public Property Visible As Boolean
            Get
                Return shown
            End Get
            Set(value As Boolean)
                If value = shown Then Return
                shown = value
                RaiseEvent VisibleChanged(Me, EventArgs.Empty)
            End Set
        End Property
    End Class

End Namespace

Namespace Microsoft.Office.Tools.Outlook

    Public Class Factory
        Inherits Global.Microsoft.Office.Tools.Factory
    End Class

    Public MustInherit Class OutlookAddInBase
        Inherits AddInBase

        Protected Sub New(factory As Factory, serviceProvider As IServiceProvider, primaryCookie As String, identifier As String)
            MyBase.New(factory, serviceProvider, primaryCookie, identifier)
        End Sub
    End Class

End Namespace

Namespace Microsoft.VisualStudio.Tools.Applications.Runtime

    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class StartupObjectAttribute
        Inherits Attribute

        Public Sub New(order As Integer)
        End Sub
    End Class

    Public NotInheritable Class AddInRuntime

        ''' <summary>Host side: creates the add-in class of the assembly (the one marked StartupObject) with a
        ''' new factory, initializes it, asks it for its ribbon, finishes its initialization (its Startup),
        ''' then raises the host's Startup.</summary>
        Public Shared Function Load(addinAssembly As Assembly, host As Global.Microsoft.Office.Interop.Outlook.Application) As Global.Microsoft.Office.Tools.Outlook.OutlookAddInBase
            Dim addinType = addinAssembly.GetTypes().First(Function(t) t.IsDefined(GetType(StartupObjectAttribute), False))
            Dim addin = CType(Activator.CreateInstance(addinType, New Global.Microsoft.Office.Tools.Outlook.Factory(), New HostServices(host)), Global.Microsoft.Office.Tools.Outlook.OutlookAddInBase)
            addin.Load()
            host.RaiseStartup()
            Return addin
        End Function

        ''' <summary>Host side: shuts the add-in down (its Shutdown).</summary>
        Public Shared Sub Unload(addin As Global.Microsoft.Office.Tools.AddInBase)
            addin.Unload()
        End Sub

        ''' <summary>What the runtime offers the add-in: the host's application object.</summary>
        Private Class HostServices
            Implements IServiceProvider
            Private ReadOnly host As Object

            Public Sub New(host As Object)
                Me.host = host
            End Sub

            Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
                Return If(serviceType.IsInstanceOfType(host), host, Nothing)
            End Function
        End Class
    End Class

End Namespace
