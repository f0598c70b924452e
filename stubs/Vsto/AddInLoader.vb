' Stand-in for the VSTO runtime: the loader that Office's VSTO host runs for an add-in.
Imports System.Reflection
Imports Microsoft.Office.Tools.Ribbon

Namespace Microsoft.Office.Tools
    ''' <summary>
    ''' Starts an add-in as VSTO does. Start(assembly or path, application): creates the class marked
    ''' StartupObject with (factory, serviceProvider), runs Initialize and InitializeDataBindings,
    ''' creates every RibbonBase class of the assembly, runs FinishInitialization (Startup), then
    ''' raises each ribbon's Load. Shutdown() raises the add-in's Shutdown.
    ''' </summary>
    Public NotInheritable Class AddInLoader
        Public ReadOnly Property AddIn As AddInBase
        Public ReadOnly Property Factory As Global.Microsoft.Office.Tools.Excel.ApplicationFactory

        Private Sub New(addIn As AddInBase, factory As Global.Microsoft.Office.Tools.Excel.ApplicationFactory)
            Me.AddIn = addIn
            Me.Factory = factory
        End Sub

        Public Shared Function Start(addInPath As String, application As Object) As AddInLoader
            Return Start(Assembly.LoadFrom(addInPath), application)
        End Function

        Public Shared Function Start(addInAssembly As Assembly, application As Object) As AddInLoader
            Dim types = addInAssembly.GetTypes()
            Dim addInType = types.First(Function(t) t.IsDefined(GetType(Global.Microsoft.VisualStudio.Tools.Applications.Runtime.StartupObjectAttribute), False))
            Dim factory As New Global.Microsoft.Office.Tools.Excel.ApplicationFactory()
            Dim addIn = CType(Activator.CreateInstance(addInType, factory, New HostServices(application)), AddInBase)
            addIn.Initialize()
            addIn.InitializeDataBindings()
            For Each t In types.Where(Function(x) GetType(RibbonBase).IsAssignableFrom(x) AndAlso Not x.IsAbstract)
                Activator.CreateInstance(t, True)
            Next
            addIn.FinishInitialization()
            For Each r In factory.GetRibbonFactory().Ribbons.ToArray()
                r.OnLoad()
            Next
            Return New AddInLoader(addIn, factory)
        End Function

        ''' <summary>The ribbons created at start, in creation order.</summary>
        Public ReadOnly Property Ribbons As IList(Of RibbonBase)
            Get
                Return Factory.GetRibbonFactory().Ribbons
            End Get
        End Property

        ''' <summary>Every task pane the add-in has added (visible or not).</summary>
        Public ReadOnly Property TaskPanes As IEnumerable(Of CustomTaskPane)
            Get
                Return Factory.TaskPaneCollections.SelectMany(Function(c) c.Panes).ToArray()
            End Get
        End Property

        ''' <summary>What VSTO does when the host closes: OnShutdown, which raises Shutdown.</summary>
        Public Sub Shutdown()
            AddIn.OnShutdown()
        End Sub

        ''' <summary>The service provider VSTO hands to the add-in; it serves the host's Application.</summary>
        Private NotInheritable Class HostServices
            Implements IServiceProvider
            Private ReadOnly _application As Object

            Public Sub New(application As Object)
                _application = application
            End Sub

            Public Function GetService(serviceType As Type) As Object Implements IServiceProvider.GetService
                Return If(serviceType.IsInstanceOfType(_application), _application, Nothing)
            End Function
        End Class
    End Class
End Namespace
