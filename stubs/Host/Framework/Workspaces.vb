' Stand-in for the plug-in framework: smart part contracts and the deck and outlook-bar workspaces.
Imports System.Collections.ObjectModel
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.CompositeUI.SmartParts

Namespace Microsoft.Practices.CompositeUI.SmartParts

    <AttributeUsage(AttributeTargets.Class)>
    Public Class SmartPartAttribute
        Inherits Attribute
    End Class

    ''' <summary>
    ''' The library's ISmartPartInfo declares Title and Description; this stub's interface is empty,
    ''' so only concrete info classes such as OutlookBarSmartPartInfo carry any data here.
    ''' </summary>
    Public Interface ISmartPartInfo
    End Interface

    Public Interface ISmartPartInfoProvider
        Function GetSmartPartInfo(smartPartInfoType As System.Type) As ISmartPartInfo
    End Interface

    ''' <summary>A place of the shell's window that shows smart parts (views).</summary>
    Public Interface IWorkspace
        ''' <summary>
        ''' The library's IWorkspace has more members than these four: Activate, Hide,
        ''' ActiveSmartPart, ApplySmartPartInfo, a Show overload that takes smart part info, and the
        ''' SmartPartActivated and SmartPartClosing events. Workspaces in this stub therefore cannot
        ''' cancel a close or report which part is active.
        ''' </summary>
        Sub Show(smartPart As Object)
        Sub Close(smartPart As Object)
        ReadOnly Property SmartParts As ReadOnlyCollection(Of Object)
        Function Contains(smartPart As Object) As Boolean
    End Interface

    ''' <summary>A workspace panel: keeps the smart parts it shows, in the order they were shown.</summary>
    Public MustInherit Class WorkspacePanel
        Inherits Panel
        Implements IWorkspace

        Protected ReadOnly Parts As New List(Of Object)

        Public ReadOnly Property SmartParts As ReadOnlyCollection(Of Object) Implements IWorkspace.SmartParts
            Get
                Return Parts.AsReadOnly()
            End Get
        End Property

        Public Overloads Function Contains(smartPart As Object) As Boolean Implements IWorkspace.Contains
            Return Parts.Contains(smartPart)
        End Function

        Public MustOverride Overloads Sub Show(smartPart As Object) Implements IWorkspace.Show
        Public MustOverride Sub Close(smartPart As Object) Implements IWorkspace.Close
    End Class

End Namespace

Namespace Microsoft.Practices.CompositeUI.WinForms

    ''' <summary>Shows smart parts stacked like a deck of cards: the last shown is on top, filling the panel.</summary>
    Public Class DeckWorkspace
        Inherits WorkspacePanel

        Public Overrides Sub Show(smartPart As Object)
            Dim control As Control = DirectCast(smartPart, Control)
            Dim form As Form = TryCast(control, Form)
            If form IsNot Nothing Then
                form.TopLevel = False
                form.FormBorderStyle = FormBorderStyle.None
            End If
            Parts.Remove(smartPart)
            Parts.Add(smartPart)
            control.Dock = DockStyle.Fill
            If Not Controls.Contains(control) Then Controls.Add(control)
            control.Visible = True
            control.BringToFront()
        End Sub

        Public Overrides Sub Close(smartPart As Object)
            If Not Parts.Remove(smartPart) Then Return
            Controls.Remove(DirectCast(smartPart, Control))
            If Parts.Count > 0 Then DirectCast(Parts(Parts.Count - 1), Control).BringToFront()
        End Sub
    End Class

End Namespace

Namespace SCSFContrib.CompositeUI.WinForms.Workspaces

    ''' <summary>How a smart part appears as a group of the outlook bar, and the topics its button publishes.</summary>
    Public Class OutlookBarSmartPartInfo
        Implements ISmartPartInfo

        Public Sub New(title As String, image As System.Drawing.Image, eventTopicName As String, preEventTopicName As String)
            Me.Title = title
            Me.Image = image
            Me.EventTopicName = eventTopicName
            Me.PreEventTopicName = preEventTopicName
        End Sub

        Public Property Title As String
        Public Property Image As System.Drawing.Image
        Public Property EventTopicName As String
        Public Property PreEventTopicName As String
        Public Property Enabled As Boolean = True
    End Class

    ''' <summary>One group of the outlook bar: its button and the panel under it holding the smart part.</summary>
    Public Class OutlookBarGroup
        Friend Sub New(smartPart As Object, info As OutlookBarSmartPartInfo)
            Me.SmartPart = smartPart
            Me.Info = info
            Title = info.Title
            Button = New Button With {.Text = info.Title, .Image = info.Image, .Enabled = info.Enabled,
                .ImageAlign = ContentAlignment.MiddleLeft, .TextImageRelation = TextImageRelation.ImageBeforeText}
            Panel = New Panel With {.Visible = False}
        End Sub

        Public ReadOnly Property SmartPart As Object
        Public ReadOnly Property Info As OutlookBarSmartPartInfo
        Public ReadOnly Property Button As Button
        Public ReadOnly Property Panel As Panel
        Public ReadOnly Property Title As String

        Public ReadOnly Property Enabled As Boolean
            Get
                Return Button.Enabled
            End Get
        End Property
    End Class

    ''' <summary>An outlook-style bar of group buttons; the active group's panel fills the space below its button.</summary>
    Public Class OutlookBarWorkspace
        Inherits WorkspacePanel

        Private Const ButtonHeight As Integer = 28
        Private ReadOnly _groups As New List(Of OutlookBarGroup)
        Private _active As OutlookBarGroup

        Public Sub New()
        End Sub

        Public Sub New(workItem As WorkItem)
            Me.WorkItem = workItem
        End Sub

        ''' <summary>The work item whose root's event topics the group buttons publish to.</summary>
        Public Property WorkItem As WorkItem

        Public ReadOnly Property Groups As ReadOnlyCollection(Of OutlookBarGroup)
            Get
                Return _groups.AsReadOnly()
            End Get
        End Property

        Public ReadOnly Property ActiveGroup As OutlookBarGroup
            Get
                Return _active
            End Get
        End Property

        ''' <summary>A smart part giving an OutlookBarSmartPartInfo gets a group; any other goes into the active group's panel.</summary>
        Public Overrides Sub Show(smartPart As Object)
            Dim provider As ISmartPartInfoProvider = TryCast(smartPart, ISmartPartInfoProvider)
            Dim info As OutlookBarSmartPartInfo = Nothing
            If provider IsNot Nothing Then info = TryCast(provider.GetSmartPartInfo(GetType(OutlookBarSmartPartInfo)), OutlookBarSmartPartInfo)
            Dim control As Control = DirectCast(smartPart, Control)
            control.Dock = DockStyle.Fill
            If info IsNot Nothing Then
                Dim group As New OutlookBarGroup(smartPart, info)
                AddHandler group.Button.Click, Sub(sender, e) Activate(group)
                group.Panel.Controls.Add(control)
                _groups.Add(group)
                Controls.Add(group.Button)
                Controls.Add(group.Panel)
                If _active Is Nothing Then _active = group
            Else
                _active.Panel.Controls.Add(control)
                control.BringToFront()
            End If
            control.Visible = True
            If Not Parts.Contains(smartPart) Then Parts.Add(smartPart)
            PerformLayout()
        End Sub

        Public Overrides Sub Close(smartPart As Object)
            If Not Parts.Remove(smartPart) Then Return
            Dim group As OutlookBarGroup = FindGroup(smartPart)
            If group IsNot Nothing Then
                group.Panel.Controls.Remove(DirectCast(smartPart, Control))
                Controls.Remove(group.Button)
                Controls.Remove(group.Panel)
                _groups.Remove(group)
                If _active Is group Then _active = _groups.FirstOrDefault()
            Else
                Dim control As Control = DirectCast(smartPart, Control)
                If control.Parent IsNot Nothing Then control.Parent.Controls.Remove(control)
            End If
            PerformLayout()
        End Sub

        Public Sub EnableSmartPart(smartPart As Object, enabled As Boolean)
            Dim group As OutlookBarGroup = FindGroup(smartPart)
            If group Is Nothing Then Return
            group.Info.Enabled = enabled
            group.Button.Enabled = enabled
        End Sub

        ''' <summary>Does what a click on the group's button does (nothing while it is disabled).</summary>
        Public Sub ClickGroup(title As String)
            Dim group As OutlookBarGroup = _groups.First(Function(g) g.Title = title)
            If group.Enabled Then Activate(group)
        End Sub

        Private Function FindGroup(smartPart As Object) As OutlookBarGroup
            Return _groups.FirstOrDefault(Function(g) g.SmartPart Is smartPart)
        End Function

        Private Sub Activate(group As OutlookBarGroup)
            _active = group
            PerformLayout()
            Dim topics As EventTopicCollection = WorkItem.RootWorkItem.EventTopics
            If Not String.IsNullOrEmpty(group.Info.PreEventTopicName) Then topics(group.Info.PreEventTopicName).Fire(Me, System.EventArgs.Empty, Nothing, PublicationScope.Global)
            If Not String.IsNullOrEmpty(group.Info.EventTopicName) Then topics(group.Info.EventTopicName).Fire(Me, System.EventArgs.Empty, Nothing, PublicationScope.Global)
        End Sub

        ''' <summary>Buttons up to the active one stack at the top, the rest at the bottom; the active panel fills between.</summary>
        Protected Overrides Sub OnLayout(levent As LayoutEventArgs)
            MyBase.OnLayout(levent)
            Dim activeIndex As Integer = _groups.IndexOf(_active)
            For i As Integer = 0 To _groups.Count - 1
                Dim top As Integer = If(i <= activeIndex, i * ButtonHeight, Height - (_groups.Count - i) * ButtonHeight)
                _groups(i).Button.SetBounds(0, top, Width, ButtonHeight)
                _groups(i).Panel.Visible = _groups(i) Is _active
            Next
            If _active IsNot Nothing Then
                _active.Panel.SetBounds(0, (activeIndex + 1) * ButtonHeight, Width, Math.Max(0, Height - _groups.Count * ButtonHeight))
            End If
        End Sub
    End Class

End Namespace
