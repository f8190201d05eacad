' Stand-in for the plug-in framework: the work item, its collections, the object builder and the injection attributes.
Imports System.Reflection
Imports System.Threading
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.CompositeUI.SmartParts
Imports Microsoft.Practices.ObjectBuilder

Namespace Microsoft.Practices.CompositeUI

    ''' <summary>Holds services, items, smart parts, workspaces and sites; children see their parents' and share the root's broker.</summary>
    Public Class WorkItem
        Implements IDisposable

        Private _parent As WorkItem
        Private _broker As Broker
        Friend ReadOnly UIThread As Thread = Thread.CurrentThread
        Private _uiContext As SynchronizationContext = TryCast(SynchronizationContext.Current, WindowsFormsSynchronizationContext)

        Public Sub New()
            Services = New ServiceCollection(Me)
            Items = New ItemCollection(Me)
            WorkItems = New WorkItemCollection(Me)
            SmartParts = New SmartPartCollection(Me)
            Workspaces = New WorkspaceCollection(Me)
            UIExtensionSites = New UIExtensionSiteCollection(Me)
            EventTopics = New EventTopicCollection(Me)
        End Sub

        Public ReadOnly Property Parent As WorkItem
            Get
                Return _parent
            End Get
        End Property

        Public ReadOnly Property RootWorkItem As WorkItem
            Get
                Return If(_parent Is Nothing, Me, _parent.RootWorkItem)
            End Get
        End Property

        Public ReadOnly Property Services As ServiceCollection
        Public ReadOnly Property Items As ItemCollection
        Public ReadOnly Property WorkItems As WorkItemCollection
        Public ReadOnly Property SmartParts As SmartPartCollection
        Public ReadOnly Property Workspaces As WorkspaceCollection
        Public ReadOnly Property UIExtensionSites As UIExtensionSiteCollection
        Public ReadOnly Property EventTopics As EventTopicCollection

        ''' <summary>The event broker of the root, shared by the whole work item tree.</summary>
        Friend ReadOnly Property Broker As Broker
            Get
                Dim root As WorkItem = RootWorkItem
                If root._broker Is Nothing Then root._broker = New Broker(root)
                Return root._broker
            End Get
        End Property

        ''' <summary>The WinForms context of the thread that created this work item (taken later on that thread if none existed yet).</summary>
        Friend ReadOnly Property UIContext As SynchronizationContext
            Get
                If _uiContext Is Nothing AndAlso Thread.CurrentThread Is UIThread Then
                    _uiContext = TryCast(SynchronizationContext.Current, WindowsFormsSynchronizationContext)
                End If
                Return _uiContext
            End Get
        End Property

        Friend Overridable Sub Attach(parent As WorkItem)
            _parent = parent
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each child As WorkItem In WorkItems.Children.ToList()
                child.Dispose()
            Next
            For Each obj As Object In Items.Values.Concat(SmartParts.Values).ToList()
                Broker.Leave(obj)
            Next
            If _parent IsNot Nothing Then _parent.WorkItems.Children.Remove(Me)
        End Sub
    End Class

    ''' <summary>A work item that builds its controller in itself and joins it to the event broker.</summary>
    Public Class ControlledWorkItem(Of TController)
        Inherits WorkItem

        Private _controller As TController

        Public ReadOnly Property Controller As TController
            Get
                Return _controller
            End Get
        End Property

        Friend Overrides Sub Attach(parent As WorkItem)
            MyBase.Attach(parent)
            _controller = DirectCast(Builder.Create(GetType(TController), Me), TController)
            Items.Add(_controller)
        End Sub
    End Class

    Public Class ServiceCollection
        Private ReadOnly _owner As WorkItem
        Private ReadOnly _services As New Dictionary(Of Type, Object)

        Friend Sub New(owner As WorkItem)
            _owner = owner
        End Sub

        Public Sub Add(Of TService)(service As TService)
            Add(GetType(TService), service)
        End Sub

        Public Sub Add(serviceType As Type, service As Object)
            _services.Add(serviceType, service)
        End Sub

        Public Function [Get](Of TService)() As TService
            Return DirectCast([Get](GetType(TService), False), TService)
        End Function

        Public Function [Get](Of TService)(ensureExists As Boolean) As TService
            Return DirectCast([Get](GetType(TService), ensureExists), TService)
        End Function

        Friend Function [Get](serviceType As Type, ensureExists As Boolean) As Object
            If serviceType Is GetType(WorkItem) Then Return _owner
            Dim workItem As WorkItem = _owner
            Dim service As Object = Nothing
            While workItem IsNot Nothing
                If workItem.Services._services.TryGetValue(serviceType, service) Then Return service
                workItem = workItem.Parent
            End While
            ' The library throws ServiceMissingException when a required service is not found;
            ' this stub throws InvalidOperationException instead, so code that catches the
            ' library's exception type does not see this failure.
            If ensureExists Then Throw New InvalidOperationException("Service " & serviceType.FullName & " is not available.")
            Return Nothing
        End Function
    End Class

    ''' <summary>Objects kept by id; adding builds (injects) them and joins them to the event broker.</summary>
    Public Class ItemCollection
        Protected ReadOnly Owner As WorkItem
        Private ReadOnly _items As New Dictionary(Of String, Object)

        Friend Sub New(owner As WorkItem)
            Me.Owner = owner
        End Sub

        Public Sub Add(item As Object, id As String)
            If _items.ContainsKey(id) Then Throw New ArgumentException("The id '" & id & "' is in use.", NameOf(id))
            Builder.Inject(item, Owner)
            _items.Add(id, item)
            Owner.Broker.Join(item, Owner)
        End Sub

        Public Sub Add(item As Object)
            Add(item, Guid.NewGuid().ToString())
        End Sub

        Public Function AddNew(Of T)() As T
            Return AddNew(Of T)(Guid.NewGuid().ToString())
        End Function

        Public Function AddNew(Of T)(id As String) As T
            Dim item As T = DirectCast(Builder.Create(GetType(T), Owner), T)
            Add(item, id)
            Return item
        End Function

        Public Function Contains(id As String) As Boolean
            Return _items.ContainsKey(id)
        End Function

        Default Public ReadOnly Property Item(id As String) As Object
            Get
                Dim value As Object = Nothing
                _items.TryGetValue(id, value)
                Return value
            End Get
        End Property

        ''' <summary>Removes the item equal to the one given; it leaves the event broker.</summary>
        Public Overridable Sub Remove(item As Object)
            Dim removed As Object = Take(item)
            If removed IsNot Nothing Then Owner.Broker.Leave(removed)
        End Sub

        Protected Function Take(item As Object) As Object
            Dim id As String = _items.FirstOrDefault(Function(p) Object.Equals(p.Value, item)).Key
            If id Is Nothing Then Return Nothing
            Dim taken As Object = _items(id)
            _items.Remove(id)
            Return taken
        End Function

        Friend ReadOnly Property Values As IEnumerable(Of Object)
            Get
                Return _items.Values
            End Get
        End Property
    End Class

    ''' <summary>The work item's smart parts (views); Remove takes one out but it stays in the event broker.</summary>
    Public Class SmartPartCollection
        Inherits ItemCollection

        Friend Sub New(owner As WorkItem)
            MyBase.New(owner)
        End Sub

        Public Overrides Sub Remove(smartPart As Object)
            Take(smartPart)
        End Sub
    End Class

    Public Class WorkItemCollection
        Private ReadOnly _owner As WorkItem
        Friend ReadOnly Children As New List(Of WorkItem)

        Friend Sub New(owner As WorkItem)
            _owner = owner
        End Sub

        ''' <summary>Creates a child work item under this one (its Parent is set).</summary>
        Public Function AddNew(Of TWorkItem As WorkItem)() As TWorkItem
            Dim child As TWorkItem = DirectCast(Builder.Create(GetType(TWorkItem), _owner), TWorkItem)
            Children.Add(child)
            child.Attach(_owner)
            Return child
        End Function
    End Class

    Public Class WorkspaceCollection
        Implements IEnumerable(Of IWorkspace)

        Private ReadOnly _owner As WorkItem
        Private ReadOnly _workspaces As New Dictionary(Of String, IWorkspace)

        Friend Sub New(owner As WorkItem)
            _owner = owner
        End Sub

        Public Sub Add(workspace As IWorkspace, name As String)
            _workspaces.Add(name, workspace)
        End Sub

        ''' <summary>The workspace of that name in this work item or the nearest parent holding one.</summary>
        Default Public ReadOnly Property Item(name As String) As IWorkspace
            Get
                Dim workspace As IWorkspace = Nothing
                If _workspaces.TryGetValue(name, workspace) OrElse _owner.Parent Is Nothing Then Return workspace
                Return _owner.Parent.Workspaces(name)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of IWorkspace) Implements IEnumerable(Of IWorkspace).GetEnumerator
            Return _workspaces.Values.GetEnumerator()
        End Function

        Private Function GetEnumeratorUntyped() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public Class UIExtensionSiteCollection
        Private ReadOnly _owner As WorkItem
        Private ReadOnly _sites As New Dictionary(Of String, UIExtensionSite)

        Friend Sub New(owner As WorkItem)
            _owner = owner
        End Sub

        ''' <summary>Registers a ToolStrip, MenuStrip or ToolStripItemCollection under a name.</summary>
        Public Sub RegisterSite(name As String, site As Object)
            _sites.Add(name, New UIExtensionSite(site))
        End Sub

        Default Public ReadOnly Property Item(name As String) As UIExtensionSite
            Get
                Dim site As UIExtensionSite = Nothing
                If _sites.TryGetValue(name, site) OrElse _owner.Parent Is Nothing Then Return site
                Return _owner.Parent.UIExtensionSites(name)
            End Get
        End Property
    End Class

    ''' <summary>A place of the shell's UI (a tool or menu strip) that modules add items to.</summary>
    Public Class UIExtensionSite
        Private ReadOnly _items As ToolStripItemCollection

        Public Sub New(site As Object)
            Dim strip As ToolStrip = TryCast(site, ToolStrip)
            _items = If(strip IsNot Nothing, strip.Items, DirectCast(site, ToolStripItemCollection))
        End Sub

        Public Sub Add(uiElement As Object)
            _items.Add(DirectCast(uiElement, ToolStripItem))
        End Sub

        Public Sub Remove(uiElement As Object)
            _items.Remove(DirectCast(uiElement, ToolStripItem))
        End Sub
    End Class

    Public Class EventTopicCollection
        Private ReadOnly _owner As WorkItem

        Friend Sub New(owner As WorkItem)
            _owner = owner
        End Sub

        ''' <summary>
        ''' The library's indexer keeps each topic it creates, so the same name gives back the same
        ''' registered EventTopic object; this stub builds a new EventTopic on every read, and only
        ''' the name and owner connect it to the broker.
        ''' </summary>
        Default Public ReadOnly Property Item(topicName As String) As EventTopic
            Get
                Return New EventTopic(topicName, _owner)
            End Get
        End Property
    End Class

    Public Class EventTopic
        Private ReadOnly _name As String, _owner As WorkItem

        Friend Sub New(name As String, owner As WorkItem)
            _name = name
            _owner = owner
        End Sub

        ''' <summary>Publishes to the topic's subscribers as if from workItem (Nothing: the root).</summary>
        Public Sub Fire(sender As Object, e As System.EventArgs, workItem As WorkItem, scope As PublicationScope)
            _owner.Broker.Publish(_name, sender, e, If(workItem, _owner.RootWorkItem), scope)
        End Sub
    End Class

    ''' <summary>Base of a module's initializer: built by the module loader, then Load is called.</summary>
    Public Class ModuleInit
        Public Overridable Sub Load()
        End Sub
    End Class

    ''' <summary>
    ''' The library's attribute also carries Type and Required settings (Required defaults to true);
    ''' this stub declares neither, so code cannot set them here, and every dependency is looked up
    ''' by the property's or parameter's own type and always required.
    ''' </summary>
    <AttributeUsage(AttributeTargets.Property Or AttributeTargets.Parameter)>
    Public Class ServiceDependencyAttribute
        Inherits Attribute
    End Class

    ''' <summary>The object builder: constructor injection, then ServiceDependency and CreateNew properties.</summary>
    Friend NotInheritable Class Builder
        Private Const AnyInstance As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

        ''' <summary>Calls the InjectionConstructor (else the parameterless one) with services as arguments.</summary>
        Public Shared Function Create(type As Type, workItem As WorkItem) As Object
            Dim ctor As ConstructorInfo = type.GetConstructors(AnyInstance).FirstOrDefault(Function(c) c.IsDefined(GetType(InjectionConstructorAttribute), False))
            If ctor Is Nothing Then ctor = type.GetConstructor(AnyInstance, Nothing, Type.EmptyTypes, Nothing)
            If ctor Is Nothing Then Throw New MissingMethodException(type.FullName & " has no usable constructor.")
            Dim args As Object() = ctor.GetParameters().Select(Function(p) workItem.Services.Get(p.ParameterType, True)).ToArray()
            Return ctor.Invoke(args)
        End Function

        Public Shared Sub Inject(obj As Object, workItem As WorkItem)
            For Each prop As PropertyInfo In obj.GetType().GetProperties(BindingFlags.Instance Or BindingFlags.Public)
                If prop.IsDefined(GetType(ServiceDependencyAttribute), True) Then
                    prop.SetValue(obj, workItem.Services.Get(prop.PropertyType, True), Nothing)
                ElseIf prop.IsDefined(GetType(CreateNewAttribute), True) Then
                    Dim created As Object = Create(prop.PropertyType, workItem)
                    workItem.Items.Add(created)
                    prop.SetValue(obj, created, Nothing)
                End If
            Next
        End Sub
    End Class

End Namespace

Namespace Microsoft.Practices.ObjectBuilder

    <AttributeUsage(AttributeTargets.Constructor)>
    Public Class InjectionConstructorAttribute
        Inherits Attribute
    End Class

    <AttributeUsage(AttributeTargets.Property)>
    Public Class CreateNewAttribute
        Inherits Attribute
    End Class

End Namespace

Namespace Microsoft.Practices.CompositeUI.Commands

    ''' <summary>Marks a method as the handler of a named command (a marker only).</summary>
    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public Class CommandHandlerAttribute
        Inherits Attribute

        ''' <summary>
        ''' The library's attribute keeps the command name in a CommandName property; this stub
        ''' drops the argument, so the name cannot be read back from the attribute.
        ''' </summary>
        Public Sub New(commandName As String)
        End Sub
    End Class

End Namespace
