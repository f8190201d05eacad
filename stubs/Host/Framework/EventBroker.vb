' Stand-in for the plug-in framework: the event broker joining published events to subscriber methods by topic.
Imports System.Collections.ObjectModel
Imports System.Reflection
Imports System.Threading
Imports Microsoft.Practices.CompositeUI

Namespace Microsoft.Practices.CompositeUI.EventBroker

    Public Enum PublicationScope
        [Global]
        WorkItem
        Descendants
    End Enum

    Public Enum ThreadOption
        Publisher
        UserInterface
        Background
    End Enum

    <AttributeUsage(AttributeTargets.Event, AllowMultiple:=True)>
    Public Class EventPublicationAttribute
        Inherits Attribute

        Public Sub New(topic As String, scope As PublicationScope)
            Me.Topic = topic
            Me.Scope = scope
        End Sub

        Public ReadOnly Property Topic As String
        Public ReadOnly Property Scope As PublicationScope
    End Class

    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public Class EventSubscriptionAttribute
        Inherits Attribute

        Public Sub New(topic As String)
            Me.Topic = topic
        End Sub

        Public ReadOnly Property Topic As String
        Public Property Thread As ThreadOption
    End Class

    ''' <summary>Thrown after all subscribers of a topic ran, when one or more of them threw.</summary>
    Public Class EventTopicException
        Inherits Exception

        Public Sub New(topic As String, exceptions As IList(Of Exception))
            MyBase.New("Subscribers of topic '" & topic & "' threw: " & exceptions(0).Message, exceptions(0))
            Me.Exceptions = New ReadOnlyCollection(Of Exception)(exceptions)
        End Sub

        Public ReadOnly Property Exceptions As ReadOnlyCollection(Of Exception)
    End Class

    ''' <summary>
    ''' The event broker of one work item tree. Joined objects publish through their
    ''' EventPublication events and receive through their EventSubscription methods.
    ''' </summary>
    Friend NotInheritable Class Broker
        Private Const DeclaredInstance As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly

        Private ReadOnly _root As WorkItem
        ''' <summary>
        ''' Members hold their targets by strong reference, so a joined object stays alive and keeps
        ''' receiving events until Leave runs for it. The Composite UI Application Block's event
        ''' broker holds subscribers through weak references instead, so they can be collected
        ''' without leaving.
        ''' </summary>
        Private ReadOnly _members As New List(Of Member)

        Private NotInheritable Class Member
            Public Target As Object
            Public WorkItem As WorkItem
            Public ReadOnly Subscriptions As New List(Of Tuple(Of MethodInfo, EventSubscriptionAttribute))
            Public ReadOnly Hooks As New List(Of Tuple(Of EventInfo, [Delegate]))
        End Class

        ''' <summary>Forwards a raised event to its topic.</summary>
        Private NotInheritable Class Relay
            Public Broker As Broker, Topic As String, Scope As PublicationScope, WorkItem As WorkItem

            Public Sub Raise(sender As Object, e As Object)
                Broker.Publish(Topic, sender, e, WorkItem, Scope)
            End Sub
        End Class

        Public Sub New(root As WorkItem)
            _root = root
        End Sub

        Public Sub Join(target As Object, workItem As WorkItem)
            ' Lets the root pick up its thread's WinForms context once one exists there.
            Dim uiContext As SynchronizationContext = _root.UIContext
            If Find(target) IsNot Nothing Then Return
            Dim member As New Member With {.Target = target, .WorkItem = workItem}
            Dim subscribed As New HashSet(Of MethodInfo)
            Dim type As Type = target.GetType()
            While type IsNot Nothing
                For Each ev As EventInfo In type.GetEvents(DeclaredInstance)
                    For Each pub As EventPublicationAttribute In ev.GetCustomAttributes(GetType(EventPublicationAttribute), False)
                        Dim relay As New Relay With {.Broker = Me, .Topic = pub.Topic, .Scope = pub.Scope, .WorkItem = workItem}
                        Dim handler As [Delegate] = [Delegate].CreateDelegate(ev.EventHandlerType, relay, GetType(Relay).GetMethod("Raise"))
                        ev.GetAddMethod(True).Invoke(target, New Object() {handler})
                        member.Hooks.Add(Tuple.Create(ev, handler))
                    Next
                Next
                For Each method As MethodInfo In type.GetMethods(DeclaredInstance)
                    Dim subs As Object() = method.GetCustomAttributes(GetType(EventSubscriptionAttribute), False)
                    ' An override carrying subscriptions replaces those of the method it overrides.
                    If subs.Length = 0 OrElse Not subscribed.Add(method.GetBaseDefinition()) Then Continue For
                    For Each subscription As EventSubscriptionAttribute In subs
                        member.Subscriptions.Add(Tuple.Create(method, subscription))
                    Next
                Next
                type = type.BaseType
            End While
            SyncLock _members
                _members.Add(member)
            End SyncLock
            Dim control As Control = TryCast(target, Control)
            ' Only a Control leaves by itself, once it is disposed. Any other target stays joined
            ' until Leave is called with that same object.
            If control IsNot Nothing Then AddHandler control.Disposed, Sub(sender, e) Leave(sender)
        End Sub

        Public Sub Leave(target As Object)
            Dim member As Member = Find(target)
            If member Is Nothing Then Return
            For Each hook As Tuple(Of EventInfo, [Delegate]) In member.Hooks
                hook.Item1.GetRemoveMethod(True).Invoke(target, New Object() {hook.Item2})
            Next
            SyncLock _members
                _members.Remove(member)
            End SyncLock
        End Sub

        Private Function Find(target As Object) As Member
            SyncLock _members
                Return _members.FirstOrDefault(Function(m) m.Target Is target)
            End SyncLock
        End Function

        ''' <summary>
        ''' Runs every subscriber of the topic within the scope, in join order, with the same args;
        ''' then throws one EventTopicException holding what the subscribers threw.
        ''' </summary>
        Public Sub Publish(topic As String, sender As Object, e As Object, workItem As WorkItem, scope As PublicationScope)
            Dim members As Member()
            SyncLock _members
                members = _members.Where(Function(m) InScope(m.WorkItem, workItem, scope)).ToArray()
            End SyncLock
            Dim errors As New List(Of Exception)
            For Each member As Member In members
                For Each subscription As Tuple(Of MethodInfo, EventSubscriptionAttribute) In member.Subscriptions
                    If Not String.Equals(subscription.Item2.Topic, topic, StringComparison.Ordinal) Then Continue For
                    SyncLock _members
                        If Not _members.Contains(member) Then Continue For
                    End SyncLock
                    Dim err As Exception = Deliver(member.Target, subscription.Item1, subscription.Item2.Thread, sender, e)
                    If err IsNot Nothing Then errors.Add(err)
                Next
            Next
            If errors.Count > 0 Then Throw New EventTopicException(topic, errors)
        End Sub

        Private Shared Function InScope(subscriber As WorkItem, publisher As WorkItem, scope As PublicationScope) As Boolean
            If scope = PublicationScope.Global Then Return True
            If scope = PublicationScope.WorkItem Then Return subscriber Is publisher
            While subscriber IsNot Nothing
                If subscriber Is publisher Then Return True
                subscriber = subscriber.Parent
            End While
            Return False
        End Function

        Private Function Deliver(target As Object, method As MethodInfo, threadOption As ThreadOption, sender As Object, e As Object) As Exception
            Dim err As Exception = Nothing
            Dim run As SendOrPostCallback =
                Sub(state)
                    Try
                        method.Invoke(target, If(method.GetParameters().Length = 0, Nothing, New Object() {sender, e}))
                    Catch ex As TargetInvocationException
                        err = ex.InnerException
                    Catch ex As Exception
                        err = ex
                    End Try
                End Sub
            Dim context As SynchronizationContext = _root.UIContext
            If threadOption = ThreadOption.Background Then
                ThreadPool.QueueUserWorkItem(Sub(state) run(state))
            ElseIf threadOption = ThreadOption.UserInterface AndAlso Thread.CurrentThread IsNot _root.UIThread AndAlso context IsNot Nothing Then
                context.Send(run, Nothing)
            Else
                run(Nothing)
            End If
            Return err
        End Function
    End Class

End Namespace
