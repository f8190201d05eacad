' Builds a tree-view navigation menu for a composite UI shell and controls which of its nodes a
' user may select. BuildMenu and AdjustMenu create and trim the nodes. InitializeSecurity,
' DisableMenu and EnabledMenu then mark nodes on the extCSMenu extender as no-access or disabled,
' and the BeforeSelect handler refuses any node marked either way. An accepted click goes first to
' BeforeSelect, which asks the presenter whether the current screen may be left, and then to
' AfterSelect, which highlights the node and asks the presenter to load that node's modules. The
' Select…Node methods let the presenter move the highlight without running those checks.
Option Explicit On
Option Strict On

Imports Microsoft.Practices.CompositeUI.SmartParts
Imports Microsoft.Practices.ObjectBuilder
Imports TALMEBEX.Infrastructure.Interface.WICExtensions

<SmartPart()> _
Partial Public Class NavigationView
    Inherits System.Windows.Forms.UserControl
    Implements INavigationView

#Region " Member Variables "

    ''' <summary>
    ''' Stays Nothing until the Presenter property is set. OnLoad, both selection handlers and the
    ''' security methods all dereference it, so the injection must happen before any of them runs.
    ''' </summary>
    Private _presenter As NavigationViewPresenter = Nothing

#End Region

#Region " Constructors "

   ''' <summary>
   ''' The selection handlers are wired after InitializeComponent because tvwCSMenu only exists once
   ''' the designer code has created it. The Select…Node methods detach and reattach these same
   ''' handlers. RemoveHandler with a fresh delegate still finds the one added here because
   ''' delegates compare equal when they share method and instance.
   ''' </summary>
   Public Sub New()
      MyBase.New()

      'This call is required by the Windows Form Designer.
      InitializeComponent()

      'Add any initialization after the InitializeComponent() call

      AddHandler tvwCSMenu.BeforeSelect, _
           New TreeViewCancelEventHandler(AddressOf tvwCSMenu_BeforeSelect)
      AddHandler tvwCSMenu.AfterSelect, _
      New TreeViewEventHandler(AddressOf tvwCSMenu_AfterSelect)

   End Sub

#End Region

#Region " Methods and Properties "

   ''' <summary>
   ''' Stored only; nothing in this class reads the value back.
   ''' </summary>
   Public Property IsDisconnected() As Boolean Implements INavigationView.IsDisconnected
      Get
         Return _isDisconnected
      End Get
      Set(value As Boolean)
         _isDisconnected = value
      End Set
   End Property
   Private _isDisconnected As Boolean

   ''' <summary>
   ''' The string indexer looks up a top-level node by its Name key and yields Nothing when
   ''' BuildMenu has not yet added the Search node, so Expand then throws.
   ''' </summary>
   Public Sub ExpandTreeView() Implements INavigationView.ExpandTreeView

      Me.tvwCSMenu.Nodes(_topSearchNodeName).Expand()

   End Sub

#End Region

#Region " OnLoad "

    ''' <summary>
    ''' OnViewReady runs before MyBase.OnLoad raises the Load event. InitializeSecurity and
    ''' DisableMenu run after it and walk only the nodes already in the tree. Nodes added later by
    ''' BuildMenu or AdjustMenu carry no flags until those methods run again. DisableMenu runs last,
    ''' so every top-level menu except Search, New Family and Benefits Available List stays disabled
    ''' until EnabledMenu is called.
    ''' </summary>
    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        Me._presenter.OnViewReady()

        MyBase.OnLoad(e)

        Me.InitializeSecurity()
        Me.DisableMenu()

    End Sub

#End Region

#Region " TreeView "

#Region " Protected methods "

   ''' <summary>
   ''' Name of the root Search node. BuildSearchMenu assigns it, and BeforeSelect, DisableMenu,
   ''' EnabledMenu and ExpandTreeView match on it, so this one constant keeps them in step.
   ''' </summary>
   Private Const _topSearchNodeName As String = "nodeClinicServicesSearch"

    ''' <summary>
    ''' Every user selection passes through here. Select Case True takes the first case whose
    ''' expression is True, so order matters: group nodes are refused before any flag is read, and
    ''' the presenter is consulted only for nodes that passed both earlier checks.
    ''' </summary>
    Private Sub tvwCSMenu_BeforeSelect( _
              ByVal sender As Object, ByVal e As System.Windows.Forms.TreeViewCancelEventArgs)

      Select Case True

            ' These are informational nodes only.
            Case e.Node.Name = _topSearchNodeName, _
                 e.Node.Name = "nodeClinicServicesFamilyIntake", _
                 e.Node.Name = "nodeClinicServicesActivity", _
                 e.Node.Name = "nodeClinicServicesAssessment", _
                 e.Node.Name = "nodeClinicServicesCertificationTermination", _
                 e.Node.Name = "nodeClinicServicesEducationAndCare", _
                 e.Node.Name = "nodeClinicServicesFoodsPaperOnly", _
                 e.Node.Name = "nodeClinicServicesFoodsEBTOnly"

                ' These top-level group nodes only hold children, so selecting them is refused and
                ' expanding or collapsing is their only use.
                e.Cancel = True

                ' Don't allow users to select a node with No Access
            Case extCSMenu.GetNoAccess(e.Node) OrElse extCSMenu.GetDisabled(e.Node)

                ' Either extender flag is enough to block the node. NoAccess comes from
                ' InitializeSecurity; Disabled comes from DisableMenu and EnabledMenu.
                e.Cancel = True

            ' The presenter is asked only when no selection is already pending and no process is
            ' running. _selectingNode stays set from here until AfterSelect clears it, so a second
            ' click that arrives in between falls to Case Else and is refused.
            Case _selectingNode Is Nothing AndAlso Not _processIsOn

                'Ask the presenter if we can navigate away from the current screen
                e.Cancel = Not _presenter.CanMoveFromView(e.Node.Name)

                ' Remembering the accepted node marks that a selection is under way.
                If Not e.Cancel Then
                    _selectingNode = e.Node
                End If

            Case Else

                ' Reached while a selection is pending or while ProcessIsOn holds a nonzero count.
                ' Such a selection is cancelled without asking the presenter.
                e.Cancel = True

      End Select

    End Sub

   ''' <summary>
   ''' Handles the selections that BeforeSelect let through. Every node's back color is cleared
   ''' before this one is painted, so exactly one node stays highlighted.
   ''' </summary>
   Private Sub tvwCSMenu_AfterSelect(ByVal sender As Object, _
         ByVal e As System.Windows.Forms.TreeViewEventArgs)

      'Display the nodes in the modules

      ClearBackColor()

      ' LightGray is the selection highlight; ClearBackColor has just reset every other node to
      ' White.
      e.Node.BackColor = Color.LightGray

      ' The presenter receives the node's Name, not its Text, so renaming a node in a Build…Menu
      ' method changes what gets loaded.
      Me._presenter.LoadModules(e.Node.Name)

      ' Cleared only after LoadModules returns, so BeforeSelect still refuses selections attempted
      ' while the modules are loading.
      _selectingNode = Nothing

   End Sub

#End Region

#End Region

#Region " Treeview Presenter methods "

   ''' <summary>
   ''' Holds the node accepted by BeforeSelect and not yet handled by AfterSelect; Nothing when no
   ''' selection is in flight.
   ''' </summary>
   Private _selectingNode As TreeNode
   ''' <summary>
   ''' Cached result of _processOnCount &lt;&gt; 0, recomputed on each ProcessIsOn call;
   ''' BeforeSelect reads it to refuse navigation while a process is running.
   ''' </summary>
   Private _processIsOn As Boolean
   Private _processOnCount As Integer = 0

   ''' <summary>
   ''' Calls are counted so that overlapping processes nest. Example: True, True, False leaves the
   ''' count at 1, so navigation stays blocked until a second False brings it to 0. Any nonzero
   ''' count, including a negative one left by an extra False, counts as on.
   ''' </summary>
   Public Sub ProcessIsOn(ByVal yes As Boolean) Implements INavigationView.ProcessIsOn

      If yes Then
         _processOnCount += 1
      Else
         _processOnCount -= 1
      End If
      _processIsOn = (_processOnCount <> 0)

   End Sub

   ''' <summary>
   ''' Clears the selection and recomputes the NoAccess flags for the whole tree; Disabled flags
   ''' stay as they were.
   ''' </summary>
   Public Sub SetNavigation() Implements INavigationView.SetNavigation

        Me.tvwCSMenu.SelectedNode = Nothing

        Me.InitializeSecurity()

   End Sub

   ''' <summary>
   ''' Only the wait cursor locks the mouse; any other cursor, including the default, unlocks it. A
   ''' Nothing argument throws on the Equals call.
   ''' </summary>
   Public Sub SetCursor(ByVal theCursor As Cursor) Implements INavigationView.SetCursor

        If theCursor.Equals(Cursors.WaitCursor) Then
            Me._presenter.LockMouse()
        Else
            Me._presenter.UnlockMouse()
        End If

   End Sub

   ''' <summary>
   ''' Delegates entirely to the presenter; the tree's flags are not touched until
   ''' InitializeSecurity runs again.
   ''' </summary>
   Public Sub ResetSecurity()

      Me._presenter.ResetSecurity()

   End Sub

   ''' <summary>
   ''' Sets NoAccess on every node in two stages. The recursive pass derives each flag from the
   ''' node's Tag and its children. The steps after it override chosen nodes, found by display Text,
   ''' with rules the Tag pass cannot express. The overrides must come after the pass, or the pass
   ''' would overwrite them.
   ''' </summary>
   Public Sub InitializeSecurity()

        Dim theNode As TreeNode

      ' Assigns a No Access security level to all child nodes calling SetAccess recursively

        For Each theNode In Me.tvwCSMenu.nodes
            SetAccessToNode(theNode)
        Next

        'Check security access for new participant node
        theNode = GetNode(Me.tvwCSMenu.Nodes, "New Family")

        Dim hasAccess As Boolean = False

        If theNode IsNot Nothing Then

            ' New Family needs update access on the unit rather than the plain access the
            ' recursive pass checked for its Tag, so this replaces the flag just set from that
            ' same Tag.
            hasAccess = Me._presenter.GetUpdateAccessToUnit("IN Family")
            Me.extCSMenu.SetNoAccess(theNode, Not hasAccess)

        End If

        ' Rule determines if user can access the New Family / Transfer Participant functions.
        theNode = GetNode(Me.tvwCSMenu.Nodes, "Transfer Family")
        If theNode IsNot Nothing Then

            ' Transfer Family and its parent share one flag. Setting the parent here replaces the
            ' OR of children that SetAccessToNode computed, so from here on Activity's flag
            ' follows Transfer Family alone.
            hasAccess = Me._presenter.GetAccessToUnit("IN Family")
            Me.extCSMenu.SetNoAccess(theNode, Not hasAccess)
            If theNode.Parent IsNot Nothing Then
                Me.extCSMenu.SetNoAccess(theNode.Parent, Not hasAccess)
            End If
        End If

        ' Default to Search node enabled
        theNode = GetNode(Me.tvwCSMenu.Nodes, "Search")
        ' Simple and Advanced have no Tag, so the recursive pass marked them No Access, and Search
        ' took the OR of its children. These lines clear NoAccess on all three regardless of that
        ' result.
        Me.extCSMenu.SetNoAccess(theNode, False)

        theNode = GetNode(Me.tvwCSMenu.Nodes, "Simple")
        Me.extCSMenu.SetNoAccess(theNode, False)
        theNode = GetNode(Me.tvwCSMenu.Nodes, "Advanced")
        Me.extCSMenu.SetNoAccess(theNode, False)

        theNode = GetNode(Me.tvwCSMenu.Nodes, "Investigator Family")
        Dim investigatorSearchHasAccess As Boolean = False
        If theNode IsNot Nothing Then
            ' Investigator Family and Waiting List also have no Tag, so their flags come only from
            ' these execute-access checks.
            investigatorSearchHasAccess = Me._presenter.GetExecuteAccessToUnit("SR Investigator Family Search")
            Me.extCSMenu.SetNoAccess(theNode, Not investigatorSearchHasAccess)
        End If

        Dim waitingListhasAccess As Boolean = False

        theNode = GetNode(Me.tvwCSMenu.Nodes, "Waiting List")
        If theNode IsNot Nothing Then
            waitingListhasAccess = Me._presenter.GetExecuteAccessToUnit("SR Waiting List Search")
            Me.extCSMenu.SetNoAccess(theNode, Not waitingListhasAccess)
        End If

        '--- BF PC Assignment menu ---'
        theNode = GetNode(Me.tvwCSMenu.Nodes, "BF PC Assignment")
        Dim bfpcAssignmentSearchHasAccess As Boolean = False

        If Not theNode Is Nothing Then
            ' BF PC Assignment, BF PC Caseload and Benefits Available List do carry Tags, but here
            ' the plain access result from the recursive pass is replaced by execute access on a
            ' unit name.
            bfpcAssignmentSearchHasAccess = Me._presenter.GetExecuteAccessToUnit("SR BF PC Assignment")
            Me.extCSMenu.SetNoAccess(theNode, Not bfpcAssignmentSearchHasAccess)
        End If

        '--- BF PC Caseload menu ---'
        theNode = GetNode(Me.tvwCSMenu.Nodes, "BF PC Caseload")
        Dim bfpcCaseloadHasAccess As Boolean = False
        If Not theNode Is Nothing Then
            bfpcCaseloadHasAccess = Me._presenter.GetExecuteAccessToUnit("SR BF PC Caseload Search")
            Me.extCSMenu.SetNoAccess(theNode, Not bfpcCaseloadHasAccess)
        End If

        '--- Benefits Available List ---
        theNode = GetNode(Me.tvwCSMenu.Nodes, "Benefits Available List")
        Dim benefitsAvailableListHasAccess As Boolean = False
        If Not theNode Is Nothing Then
            benefitsAvailableListHasAccess = Me._presenter.GetExecuteAccessToUnit("SR Benefits Available List")
            Me.extCSMenu.SetNoAccess(theNode, Not benefitsAvailableListHasAccess)
        End If

    End Sub

    ''' <summary>
    ''' Returns whether the node, or any node below it, is accessible, and stores the opposite as
    ''' its NoAccess flag. A parent's result is the OR of its children, and its own Tag is not
    ''' consulted. A leaf's result comes from its Tag, and a leaf with no Tag is No Access. Example:
    ''' if only Blood under Assessment is accessible, Blood returns True, Assessment ends up
    ''' accessible, and the other seven children are No Access.
    ''' </summary>
    Private Function SetAccessToNode(ByVal node As TreeNode) As Boolean

        Dim hasAccess As Boolean

        ' GetNodeCount(True) counts all descendants, so it is above zero exactly when the node has
        ' any child.
        If node.GetNodeCount(True) > 0 Then

            Dim theNode As TreeNode

            For Each theNode In node.Nodes
                ' Or rather than OrElse: every child must be visited so each gets its own flag,
                ' even after a sibling has already returned True.
                hasAccess = hasAccess Or SetAccessToNode(theNode)
            Next

        ElseIf node.Tag IsNot Nothing Then

            hasAccess = Me._presenter.GetAccessToUnit(node.Tag.ToString())

        End If

        If node.Tag IsNot Nothing AndAlso _
        node.Tag.ToString() = "AC Retrieve Participant" Then

            ' A node tagged this way gets no flag of its own. Instead, the node whose Text is
            ' Retrieve Participant is set from access to the family unit, and that result is what
            ' the parent receives.
            Dim retrieveParticipantNode As TreeNode = GetNode(Me.tvwCSMenu.Nodes, "Retrieve Participant")

            If retrieveParticipantNode IsNot Nothing Then

                hasAccess = Me._presenter.GetAccessToUnit("IN Family")
                Me.extCSMenu.SetNoAccess(retrieveParticipantNode, Not hasAccess)

            End If

        Else

            extCSMenu.SetNoAccess(node, Not hasAccess)

        End If

        Return hasAccess

    End Function

    ''' <summary>
    ''' Depth-first, pre-order search by trimmed, case-sensitive Text. It checks a node before its
    ''' children and a whole subtree before later siblings, and returns the first match or Nothing.
    ''' Because matching is by label, duplicate labels resolve to whichever node comes first in the
    ''' tree.
    ''' </summary>
    Private Function GetNode(ByVal nodes As TreeNodeCollection, ByVal nodeText As String) As TreeNode

        Dim retNode As TreeNode = Nothing

        For Each node As TreeNode In nodes

            ' Look at this node first
            If node.Text.Trim().Equals(nodeText.Trim()) Then
                retNode = node
                Exit For
            End If

            ' Now check children
            If node.Nodes.Count > 0 Then

                ' Look for the node recursively in the children
                retNode = GetNode(node.Nodes, nodeText)

                ' A miss in one subtree leaves retNode Nothing, and the loop moves on to the next
                ' sibling.
                If retNode IsNot Nothing Then
                    Exit For
                End If
            End If
        Next

        Return retNode

    End Function

    ''' <summary>
    ''' Resets every node in the tree to White so the caller's LightGray marks a single node.
    ''' </summary>
    Private Sub ClearBackColor()

        For Each node As TreeNode In Me.tvwCSMenu.Nodes

            ClearBackColor(node)

        Next

    End Sub

    ''' <summary>
    ''' Recurses through the whole subtree, not just one level, so a highlight at any depth is
    ''' cleared.
    ''' </summary>
    Private Sub ClearBackColor(ByVal node As TreeNode)

        node.BackColor = Color.White

        For Each childNode As TreeNode In node.Nodes

            childNode.BackColor = Color.White

            ClearBackColor(childNode)

        Next

    End Sub

#End Region

#Region " Select node methods "

    ''' <summary>
    ''' Moves the selection on the presenter's behalf without the usual checks or a module load.
    ''' Both handlers are detached, so BeforeSelect neither cancels nor calls CanMoveFromView, and
    ''' AfterSelect does not call LoadModules. Unlike the other Select…Node methods, this one also
    ''' clears NoAccess on Transfer Family and its parent, so the user can click back to it.
    ''' </summary>
    Public Sub SelectTransferFamilyNode() Implements INavigationView.SelectTransferFamilyNode

        RemoveHandler tvwCSMenu.BeforeSelect, _
            New TreeViewCancelEventHandler(AddressOf tvwCSMenu_BeforeSelect)
        RemoveHandler tvwCSMenu.AfterSelect, _
            New TreeViewEventHandler(AddressOf tvwCSMenu_AfterSelect)

      ' Find searches all levels by Name and returns an empty array when nothing matches, so
      ' indexing with (0) throws if the Activity menu has not been built.
      Me.tvwCSMenu.SelectedNode = _
           Me.tvwCSMenu.Nodes.Find("nodeClinicServicesActivityTransferFamily", True)(0)

      ClearBackColor()

      Me.tvwCSMenu.SelectedNode.BackColor = Color.LightGray

      Me.extCSMenu.SetNoAccess(tvwCSMenu.SelectedNode, False)
      Me.extCSMenu.SetNoAccess(tvwCSMenu.SelectedNode.Parent, False)

        AddHandler tvwCSMenu.BeforeSelect, _
                New TreeViewCancelEventHandler(AddressOf tvwCSMenu_BeforeSelect)
        AddHandler tvwCSMenu.AfterSelect, _
                  New TreeViewEventHandler(AddressOf tvwCSMenu_AfterSelect)

    End Sub

    ''' <summary>
    ''' Same detach, select and reattach pattern: highlights the Simple search node without asking
    ''' the presenter or loading modules.
    ''' </summary>
    Public Sub SelectSearchNode() Implements INavigationView.SelectSearchNode

        RemoveHandler tvwCSMenu.BeforeSelect, _
            New TreeViewCancelEventHandler(AddressOf tvwCSMenu_BeforeSelect)
        RemoveHandler tvwCSMenu.AfterSelect, _
            New TreeViewEventHandler(AddressOf tvwCSMenu_AfterSelect)

        Me.tvwCSMenu.SelectedNode = _
             Me.tvwCSMenu.Nodes.Find("nodeClinicServicesSearchSimple", True)(0)
        ClearBackColor()
        Me.tvwCSMenu.SelectedNode.BackColor = Color.LightGray

        AddHandler tvwCSMenu.BeforeSelect, _
            New TreeViewCancelEventHandler(AddressOf tvwCSMenu_BeforeSelect)
        AddHandler tvwCSMenu.AfterSelect, _
                New TreeViewEventHandler(AddressOf tvwCSMenu_AfterSelect)

    End Sub

    ''' <summary>
    ''' Highlights Family under Family/Intake, following the same pattern as SelectSearchNode.
    ''' </summary>
    Public Sub SelectFamilyNode() Implements INavigationView.SelectFamilyNode

        RemoveHandler tvwCSMenu.BeforeSelect, _
            New TreeViewCancelEventHandler(AddressOf tvwCSMenu_BeforeSelect)
        RemoveHandler tvwCSMenu.AfterSelect, _
            New TreeViewEventHandler(AddressOf tvwCSMenu_AfterSelect)

        Me.tvwCSMenu.SelectedNode = _
             Me.tvwCSMenu.Nodes.Find("nodeClinicServicesFamilyIntakeFamily", True)(0)
        ClearBackColor()
        Me.tvwCSMenu.SelectedNode.BackColor = Color.LightGray

        AddHandler tvwCSMenu.BeforeSelect, _
           New TreeViewCancelEventHandler(AddressOf tvwCSMenu_BeforeSelect)

        AddHandler tvwCSMenu.AfterSelect, _
                New TreeViewEventHandler(AddressOf tvwCSMenu_AfterSelect)
    End Sub

    ''' <summary>
    ''' New Family is a top-level node, but Find with True searches every level anyway.
    ''' </summary>
    Public Sub SelectNewFamilyNode() Implements INavigationView.SelectNewFamilyNode

        RemoveHandler tvwCSMenu.BeforeSelect, _
            New TreeViewCancelEventHandler(AddressOf tvwCSMenu_BeforeSelect)
        RemoveHandler tvwCSMenu.AfterSelect, _
            New TreeViewEventHandler(AddressOf tvwCSMenu_AfterSelect)

        Me.tvwCSMenu.SelectedNode = _
            Me.tvwCSMenu.Nodes.Find("nodeClinicServicesNewFamily", True)(0)
        ClearBackColor()
        Me.tvwCSMenu.SelectedNode.BackColor = Color.LightGray

        AddHandler tvwCSMenu.BeforeSelect, _
            New TreeViewCancelEventHandler(AddressOf tvwCSMenu_BeforeSelect)
        AddHandler tvwCSMenu.AfterSelect, _
                New TreeViewEventHandler(AddressOf tvwCSMenu_AfterSelect)

    End Sub

    ''' <summary>
    ''' The Audit Trail node exists only in the EBT Foods menu, so this call throws when BuildMenu
    ''' built the paper menu instead.
    ''' </summary>
    Public Sub SelectAuditTrailNode() Implements INavigationView.SelectAuditTrailNode

        RemoveHandler tvwCSMenu.BeforeSelect, _
            New TreeViewCancelEventHandler(AddressOf tvwCSMenu_BeforeSelect)
        RemoveHandler tvwCSMenu.AfterSelect, _
            New TreeViewEventHandler(AddressOf tvwCSMenu_AfterSelect)

        Me.tvwCSMenu.SelectedNode = _
            Me.tvwCSMenu.Nodes.Find("nodeClinicServicesFoodsEBTOnlyAuditTrail", True)(0)
        ClearBackColor()
        Me.tvwCSMenu.SelectedNode.BackColor = Color.LightGray

        AddHandler tvwCSMenu.BeforeSelect, _
            New TreeViewCancelEventHandler(AddressOf tvwCSMenu_BeforeSelect)
        AddHandler tvwCSMenu.AfterSelect, _
                New TreeViewEventHandler(AddressOf tvwCSMenu_AfterSelect)
    End Sub

    ''' <summary>
    ''' Highlights Contact/Address under Family/Intake without running the selection checks.
    ''' </summary>
    Public Sub SelectAddressNode() Implements INavigationView.SelectAddressNode

        RemoveHandler tvwCSMenu.BeforeSelect, _
            New TreeViewCancelEventHandler(AddressOf tvwCSMenu_BeforeSelect)
        RemoveHandler tvwCSMenu.AfterSelect, _
            New TreeViewEventHandler(AddressOf tvwCSMenu_AfterSelect)

        Me.tvwCSMenu.SelectedNode = _
            Me.tvwCSMenu.Nodes.Find("nodeClinicServicesFamilyIntakeContactAddress", True)(0)
        ClearBackColor()
        Me.tvwCSMenu.SelectedNode.BackColor = Color.LightGray

        AddHandler tvwCSMenu.BeforeSelect, _
            New TreeViewCancelEventHandler(AddressOf tvwCSMenu_BeforeSelect)
        AddHandler tvwCSMenu.AfterSelect, _
                New TreeViewEventHandler(AddressOf tvwCSMenu_AfterSelect)
    End Sub

    ''' <summary>
    ''' Unlike the Select…Node methods, this leaves the handlers attached and does not reset back
    ''' colors, so the last highlighted node stays gray.
    ''' </summary>
    Public Sub UnSelectSearchNode() Implements INavigationView.UnSelectSearchNode
        Me.tvwCSMenu.SelectedNode = Nothing
    End Sub

#End Region

#Region " Menu building and disabling "

   ''' <summary>
   ''' Appends the top-level menus in a fixed order: Search, New Family, Benefits Available List
   ''' when included, Family/Intake, Assessment, Certification/Termination, Education and Care, one
   ''' Foods menu, then Activity. The tree is not cleared first, so a second call appends a second
   ''' full set, and GetNode then finds the first copy.
   ''' </summary>
   Public Sub BuildMenu(ByVal useVoterRegistration As Boolean, _
                        ByVal useFarmersMarket As Boolean, _
                        ByVal useEmergencyPreparedness As Boolean, _
                        ByVal foodBenefitDeliveryMethod As String) Implements INavigationView.BuildMenu
      ' Build the treeview this way. Each method adds children to the parent node and to the treeview.

      Dim ebtOnly As Boolean

        ' Any value other than FI or EBT leaves ebtOnly False and builds the paper Foods menu. A
        ' Nothing argument throws on Trim.
        If foodBenefitDeliveryMethod.Trim().ToUpper() = "FI" Then
            ebtOnly = False
        ElseIf foodBenefitDeliveryMethod.Trim().ToUpper() = "EBT" Then
            ebtOnly = True
        End If

        Me.BuildSearchMenu()

        Me.BuildNewFamilyMenu()

        ' Benefits Available List needs both an EBT delivery method and an EBTDeliveryMethod other
        ' than Online. Both sides are upper-cased, so that comparison ignores case. Example: FI
        ' never shows it; EBT with Online hides it; EBT with any other value shows it.
        If ((ebtOnly) AndAlso (Me._presenter.EBTDeliveryMethod.ToUpper() <> "Online".ToUpper())) Then
            Me.BuildBenefitsAvailableListMenu()
        End If

        Me.BuildFamilyIntakeMenu(useVoterRegistration)

        Me.BuildAssessmentMenu()

        Me.BuildCertificationTerminationMenu()

        Me.BuildEducationAndCareMenu()

        ' Only one Foods menu is built, so the node names depend on the delivery method: the
        ' EBTOnly names for EBT and the PaperOnly names otherwise. The group-node list in
        ' BeforeSelect covers both parents.
        If ebtOnly Then

            Me.BuildFoodsEBTOnlyMenu(useFarmersMarket)

        Else

            Me.BuildFoodsPaperOnlyMenu(useFarmersMarket, useEmergencyPreparedness)

        End If

        Me.BuildActivityMenu()

    End Sub

    ''' <summary>
    ''' Disables every top-level node and its direct children except Search, New Family and Benefits
    ''' Available List, which stay usable. Only two levels are touched, which covers the menus as
    ''' built here. Disabled is a separate flag from NoAccess, and BeforeSelect blocks on either.
    ''' </summary>
    Public Sub DisableMenu() Implements INavigationView.DisableMenu

        For Each theNode As TreeNode In Me.tvwCSMenu.Nodes

            If theNode.Name <> _topSearchNodeName AndAlso _
                theNode.Name <> "nodeClinicServicesNewFamily" AndAlso _
                theNode.Name <> "nodeClinicServicesBenefitsAvailableList" Then
                ' Example: Assessment and its eight children all become Disabled, while Search and
                ' its six children are left untouched.
                Me.extCSMenu.SetDisabled(theNode, True)
                For Each thechildnode As TreeNode In theNode.Nodes
                    Me.extCSMenu.SetDisabled(thechildnode, True)
                Next
            End If

        Next

    End Sub

    ''' <summary>
    ''' Re-enables every top-level node except Search and New Family. It then sets each child's
    ''' Disabled flag from the presenter's access for the child's Tag and from the two switches.
    ''' Every child visited must carry a Tag because Tag.ToString() is called on it, and each child
    ''' built under these menus here or in AdjustMenu has one.
    ''' </summary>
    Public Sub EnabledMenu(ByVal enablePregnancyRelatedNodes As Boolean, ByVal enableFeedingNode As Boolean) Implements INavigationView.EnabledMenu

        Dim hasAccess As Boolean

        For Each theNode As TreeNode In Me.tvwCSMenu.Nodes

            If theNode.Name <> _topSearchNodeName AndAlso _
                theNode.Name <> "nodeClinicServicesNewFamily" Then

                Me.extCSMenu.SetDisabled(theNode, False)
                For Each thechildnode As TreeNode In theNode.Nodes

                    ' This uses the presenter's node-level access check, not the unit-level checks
                    ' that InitializeSecurity uses.
                    hasAccess = Me._presenter.GetAccessToNode(thechildnode.Tag.ToString())

                    Select Case thechildnode.Name

                        Case "nodeClinicServicesAssessmentPregnancy", _
                             "nodeClinicServicesAssessmentBFPCDocumentation", _
                             "nodeClinicServicesEducationAndCareBFEquipment"

                            ' Disabled when the switch is off or access is missing. Example:
                            ' enablePregnancyRelatedNodes False with access True gives Not False
                            ' OrElse Not True = True, so the node is disabled.
                            Me.extCSMenu.SetDisabled(thechildnode, Not enablePregnancyRelatedNodes OrElse Not hasAccess)

                        Case "nodeClinicServicesAssessmentBreastfeeding"

                            ' Breastfeeding has its own switch, separate from the
                            ' pregnancy-related group above.
                            Me.extCSMenu.SetDisabled(thechildnode, Not enableFeedingNode OrElse Not hasAccess)

                        Case Else

                            Me.extCSMenu.SetDisabled(thechildnode, Not hasAccess)

                    End Select

                Next
            End If

        Next

    End Sub

   ''' <summary>
   ''' Each call allocates a new 8-point Tahoma italic Font for the node.
   ''' </summary>
   Private Sub ItalicizeNode(ByVal node As TreeNode)
      node.NodeFont = New Font("Tahoma", 8, FontStyle.Italic)
   End Sub

   ''' <summary>
   ''' Across the builders, Name drives Find, BeforeSelect and LoadModules, Text drives GetNode, and
   ''' Tag names the security unit. Here Simple, Advanced, Investigator Family and Waiting List have
   ''' no Tag, so their access comes only from the explicit checks in InitializeSecurity; the two BF
   ''' PC nodes do carry Tags.
   ''' </summary>
   Private Sub BuildSearchMenu()

      Dim nodeS As TreeNode = New TreeNode
      nodeS.Text = "Search"
      nodeS.Name = _topSearchNodeName
      Dim nodeSS As TreeNode = New TreeNode
      nodeSS.Text = "Simple"
      nodeSS.Name = "nodeClinicServicesSearchSimple"
      nodeS.Nodes.Add(nodeSS)
      nodeSS = New TreeNode
      nodeSS.Text = "Advanced"
      nodeSS.Name = "nodeClinicServicesSearchAdvanced"
      nodeS.Nodes.Add(nodeSS)

      ' --- BF PC Caseload ---
      nodeSS = New TreeNode
      nodeSS.Text = "BF PC Caseload"
      nodeSS.Name = "nodeClinicServicesSearchBFPCCaseload"
      nodeSS.Tag = "SR BF PC Caseload Search"
      nodeS.Nodes.Add(nodeSS)

      '--- BF PC Assignment ---'
      nodeSS = New TreeNode
      nodeSS.Text = "BF PC Assignment"
      nodeSS.Name = "nodeClinicServicesSearchBFPCAssignment"
      nodeSS.Tag = "SR BF PC Assignment"
      nodeS.Nodes.Add(nodeSS)

      ' --- Investigator Family ---
      nodeSS = New TreeNode
      nodeSS.Text = "Investigator Family"
      nodeSS.Name = "nodeClinicServicesSearchInvestigatorFamily"
      nodeS.Nodes.Add(nodeSS)

      ' --- Waiting List ---
        nodeSS = New TreeNode
        nodeSS.Text = "Waiting List"
        nodeSS.Name = "nodeClinicServicesSearchWaitingList"
        nodeS.Nodes.Add(nodeSS)

        Me.tvwCSMenu.Nodes.Add(nodeS)

   End Sub

   ''' <summary>
   ''' A single top-level leaf. Its Tag gives it an access entry, and having no children it is not a
   ''' group node, so it can be selected directly.
   ''' </summary>
   Private Sub BuildNewFamilyMenu()

      Dim nodeS As TreeNode = New TreeNode
      nodeS.Text = "New Family"
      nodeS.Name = "nodeClinicServicesNewFamily"
      nodeS.Tag = "IN Family" ' To check security
      Me.tvwCSMenu.Nodes.Add(nodeS)

   End Sub

   ''' <summary>
   ''' Built only from BuildMenu's EBT branch. DisableMenu leaves it enabled, like Search and New
   ''' Family.
   ''' </summary>
   Private Sub BuildBenefitsAvailableListMenu()

      Dim nodeS As TreeNode = New TreeNode
      nodeS.Text = "Benefits Available List"
        nodeS.Name = "nodeClinicServicesBenefitsAvailableList"
        nodeS.Tag = "SR Benefits Available List"
        Me.tvwCSMenu.Nodes.Add(nodeS)

   End Sub

   ''' <summary>
   ''' The optional Voter Registration node goes sixth, at index 5, after Certification Guide,
   ''' Family, Identity, Contact/Address and Income. AdjustMenu inserts it back at that same index.
   ''' </summary>
   Private Sub BuildFamilyIntakeMenu(ByVal includeVoterRegistrationNode As Boolean)

      Dim node As TreeNode = New TreeNode
        Dim theNode As TreeNode = New TreeNode

        ' ### LEVEL 2

        node.Text = "Family/Intake"
        node.Name = "nodeClinicServicesFamilyIntake"

        ' ### LEVEL 3
        theNode.Text = "Certification Guide"
        theNode.Name = "nodeClinicServicesFamilyIntakeCertificationGuide"
        theNode.Tag = "IN Certification Guide"
        ItalicizeNode(theNode)
        node.Nodes.Add(theNode)

        theNode = New TreeNode
        theNode.Text = "Family"
        theNode.Name = "nodeClinicServicesFamilyIntakeFamily"
        theNode.Tag = "IN Family"
        node.Nodes.Add(theNode)

        theNode = New TreeNode
        theNode.Text = "Identity"
        theNode.Name = "nodeClinicServicesFamilyIntakeIdentity"
        theNode.Tag = "IN Identity"
        ItalicizeNode(theNode)
        node.Nodes.Add(theNode)

        theNode = New TreeNode
        theNode.Text = "Contact/Address"
        theNode.Name = "nodeClinicServicesFamilyIntakeContactAddress"
        theNode.Tag = "IN Contact/Address"
        node.Nodes.Add(theNode)

        theNode = New TreeNode
        theNode.Text = "Income"
        theNode.Name = "nodeClinicServicesFamilyIntakeIncomeResidency"
        theNode.Tag = "IN Income/Residency"
        node.Nodes.Add(theNode)

        If includeVoterRegistrationNode Then

            theNode = New TreeNode
            theNode.Text = "Voter Registration"
            theNode.Tag = "IN Voter Registration"
            theNode.Name = "nodeClinicServicesFamilyIntakeVoterRegistration"
            node.Nodes.Add(theNode)

        End If

        theNode = New TreeNode
        theNode.Text = "Application"
        theNode.Name = "nodeClinicServicesFamilyIntakeApplication"
        theNode.Tag = "IN Application"
        ItalicizeNode(theNode)
        node.Nodes.Add(theNode)

        theNode = New TreeNode
        theNode.Text = "Participant Category"
        theNode.Name = "nodeClinicServicesFamilyIntakeParticipantCategory"
        theNode.Tag = "IN Participant Category"
        ItalicizeNode(theNode)
        node.Nodes.Add(theNode)

        theNode = New TreeNode
        theNode.Text = "Comments/Alerts"
        theNode.Name = "nodeClinicServicesFamilyIntakeCommentsAlerts"
        theNode.Tag = "IN Comments/Alerts"
        ItalicizeNode(theNode)
        node.Nodes.Add(theNode)

        Me.tvwCSMenu.Nodes.Add(node)

    End Sub

    ''' <summary>
    ''' Transfer Family and Retrieve Participant carry the same family-unit Tag, so the recursive
    ''' security pass gives them the same flag. InitializeSecurity later applies its own rule to
    ''' Transfer Family and its parent Activity.
    ''' </summary>
    Private Sub BuildActivityMenu()

        Dim node As TreeNode = New TreeNode
        Dim theNode As TreeNode = New TreeNode

        ' ### LEVEL 2
        node.Text = "Activity"
        node.Name = "nodeClinicServicesActivity"
        ' ### LEVEL 3
        theNode.Text = "Appointment History"
        theNode.Name = "nodeClinicServicesActivityAppointmentHistory"
        theNode.Tag = "AC Appointment History"
        node.Nodes.Add(theNode)
        theNode = New TreeNode
        theNode.Text = "Transfer Family"
        theNode.Name = "nodeClinicServicesActivityTransferFamily"
        theNode.Tag = "IN Family"
        node.Nodes.Add(theNode)
        theNode = New TreeNode
      theNode.Text = "Retrieve Participant"
      theNode.Name = "nodeClinicServicesActivityRetrieveParticipant"
      theNode.Tag = "IN Family"
      node.Nodes.Add(theNode)
      theNode = New TreeNode
      theNode.Text = "Survey"
      theNode.Name = "nodeClinicServicesActivitySurvey"
      theNode.Tag = "AC Survey"
      ItalicizeNode(theNode)
      node.Nodes.Add(theNode)
      theNode = New TreeNode
      theNode.Text = "Customer Service Log"
      theNode.Name = "nodeClinicServicesActivityCustomerServiceLog"
      theNode.Tag = "AC Customer Service Log"
      node.Nodes.Add(theNode)
      theNode = New TreeNode
      theNode.Text = "Participant Violations"
      theNode.Name = "nodeClinicServicesActivityParticipantViolations"
      theNode.Tag = "AC Participant Violations"
      ItalicizeNode(theNode)
      node.Nodes.Add(theNode)
      theNode = New TreeNode
      theNode.Text = "Admin Hearing"
      theNode.Name = "nodeClinicServicesActivityAdminHearing"
      theNode.Tag = "AC Administrative Hearing Log"
      ItalicizeNode(theNode)
      node.Nodes.Add(theNode)

      Me.tvwCSMenu.Nodes.Add(node)

    End Sub

    ''' <summary>
    ''' EnabledMenu matches the Pregnancy, BF PC Documentation and Breastfeeding Names to apply its
    ''' two switches, so renaming them here breaks that link.
    ''' </summary>
    Private Sub BuildAssessmentMenu()

        Dim node As TreeNode = New TreeNode
        Dim theNode As TreeNode = New TreeNode

        ' ### LEVEL 2
        node.Text = "Assessment"
        node.Name = "nodeClinicServicesAssessment"
        ' ### LEVEL 3
        theNode.Text = "Visit Summary"
        theNode.Name = "nodeClinicServicesAssessmentVisitSummary"
        theNode.Tag = "AS Visit Summary"
        ItalicizeNode(theNode)
        node.Nodes.Add(theNode)
        theNode = New TreeNode
        theNode.Text = "Pregnancy"
        theNode.Name = "nodeClinicServicesAssessmentPregnancy"
        theNode.Tag = "AS Pregnancy"
        ItalicizeNode(theNode)
        node.Nodes.Add(theNode)
        theNode = New TreeNode
        theNode.Text = "BF PC Documentation"
        theNode.Name = "nodeClinicServicesAssessmentBFPCDocumentation"
        theNode.Tag = "AS BF PC Documentation"
        ItalicizeNode(theNode)
        node.Nodes.Add(theNode)
        theNode = New TreeNode
        theNode.Text = "Anthropometrics"
        theNode.Name = "nodeClinicServicesAssessmentAnthropometrics"
        theNode.Tag = "AS Anthropometrics"
        ItalicizeNode(theNode)
        node.Nodes.Add(theNode)
        theNode = New TreeNode
        theNode.Text = "Blood"
        theNode.Name = "nodeClinicServicesAssessmentBlood"
        theNode.Tag = "AS Blood"
        ItalicizeNode(theNode)
        node.Nodes.Add(theNode)
        theNode = New TreeNode
        theNode.Text = "Breastfeeding"
        theNode.Name = "nodeClinicServicesAssessmentBreastfeeding"
        theNode.Tag = "AS Breastfeeding"
        ItalicizeNode(theNode)
        node.Nodes.Add(theNode)
        theNode = New TreeNode
        theNode.Text = "Nutrition Interview"
        theNode.Name = "nodeClinicServicesAssessmentNutritionInterview"
        theNode.Tag = "AS Nutrition Interview"
        ItalicizeNode(theNode)
        node.Nodes.Add(theNode)
        theNode = New TreeNode
        theNode.Text = "Risk"
        theNode.Name = "nodeClinicServicesAssessmentRisk"
        theNode.Tag = "AS Risk"
        ItalicizeNode(theNode)
      node.Nodes.Add(theNode)

      Me.tvwCSMenu.Nodes.Add(node)

    End Sub

    ''' <summary>
    ''' With a single child, this menu's access in SetAccessToNode equals that child's.
    ''' </summary>
    Private Sub BuildCertificationTerminationMenu()

        Dim node As TreeNode = New TreeNode
        Dim theNode As TreeNode = New TreeNode

        ' ### LEVEL 2
        node.Text = "Certification/Termination"
        node.Name = "nodeClinicServicesCertificationTermination"
        ' ### LEVEL 3
        theNode.Text = "Certification"
        theNode.Name = "nodeClinicServicesCertificationTerminationCertification"
        theNode.Tag = "CT Certification"
        ItalicizeNode(theNode)
        node.Nodes.Add(theNode)

        Me.tvwCSMenu.Nodes.Add(node)

    End Sub

    ''' <summary>
    ''' BF Equipment joins the pregnancy-related switch in EnabledMenu through its Name. The two
    ''' Referrals nodes carry Names beginning nodeClinicServicesFamilyIntake even though they sit
    ''' under Education and Care, and those Names are what LoadModules receives.
    ''' </summary>
    Private Sub BuildEducationAndCareMenu()

      Dim node As TreeNode = New TreeNode
      Dim theNode As TreeNode = New TreeNode

      ' ### LEVEL 2
      node.Text = "Education and Care"
      node.Name = "nodeClinicServicesEducationAndCare"
      ' ### LEVEL 3
      theNode = New TreeNode
      theNode.Text = "Referrals - Participant"
      theNode.Name = "nodeClinicServicesFamilyIntakeReferralsParticipant"
      theNode.Tag = "ED Referrals - Participant"
      ItalicizeNode(theNode)
      node.Nodes.Add(theNode)
      theNode = New TreeNode
      theNode.Text = "Referrals - Family"
      theNode.Name = "nodeClinicServicesFamilyIntakeReferralsFamily"
      theNode.Tag = "ED Referrals - Family"
      node.Nodes.Add(theNode)
      theNode = New TreeNode
      theNode.Text = "Nutrition Education"
      theNode.Name = "nodeClinicServicesEducationAndCareNutritionEducation"
      theNode.Tag = "ED Nutrition Education"
      ItalicizeNode(theNode)
      node.Nodes.Add(theNode)
      theNode = New TreeNode
      theNode.Text = "Care Plan - Participant"
      theNode.Name = "nodeClinicServicesEducationAndCareCarePlanParticipant"
      theNode.Tag = "ED Care Plan - Participant"
      ItalicizeNode(theNode)
      node.Nodes.Add(theNode)
      theNode = New TreeNode
      theNode.Text = "Care Plan - Family"
      theNode.Name = "nodeClinicServicesEducationAndCareCarePlanFamily"
      theNode.Tag = "ED Care Plan - Family"
      node.Nodes.Add(theNode)
        theNode = New TreeNode
        theNode.Text = "BF Equipment"
        theNode.Name = "nodeClinicServicesEducationAndCareBFEquipment"
        theNode.Tag = "ED BF Equipment"
        ItalicizeNode(theNode)
        node.Nodes.Add(theNode)

        Me.tvwCSMenu.Nodes.Add(node)

    End Sub

   ''' <summary>
   ''' The paper Foods menu ends with FMNP and then Manual FIs when they are included; AdjustMenu
   ''' keeps that order when it adds them back.
   ''' </summary>
   Private Sub BuildFoodsPaperOnlyMenu( _
                              ByVal includeFarmersMarketNode As Boolean, _
                              ByVal includeEmergencyPreparednessNode As Boolean)

      Dim node As TreeNode = New TreeNode
      Dim theNode As TreeNode = New TreeNode

      ' ### LEVEL 2
      node.Text = "Foods"
      node.Name = "nodeClinicServicesFoodsPaperOnly"
      ' ### LEVEL 3
      theNode.Text = "Food Package"
      theNode.Name = "nodeClinicServicesFoodsPaperOnlyFoodPackage"
      theNode.Tag = "FD Food Package"
      ItalicizeNode(theNode)
      node.Nodes.Add(theNode)
      theNode = New TreeNode
      theNode.Text = "Issuance Summary"
      theNode.Name = "nodeClinicServicesFoodsPaperOnlyFoodPackageHistory"
      theNode.Tag = "FD Issuance Summary"
      ItalicizeNode(theNode)
      node.Nodes.Add(theNode)
      theNode = New TreeNode
      theNode.Text = "Returned Formula"
      theNode.Name = "nodeClinicServicesFoodsPaperOnlyReturnedFormula"
      theNode.Tag = "FD Returned Formula"
      ItalicizeNode(theNode)
      node.Nodes.Add(theNode)
      theNode = New TreeNode
      theNode.Text = "Food Benefits"
      theNode.Name = "nodeClinicServicesFoodsPaperOnlyFoodBenefits"
      theNode.Tag = "FD Food Benefits"
      node.Nodes.Add(theNode)
        theNode = New TreeNode
        theNode.Text = "FI History"
        theNode.Name = "nodeClinicServicesFoodsPaperOnlyFIHistory"
        theNode.Tag = "FD FI History"
        node.Nodes.Add(theNode)
        If includeFarmersMarketNode Then
            theNode = New TreeNode
            theNode.Text = "FMNP"
            theNode.Name = "nodeClinicServicesFoodsPaperOnlyFMNP"
            theNode.Tag = "FD Farmers' Market"
            ItalicizeNode(theNode)
            node.Nodes.Add(theNode)
        End If
        If includeEmergencyPreparednessNode Then
            theNode = New TreeNode
            theNode.Text = "Manual FIs"
            theNode.Name = "nodeClinicServicesFoodsPaperOnlyManualFIs"
            theNode.Tag = "FD Manual FI"
            node.Nodes.Add(theNode)
        End If
        Me.tvwCSMenu.Nodes.Add(node)

    End Sub

    ''' <summary>
    ''' The EBT Foods menu has Card Operations and Audit Trail and never Manual FIs.
    ''' SelectAuditTrailNode depends on this menu being built.
    ''' </summary>
    Private Sub BuildFoodsEBTOnlyMenu(ByVal includeFarmersMarketNode As Boolean)

      Dim node As TreeNode = New TreeNode
      Dim theNode As TreeNode = New TreeNode

      ' ### LEVEL 2
      node.Text = "Foods"
      node.Name = "nodeClinicServicesFoodsEBTOnly"
      ' ### LEVEL 3
      theNode.Text = "Food Package"
      theNode.Name = "nodeClinicServicesFoodsEBTOnlyFoodPackage"
      theNode.Tag = "FD Food Package"
      ItalicizeNode(theNode)
      node.Nodes.Add(theNode)
      theNode = New TreeNode
      theNode.Text = "Issuance Summary"
      theNode.Name = "nodeClinicServicesFoodsEBTOnlyFoodPackageHistory"
      theNode.Tag = "FD Issuance Summary"
      ItalicizeNode(theNode)
      node.Nodes.Add(theNode)
      theNode = New TreeNode
      theNode.Text = "Returned Formula"
      theNode.Name = "nodeClinicServicesFoodsEBTOnlyReturnedFormula"
      theNode.Tag = "FD Returned Formula"
      ItalicizeNode(theNode)
      node.Nodes.Add(theNode)
      theNode = New TreeNode
      theNode.Text = "Card Operations"
      theNode.Name = "nodeClinicServicesFoodsEBTOnlyCardOperations"
      theNode.Tag = "FD Card Operations"
      node.Nodes.Add(theNode)
      theNode = New TreeNode
      theNode.Text = "Food Benefits"
      theNode.Name = "nodeClinicServicesFoodsEBTOnlyFoodBenefits"
      theNode.Tag = "FD Food Benefits"
      node.Nodes.Add(theNode)
      theNode = New TreeNode
      theNode.Text = "Audit Trail"
      theNode.Name = "nodeClinicServicesFoodsEBTOnlyAuditTrail"
      theNode.Tag = "FD Audit Trail"
      node.Nodes.Add(theNode)
      If includeFarmersMarketNode Then
        theNode = New TreeNode
        theNode.Text = "FMNP"
        theNode.Name = "nodeClinicServicesFoodsEBTOnlyFMNP"
        theNode.Tag = "FD Farmers' Market"
        ItalicizeNode(theNode)
        node.Nodes.Add(theNode)
      End If
      Me.tvwCSMenu.Nodes.Add(node)

    End Sub

    ''' <summary>
    ''' Brings the optional nodes in line with state settings after the menu is built. A setting
    ''' that is blank or equals NO removes its node; any other value adds the node if it is missing.
    ''' Nodes are found by display Text. Anything added here gets no NoAccess or Disabled flag until
    ''' InitializeSecurity, DisableMenu or EnabledMenu runs again.
    ''' </summary>
    Public Sub AdjustMenu() Implements INavigationView.AdjustMenu

        Dim nodeFoods As New TreeNode
        Dim nodeFamilyIntake As New TreeNode
        Dim theNode As New TreeNode
        Dim useFarmersMarket As String = Me._presenter.StateUseFarmersMarket
        Dim useEmergencyPreparedness As String = Me._presenter.StateEmergencyPreparedness
        Dim useVoterRegistration As String = Me._presenter.StateUseVoterRegistration
        Dim theOptionalNode As TreeNode = Nothing

        ' Found by Text; whichever Foods menu BuildMenu produced is found, since only one exists.
        ' If none exists, adding FMNP or Manual FIs below throws.
        nodeFoods = GetNode(Me.tvwCSMenu.Nodes, "Foods")

        nodeFamilyIntake = GetNode(Me.tvwCSMenu.Nodes, "Family/Intake")

        theOptionalNode = GetNode(Me.tvwCSMenu.Nodes, "FMNP")

        If String.IsNullOrWhiteSpace(useFarmersMarket) OrElse _
            useFarmersMarket.IsEqual("NO") Then

            If theOptionalNode IsNot Nothing Then

                theOptionalNode.Remove()

            End If

        Else

            ' An FMNP node that already exists is left as it is, so it keeps the Name it was built
            ' with.
            If (theOptionalNode Is Nothing) Then

                theNode = New TreeNode
                theNode.Text = "FMNP"

                If (Me._presenter.FoodBenefitDeliveryMethod.Trim().ToUpper() = "EBT") Then
                    theNode.Name = "nodeClinicServicesFoodsEBTOnlyFMNP"
                Else
                    ' On the paper menu, Manual FIs is removed before FMNP is appended, so the
                    ' block below can re-add it after FMNP and restore BuildFoodsPaperOnlyMenu's
                    ' order. Example: a menu ending FI History, Manual FIs becomes FI History,
                    ' FMNP, Manual FIs.
                    theOptionalNode = GetNode(Me.tvwCSMenu.Nodes, "Manual FIs")

                    If theOptionalNode IsNot Nothing Then

                        theOptionalNode.Remove()

                    End If

                    theNode.Name = "nodeClinicServicesFoodsPaperOnlyFMNP"
                End If

                theNode.Tag = "FD Farmers' Market"
                ItalicizeNode(theNode)
                nodeFoods.Nodes.Add(theNode)

            End If

        End If
        ' Manual FIs belongs only to the paper menu, so it is managed only when the delivery
        ' method is not EBT.
        If Not (Me._presenter.FoodBenefitDeliveryMethod.Trim().ToUpper() = "EBT") Then

            theOptionalNode = GetNode(Me.tvwCSMenu.Nodes, "Manual FIs")
            If String.IsNullOrWhiteSpace(useEmergencyPreparedness) OrElse _
                useEmergencyPreparedness.IsEqual("NO") Then

                If theOptionalNode IsNot Nothing Then

                    theOptionalNode.Remove()

                End If

            Else

                If (theOptionalNode Is Nothing) Then

                    theNode = New TreeNode
                    theNode.Text = "Manual FIs"
                    theNode.Name = "nodeClinicServicesFoodsPaperOnlyManualFIs"
                    theNode.Tag = "FD Manual FI"
                    nodeFoods.Nodes.Add(theNode)

                End If

            End If

        End If

        ' Voter Registration is handled last and regardless of delivery method.
        theOptionalNode = GetNode(Me.tvwCSMenu.Nodes, "Voter Registration")

        If String.IsNullOrWhiteSpace(useVoterRegistration) OrElse _
            useVoterRegistration.IsEqual("NO") Then

            If theOptionalNode IsNot Nothing Then

                theOptionalNode.Remove()

            End If
            Return
        Else

            If (theOptionalNode Is Nothing) Then

                theNode = New TreeNode
                theNode.Text = "Voter Registration"
                theNode.Tag = "IN Voter Registration"
                theNode.Name = "nodeClinicServicesFamilyIntakeVoterRegistration"
                ' Index 5 places it after Income, the position BuildFamilyIntakeMenu gives it, so
                ' the Family/Intake order matches a freshly built menu.
                nodeFamilyIntake.Nodes.Insert(5, theNode)
            End If

        End If

    End Sub

#End Region

#Region " Create New Presenter "

    ''' <summary>
    ''' CreateNew tells ObjectBuilder to build a fresh presenter and inject it here. The setter
    ''' links the presenter back to this view, so from then on the presenter can call
    ''' INavigationView members on it.
    ''' </summary>
    <CreateNew()> Public WriteOnly Property Presenter() As NavigationViewPresenter
        Set(ByVal Value As NavigationViewPresenter)
            _presenter = Value
            _presenter.View = Me
        End Set
    End Property

#End Region

End Class
