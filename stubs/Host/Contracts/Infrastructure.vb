' Stand-in for the shell's infrastructure contracts: the presenter base, event payloads, lists, extensions and constants.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.SmartParts
Imports Microsoft.Practices.EnterpriseLibrary.Validation

Namespace TALMEBEX.Infrastructure.Interface

    ''' <summary>
    ''' Base of the shell's presenters: the view, the injected work item and the shell's common chores.
    ''' </summary>
    Public MustInherit Class Presenter(Of TView)
        Private _saveTask As ToolStripMenuItem
        Private _uploadTask As ToolStripMenuItem
        Private Shared _lockCount As Integer

        Protected Sub New()
        End Sub

        <ServiceDependency()> Public Property WorkItem As WorkItem
        Public Property View As TView

        Public Overridable Sub OnViewReady()
        End Sub

        ''' <summary>
        ''' Prepares the view to close, then closes it in every workspace that shows it.
        ''' </summary>
        Protected Sub CloseView()
            PrepareToClose()
            For Each workspace As IWorkspace In WorkItem.RootWorkItem.Workspaces
                If workspace.Contains(View) Then workspace.Close(View)
            Next
        End Sub

        ''' <summary>
        ''' Shows the wait cursor and keeps it until every LockMouse has its UnLockMouse.
        ''' </summary>
        Protected Sub LockMouse()
            _lockCount += 1
            Application.UseWaitCursor = True
            Cursor.Current = Cursors.WaitCursor
        End Sub

        Protected Sub UnLockMouse()
            If _lockCount > 0 Then _lockCount -= 1
            If _lockCount = 0 Then
                Application.UseWaitCursor = False
                Cursor.Current = Cursors.Default
            End If
        End Sub

        ''' <summary>
        ''' Asks the shell to show the message of a business area.
        ''' </summary>
        Protected Sub ShowBusinessAreaMessage(ByVal areaCode As String)
            WorkItem.EventTopics("ShowBusinessAreaMessage").Fire(Me, New EventArgs(Of String)(areaCode), WorkItem, EventBroker.PublicationScope.Global)
        End Sub

        Protected Sub AddSaveTask(ByVal name As String, ByVal text As String)
            _saveTask = AddTask(name, text, True, Sub() Save())
        End Sub

        Protected Sub RemoveSaveTask()
            _saveTask = RemoveTask(_saveTask)
        End Sub

        Protected Sub AddViewUploadUnappliedDataTask(ByVal name As String, ByVal text As String, ByVal enabled As Boolean)
            _uploadTask = AddTask(name, text, enabled, Sub() ViewUploadUnappliedData())
        End Sub

        Protected Sub RemoveViewUploadUnappliedDataTask()
            _uploadTask = RemoveTask(_uploadTask)
        End Sub

        ''' <summary>
        ''' A task is a File menu item of the shell ("FileMenu" site) that runs the given action.
        ''' </summary>
        Private Function AddTask(ByVal name As String, ByVal text As String, ByVal enabled As Boolean, ByVal action As Action) As ToolStripMenuItem
            Dim item As New ToolStripMenuItem(text) With {.Name = name, .Enabled = enabled}
            AddHandler item.Click, Sub(sender, e) action()
            WorkItem.UIExtensionSites("FileMenu").Add(item)
            Return item
        End Function

        Private Function RemoveTask(ByVal item As ToolStripMenuItem) As ToolStripMenuItem
            If item IsNot Nothing Then WorkItem.UIExtensionSites("FileMenu").Remove(item)
            Return Nothing
        End Function

        ''' <summary>
        ''' Runs before the view closes; a presenter releases what its view holds.
        ''' </summary>
        Protected Overridable Sub PrepareToClose()
        End Sub

        Protected Overridable Sub ViewUploadUnappliedData()
        End Sub

        ''' <summary>
        ''' Saves the view's data; True when saved. The base has nothing to save.
        ''' </summary>
        Public Overridable Function Save() As Boolean
            Return True
        End Function

        ''' <summary>
        ''' Takes the presenter out of its work item, so it no longer receives events.
        ''' </summary>
        Public Sub Dispose()
            RemoveSaveTask()
            RemoveViewUploadUnappliedDataTask()
            If WorkItem IsNot Nothing Then WorkItem.Items.Remove(Me)
        End Sub
    End Class

    Public Class EventArgs(Of TData)
        Inherits System.EventArgs
        Public Sub New(ByVal data As TData)
            Me.Data = data
        End Sub
        Public Property Data As TData
    End Class

    Public Class EventArgs(Of TFirst, TSecond)
        Inherits System.EventArgs
        Public Sub New(ByVal first As TFirst, ByVal second As TSecond)
            Me.First = first
            Me.Second = second
        End Sub
        Public ReadOnly Property First As TFirst
        Public Property Second As TSecond
    End Class

    Public Class EventArgs(Of TFirst, TSecond, TThird)
        Inherits System.EventArgs
        Public Sub New(ByVal first As TFirst, ByVal second As TSecond, ByVal third As TThird)
            Me.First = first
            Me.Second = second
            Me.Third = third
        End Sub
        Public ReadOnly Property First As TFirst
        Public Property Second As TSecond
        Public Property Third As TThird
    End Class

    Public Class EventArgs(Of T1, T2, T3, T4, T5)
        Inherits System.EventArgs
        Public Sub New(ByVal first As T1, ByVal second As T2, ByVal third As T3, ByVal fourth As T4, ByVal fifth As T5)
            Me.First = first
            Me.Second = second
            Me.Third = third
            Me.Fourth = fourth
            Me.Fifth = fifth
        End Sub
        Public ReadOnly Property First As T1
        Public ReadOnly Property Second As T2
        Public ReadOnly Property Third As T3
        Public ReadOnly Property Fourth As T4
        Public ReadOnly Property Fifth As T5
    End Class

    ''' <summary>
    ''' Permission levels; None (0) means no right.
    ''' </summary>
    Public Enum Level
        None = 0
        NoPhi = 1
        UpdatePhi = 2
    End Enum

    Public Interface IUnitAccess
        ReadOnly Property CanAccess As Boolean
        ReadOnly Property CanView As Boolean
        ReadOnly Property CanEdit As Boolean
        ReadOnly Property CanExecute As Boolean
        ReadOnly Property UpdateLevel As Level
    End Interface

    Public Module WICExtensions
        ''' <summary>
        ''' Compares trimmed texts, ignoring case; Nothing equals only Nothing.
        ''' </summary>
        <Extension()>
        Public Function IsEqual(ByVal value As String, ByVal other As String) As Boolean
            If value Is Nothing OrElse other Is Nothing Then Return value Is other
            Return String.Equals(value.Trim(), other.Trim(), StringComparison.OrdinalIgnoreCase)
        End Function

        <Extension()>
        Public Function GetDateOnly(ByVal value As DateTimeOffset?) As DateTimeOffset?
            If Not value.HasValue Then Return Nothing
            Return New DateTimeOffset(value.Value.Date, value.Value.Offset)
        End Function
    End Module

End Namespace

Namespace TALMEBEX.Infrastructure.Interface.Constants
    Public Class WorkspaceNames
        Protected Sub New()
        End Sub
    End Class

    Public Class UIExtensionSiteNames
        Protected Sub New()
        End Sub
    End Class

    Public Class EventTopicNames
        Protected Sub New()
        End Sub
    End Class

    Public Class CommandNames
        Protected Sub New()
        End Sub
    End Class

    Public Class GlobalConstants
        Public Enum HIEType As Byte
            Anthro = 1
            Bloodwork = 2
        End Enum
    End Class
End Namespace

Namespace TALMEBEX.Infrastructure.Interface.Constants.UnitNames
    Public Class Intake
        Protected Sub New()
        End Sub
    End Class
End Namespace

Namespace TALMEBEX.Infrastructure.Interface.Services
    Public Interface IEntityTranslatorService
    End Interface
End Namespace

Namespace TALMEBEX.Infrastructure.Interface.BusinessEntities

    ''' <summary>
    ''' The shell's list type: a List with sorting and lookup by property names.
    ''' </summary>
    Public Class ClientList(Of T)
        Inherits List(Of T)

        Public Sub New()
        End Sub

        Public Sub New(ByVal items As IEnumerable(Of T))
            MyBase.New(items)
        End Sub

        ''' <summary>
        ''' Sorts in place by the value of the named property.
        ''' </summary>
        Public Sub SortList(ByVal propertyName As String, ByVal direction As ListSortDirection)
            Dim prop As PropertyDescriptor = TypeDescriptor.GetProperties(GetType(T)).Find(propertyName, True)
            Dim sorted As List(Of T) = Me.OrderBy(Function(item) prop.GetValue(item), Comparer(Of Object).Default).ToList()
            If direction = ListSortDirection.Descending Then sorted.Reverse()
            Clear()
            AddRange(sorted)
        End Sub

        ''' <summary>
        ''' The first item whose named properties equal the given values, or Nothing.
        ''' </summary>
        Public Function FindFirstInTheList(ByVal propertyValues As Hashtable) As T
            Dim props As PropertyDescriptorCollection = TypeDescriptor.GetProperties(GetType(T))
            For Each item As T In Me
                Dim found As Boolean = True
                For Each entry As DictionaryEntry In propertyValues
                    If Not Object.Equals(props.Find(CStr(entry.Key), True).GetValue(item), entry.Value) Then found = False
                Next
                If found Then Return item
            Next
            Return Nothing
        End Function
    End Class

    Public Interface IHandleErrorAndDeltaInterface
        Function GetError(ByVal errorId As Integer) As String
        Function GetDataInDelta(ByVal entityByte As Byte()) As String
        Function UploadDataInDelta(ByVal data As String) As String()
    End Interface

    Public Class cWICBusinessObject
        ''' <summary>
        ''' True while the object has never been saved.
        ''' </summary>
        Public Property isNew As Boolean
    End Class

    ''' <summary>
    ''' A validation result whose Message is an error number and whose Parameters fill its placeholders.
    ''' </summary>
    Public Class WICValidationResult
        Inherits ValidationResult
        Public Sub New(ByVal errorNumber As Integer, ParamArray parameters As Object())
            MyBase.New(errorNumber.ToString())
            Me.Parameters = parameters
        End Sub
        Public ReadOnly Property Parameters As Object()
    End Class

    Public Class cUserApplicationSettings
        Public Property LAID As Guid
        Public Property ClinicID As Guid
        Public Property IsDisconnectedLogin As Boolean
    End Class

End Namespace

Namespace TALMEBEX.Infrastructure.Control

    ''' <summary>
    ''' Keeps a No Access and a Disabled flag per tree node and shows them: grey text for either.
    ''' </summary>
    Public Class WICExtender
        Private ReadOnly _noAccess As New HashSet(Of TreeNode)
        Private ReadOnly _disabled As New HashSet(Of TreeNode)

        Public Function GetNoAccess(ByVal node As TreeNode) As Boolean
            Return _noAccess.Contains(node)
        End Function

        Public Function GetDisabled(ByVal node As TreeNode) As Boolean
            Return _disabled.Contains(node)
        End Function

        Public Sub SetNoAccess(ByVal node As TreeNode, ByVal value As Boolean)
            SetFlag(_noAccess, node, value)
        End Sub

        Public Sub SetDisabled(ByVal node As TreeNode, ByVal value As Boolean)
            SetFlag(_disabled, node, value)
        End Sub

        Private Sub SetFlag(ByVal flags As HashSet(Of TreeNode), ByVal node As TreeNode, ByVal value As Boolean)
            If node Is Nothing Then Return
            If value Then flags.Add(node) Else flags.Remove(node)
            node.ForeColor = If(GetNoAccess(node) OrElse GetDisabled(node), SystemColors.GrayText, SystemColors.WindowText)
        End Sub
    End Class

    Public Class WICComboBox
        Inherits ComboBox
    End Class

    Public Class NavigatorUserControl
        Inherits UserControl
        Public ReadOnly cboNavigator As New WICComboBox()
    End Class

End Namespace
