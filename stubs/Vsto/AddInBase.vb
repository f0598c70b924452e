' Stand-in for the VSTO runtime: AddInBase, its init order and events, the StartupObject attribute.
Namespace Microsoft.VisualStudio.Tools.Applications.Runtime
    ''' <summary>Marks the add-in class the loader creates.</summary>
    <AttributeUsage(AttributeTargets.Class)>
    Public NotInheritable Class StartupObjectAttribute
        Inherits Attribute
        Public ReadOnly Property Id As Integer
        Public Sub New(id As Integer)
            Me.Id = id
        End Sub
    End Class

    ''' <summary>The document data cache; an application-level add-in has none (DataHost is Nothing).</summary>
    Public Interface IDataHost
        ReadOnly Property IsCacheInitialized As Boolean
        Sub FillCachedData(hostItem As Object)
        Sub StartCaching(hostItem As Object, memberName As String)
        Sub StopCaching(hostItem As Object, memberName As String)
        Function IsCached(hostItem As Object, memberName As String) As Boolean
        Function NeedsFill(hostItem As Object, memberName As String) As Boolean
    End Interface
End Namespace

Namespace Microsoft.Office.Tools
    Public MustInherit Class AddInBase
        Private ReadOnly _serviceProvider As IServiceProvider

        Public Event Startup As EventHandler
        Public Event Shutdown As EventHandler

        Protected Sub New(factory As Global.Microsoft.Office.Tools.Excel.ApplicationFactory, serviceProvider As IServiceProvider, primaryCookie As String, identifier As String)
            _serviceProvider = serviceProvider
        End Sub

        ''' <summary>Asks the host (through the service provider) for its object, e.g. the Excel Application.</summary>
        Protected Function GetHostItem(Of T)(type As Type, primaryCookie As String) As T
            Return CType(_serviceProvider.GetService(type), T)
        End Function

        Protected ReadOnly Property DataHost As Global.Microsoft.VisualStudio.Tools.Applications.Runtime.IDataHost
            Get
                Return Nothing
            End Get
        End Property

        Protected Sub BeginInit()
        End Sub

        Protected Sub EndInit()
        End Sub

        ' Called by AddInLoader in VSTO's order: Initialize, InitializeDataBindings, (ribbons), FinishInitialization.
        Protected Friend Overridable Sub Initialize()
        End Sub

        Protected Friend Overridable Sub InitializeDataBindings()
        End Sub

        Protected Friend Overridable Sub FinishInitialization()
            OnStartup()
        End Sub

        Protected Overridable Sub OnStartup()
            RaiseEvent Startup(Me, EventArgs.Empty)
        End Sub

        Protected Friend Overridable Sub OnShutdown()
            RaiseEvent Shutdown(Me, EventArgs.Empty)
        End Sub
    End Class
End Namespace
