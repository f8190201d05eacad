' Stand-in for the plug-in framework: module catalogs, the module loader and the work item controller.
Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.Configuration

Namespace Microsoft.Practices.CompositeUI.Configuration

    Public Interface IModuleInfo
        ReadOnly Property AssemblyFile As String
    End Interface

    Public Class ModuleInfo
        Implements IModuleInfo

        Public Sub New(assemblyFile As String)
            Me.AssemblyFile = assemblyFile
        End Sub

        Public ReadOnly Property AssemblyFile As String Implements IModuleInfo.AssemblyFile
    End Class

End Namespace

Namespace TALMEBEX.Infrastructure.Library.Services

    Public Interface IModuleInfoStore
        Sub SetCatalogPath(catalogPath As String)
    End Interface

End Namespace

Namespace Microsoft.Practices.CompositeUI.Services

    Public Interface IModuleEnumerator
        Function EnumerateModules() As IModuleInfo()
    End Interface

    Public Interface IModuleLoaderService
        Sub Load(workItem As WorkItem, ParamArray modules As IModuleInfo())
        ReadOnly Property LoadedModules As IList(Of LoadedModuleInfo)
    End Interface

    Public Class LoadedModuleInfo
        Public Sub New(assembly As Assembly)
            Me.Assembly = assembly
        End Sub

        Public ReadOnly Property Assembly As Assembly
    End Class

    ''' <summary>Reads a catalog: an XML file whose elements with an AssemblyFile attribute each name one module.</summary>
    Public Class XmlCatalogModuleEnumerator
        Implements IModuleEnumerator, TALMEBEX.Infrastructure.Library.Services.IModuleInfoStore

        Private _catalogPath As String

        Public Sub New(Optional catalogPath As String = Nothing)
            _catalogPath = catalogPath
        End Sub

        ''' <summary>Chooses the catalog file; a relative name resolves against the current directory when read.</summary>
        Public Sub SetCatalogPath(catalogPath As String) Implements TALMEBEX.Infrastructure.Library.Services.IModuleInfoStore.SetCatalogPath
            _catalogPath = catalogPath
        End Sub

        ''' <summary>Reads the current catalog file on each call; a missing file lists no modules.</summary>
        Public Function EnumerateModules() As IModuleInfo() Implements IModuleEnumerator.EnumerateModules
            If _catalogPath Is Nothing Then Return New IModuleInfo() {}
            Dim path As String = System.IO.Path.Combine(Environment.CurrentDirectory, _catalogPath)
            If Not File.Exists(path) Then Return New IModuleInfo() {}
            Return XDocument.Load(path).Descendants().
                Where(Function(e) e.Attribute("AssemblyFile") IsNot Nothing).
                Select(Function(e) DirectCast(New ModuleInfo(e.Attribute("AssemblyFile").Value), IModuleInfo)).ToArray()
        End Function
    End Class

    ''' <summary>Loads module assemblies from the application folder and runs their ModuleInit classes.</summary>
    Public Class ModuleLoaderService
        Implements IModuleLoaderService

        Private ReadOnly _loaded As New List(Of LoadedModuleInfo)

        Public ReadOnly Property LoadedModules As IList(Of LoadedModuleInfo) Implements IModuleLoaderService.LoadedModules
            Get
                Return _loaded.ToList()
            End Get
        End Property

        ''' <summary>Loads each module's assembly, builds its ModuleInit classes against the work item and calls Load.</summary>
        Public Sub Load(workItem As WorkItem, ParamArray modules As IModuleInfo()) Implements IModuleLoaderService.Load
            For Each info As IModuleInfo In modules
                Dim assembly As Assembly = Assembly.LoadFrom(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, info.AssemblyFile.Trim()))
                _loaded.Add(New LoadedModuleInfo(assembly))
                For Each type As Type In assembly.GetTypes().Where(Function(t) GetType(ModuleInit).IsAssignableFrom(t) AndAlso Not t.IsAbstract)
                    Dim init As ModuleInit = DirectCast(Builder.Create(type, workItem), ModuleInit)
                    Builder.Inject(init, workItem)
                    init.Load()
                Next
            Next
        End Sub
    End Class

End Namespace

Namespace TALMEBEX.Infrastructure.Interface

    ''' <summary>Base of a controlled work item's controller: it gets its work item injected and is Run.</summary>
    Public Class WorkItemController
        <ServiceDependency()> Public Property WorkItem As WorkItem

        Public Overridable Sub Run()
        End Sub

        ''' <summary>Builds a view, adds it as a smart part under viewId and shows it in the named workspace.</summary>
        Protected Function ShowViewInWorkspace(Of TView)(viewId As String, workspaceName As String) As TView
            Dim view As TView = WorkItem.SmartParts.AddNew(Of TView)(viewId)
            WorkItem.Workspaces(workspaceName).Show(view)
            Return view
        End Function
    End Class

End Namespace
