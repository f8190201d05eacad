' Builds and tears down the clinic-services menus and toolbar items by raising presenter events
' that carry ToolStripMenuItems or menu names, and by removing items from the "MainToolbar" UI
' extension site. AddMenuItems picks what to add from popup mode, the food-benefit delivery
' parameter, whether the current view is a search view, and unit permissions scoped to the loaded
' family. RemoveMenuItems undoes that set, reusing the exact name strings the Add methods used.
' The class also reacts to the "RefreshFamily" topic, starts a new family by fetching a
' forward-facing id, relays system messages while putting focus back on the previously active
' control, and reports food-package verification results.
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.Services
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.SecurityController.Interface.Services
Imports TALMEBEX.ForwardFacingIDController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.EnterpriseLibrary.Validation
Imports TALMEBEX.CSViewModule.Enumerations
Imports TALMEBEX.Infrastructure.Control

Partial Public MustInherit Class ClinicServicePresenter(Of TView)
    Inherits Presenter(Of TView)

#Region " Class Member Declarations "

    'Custom Menu Objects

#End Region

#Region " Add Toolstrip Objects "

    ''' <summary>
    ''' The caption, the Tag and the string later passed to DeleteClinicServiceFileMenu are the same
    ''' text, so renaming one of them without the others would leave the item behind when menus are
    ''' removed.
    ''' </summary>
    Protected Sub AddFind()
        Dim menu As New ToolStripMenuItem("Find")
        menu.Tag = "Find"
        menu.ShowShortcutKeys = True
        AddHandler menu.Click, AddressOf OnFind
        RaiseEvent UpdateClinicServiceFileMenu(Me, New EventArgs(Of ToolStripMenuItem)(menu))
    End Sub

    ''' <summary>
    ''' The item is always added; enable only sets its starting Enabled state, so a user without
    ''' permission sees it greyed out rather than missing.
    ''' </summary>
    Protected Sub AddDocumentScan(ByVal enable As Boolean)
        Dim menu As New ToolStripMenuItem("Document Scan")
        menu.Tag = "Document Scan"
        menu.Enabled = enable
        menu.ShowShortcutKeys = True
        AddHandler menu.Click, AddressOf OnDocumentScan
        RaiseEvent UpdateClinicServiceFileMenu(Me, New EventArgs(Of ToolStripMenuItem)(menu))
    End Sub

    Protected Sub AddSignatureHistory()
        Dim menu As New ToolStripMenuItem("Signature History")
        menu.Tag = "Signature History"
        menu.ShowShortcutKeys = True
        AddHandler menu.Click, AddressOf OnSignatureHistory
        RaiseEvent UpdateClinicServiceFileMenu(Me, New EventArgs(Of ToolStripMenuItem)(menu))
    End Sub

    ''' <summary>
    ''' Method to add the R&R Signature Capture Menu to the Menubar
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub AddRRSignatureCapture(ByVal enable As Boolean)
        ' In ToolStripMenuItem text a doubled ampersand shows as one literal "&" instead of
        ' marking a mnemonic key, and RemoveRRSignatureCapture passes this same doubled string, so
        ' both places must keep "&&".
        Dim menu As New ToolStripMenuItem("R&&R Signature Capture")
        menu.Tag = "R&&R Signature Capture"
        menu.Enabled = enable
        menu.ShowShortcutKeys = True
        AddHandler menu.Click, AddressOf OnRRSignatureCapture
        RaiseEvent UpdateClinicServiceFileMenu(Me, New EventArgs(Of ToolStripMenuItem)(menu))
    End Sub

    ''' <summary>
    ''' AddMenuItems calls this only when the delivery method is not EBT.
    ''' </summary>
    Protected Sub AddChangeMICRPrinter()
        Dim menu As New ToolStripMenuItem("Change MICR Printer")
        menu.Tag = "Change MICR Printer"
        menu.ShowShortcutKeys = True
        AddHandler menu.Click, AddressOf OnChangeMICRPrinter
        RaiseEvent UpdateClinicServiceFileMenu(Me, New EventArgs(Of ToolStripMenuItem)(menu))
    End Sub

#End Region

#Region " Remove Toolstrip Objects "

    ''' <summary>
    ''' Removes the family, foster and hidden-member label items from the main toolbar site.
    ''' </summary>
    Protected Sub RemoveToolstripLabel()
        Dim theSite As UIExtensionSite = Me.WorkItem.UIExtensionSites("MainToolbar")
        theSite.Remove(_lblFamily)
        theSite.Remove(_lblFamilyData)
        theSite.Remove(_lblFoster)
        theSite.Remove(_lblHiddenMember)
        theSite.Remove(_toolStripHiddenLabelFirst)
        theSite.Remove(_toolStripHiddenLabelSecond)
        theSite.Remove(_toolStripHiddenLabelPrim)
    End Sub

    Protected Sub RemoveNewFamily()
        ' The guard only covers the toolbar button; the menu delete event is raised either way, so
        ' this can be called before the button exists or more than once.
        If Not _newFamilyButton Is Nothing Then
            ' Detaching the click handler stops the presenter from reacting if the button object
            ' is kept and shown again.
            RemoveHandler _newFamilyButton.Click, AddressOf OnNewFamily
            Me.WorkItem.UIExtensionSites("MainToolbar").Remove(Me._newFamilyButton)
        End If
        RaiseEvent DeleteClinicServiceFileMenu(Me, New EventArgs(Of String)("New Family"))
    End Sub

    Protected Sub RemoveRefresh()
        If Not _refresh Is Nothing Then
            RemoveHandler _refresh.Click, AddressOf OnRefresh
            Me.WorkItem.UIExtensionSites("MainToolbar").Remove(Me._refresh)
        End If
        RaiseEvent DeleteClinicServiceFileMenu(Me, New EventArgs(Of String)("Refresh"))
    End Sub

    Protected Sub RemoveRecentFamily()
        ' Unlike the other two removers, no click handler is detached here.
        If Not _toolStripRecentFamily Is Nothing Then
            Me.WorkItem.UIExtensionSites("MainToolbar").Remove(Me._toolStripRecentFamily)
        End If
        RaiseEvent DeleteClinicServiceFileMenu(Me, New EventArgs(Of String)("Recent Family"))
    End Sub

#End Region

#Region " Add Menu Items "

    ''' <summary>
    ''' Default overload that also reloads system messages.
    ''' </summary>
    Public Sub AddMenuItems()
        AddMenuItems(True)
    End Sub

    Public Sub AddMenuItems(ByVal loadMessages As Boolean)
        ' In popup mode nothing is added at all, and RemovePrintoutMenuItems and RemoveMenuItems
        ' return early in the same mode to match.
        If Not Me._inPopupMode Then 'can't execute in popup window.
            ' The value is trimmed and upper-cased before comparing, so " ebt" and "EBT" both
            ' select the card-activities menu instead of the MICR printer item.
            Dim isEBTDelivery As Boolean = (Me.WorkItem.Services.Get(Of ISystemParameterService)().GetSystemParameter("System.FoodBenefitDeliveryMethod").CharacterValue.Trim.ToUpper = "EBT")

            ' Add the Edit main menu
            RaiseEvent AddMainMenuEdit(Me, New EventArgs(Of String)("Edit"))


            ' Add the View main menu
            RaiseEvent AddMainMenuView(Me, New EventArgs(Of String)("View"))

            ' Add the Printout main menu
            RaiseEvent AddMainMenuPrintout(Me, New EventArgs(Of String, Integer)("Pout", 4))

            ' Add Shortcut key
            Me.AddShowOverAgeAndDeceased()

            ' The True argument asks the CompositeUI service collection to throw when the service
            ' is missing rather than return Nothing.
            Dim securityService As ISecurityService = Me.WorkItem.Services.Get(Of ISecurityService)(True)

            ' The task is always added, but it is enabled only when this permission exists and
            ' CanExecute is set.
            Dim viewUploadDeltasPermission As IUnitAccess = securityService.GetUnitPermission("CS", "MN View and Upload Deltas")

            'Always enable the view and upload delta task in all views.
            Me.AddViewUploadUnappliedDataTask("View/Upload Unapplied Deltas", "View/Upload Unapplied Deltas", Not viewUploadDeltasPermission Is Nothing AndAlso viewUploadDeltasPermission.CanExecute)

            ' Fetched once here and reused for the family permissions below and the transfer-only
            ' save check.
            Dim clinicServicesDataModuleService As IClinicServicesDataModuleService = Me.WorkItem.Services.Get(Of IClinicServicesDataModuleService)()

            If Not isEBTDelivery Then
                ' Add the Change MICR Printer menu
                Me.AddChangeMICRPrinter()
            Else

                ' Five execute-permission levels are passed to AddMainMenuCardActivities in a
                ' fixed order: card balance, unlock PIN, benefit inquiry, print family food
                ' benefits, change PIN; the handler reads them by position.
                Dim cardBalancePermission As String = GetExecutePermissionLevel("MN Card Balance")
                Dim unlockPINPermission As String = GetExecutePermissionLevel("MN Unlock PIN")
                Dim benefitinquiryPermission As String = GetExecutePermissionLevel("MN Benefit Inquiry")
                Dim printFamilyFoodBenefitsPermission As String = GetExecutePermissionLevel("MN Print Family Food Benefits")
                Dim changePINPermission As String = GetExecutePermissionLevel("MN Change PIN")
                RaiseEvent AddMainMenuCardActivities(Me, New EventArgs(Of String, String, String, String, String)(cardBalancePermission, unlockPINPermission, benefitinquiryPermission, printFamilyFoodBenefitsPermission, changePINPermission))

            End If


            ' Recent Family is added in every non-popup view, search views included.
            Me.AddRecentFamily()

            ' Search views, and transfer-only users when a view form is present, get none of the
            ' family-specific items below.
            If Not IsSearchView() Then

                'Add Refresh
                Me.AddRefresh()
                'Add Signature History
                Me.AddSignatureHistory()

                ' These start as Nothing and False, so with no family loaded both R&R capture and
                ' document scan are added disabled.
                Dim rrCapturePermission As IUnitAccess = Nothing
                Dim hasNonSignedSiApplication As Boolean
                Dim documentScanPermission As IUnitAccess = Nothing

                If Not clinicServicesDataModuleService.BenefitFamily Is Nothing Then
                    ' Permissions here are looked up for the loaded family's local agency and
                    ' clinic, not only the unit.
                    rrCapturePermission = securityService.GetUnitPermission("CS", "MN RR Signature Capture", clinicServicesDataModuleService.BenefitFamily.LocalAgencyId, clinicServicesDataModuleService.BenefitFamily.ClinicId)
                    ' True only when the list exists and holds at least one participant.
                    hasNonSignedSiApplication = Not clinicServicesDataModuleService.BenefitFamily.CurrentActiveandPendingParticipantsWithNoSIRecord Is Nothing AndAlso clinicServicesDataModuleService.BenefitFamily.CurrentActiveandPendingParticipantsWithNoSIRecord.Count > 0
                    documentScanPermission = securityService.GetUnitPermission("CS", "MN Document Scan", clinicServicesDataModuleService.BenefitFamily.LocalAgencyId, clinicServicesDataModuleService.BenefitFamily.ClinicId)
                End If
                ' R&R capture is enabled only when the user can view or edit and some participant
                ' lacks an SI record, e.g. CanView False, CanEdit True and a count of 1 gives
                ' True; either right with a count of 0 gives False; no permission gives False.
                Me.AddRRSignatureCapture(If(rrCapturePermission Is Nothing OrElse (Not rrCapturePermission.CanView AndAlso Not rrCapturePermission.CanEdit), False, hasNonSignedSiApplication))
                ' Document scan depends only on the view or edit right, not on the participants.
                Me.AddDocumentScan(Not documentScanPermission Is Nothing AndAlso (documentScanPermission.CanView OrElse documentScanPermission.CanEdit))

                'Enable print out items
                Me.AddPrintoutMenuItems()
            End If

            'Add Find
            Me.AddFind()

            Me.AddNewFamily()

            ' Add save task
            If Not IsSearchView() Then
                ' Save is added only outside search views.
                Me.AddSaveTask("Save", "&Save")
            End If

            If Not clinicServicesDataModuleService Is Nothing Then
                ' IsSearchView reports transfer-only users as a search view when a view form is
                ' present, so this check is what gives them Save.
                If clinicServicesDataModuleService.HasAccessOnlyToTransferFamily Then
                    Me.AddSaveTask("Save", "&Save")
                End If
            End If

            ' Fired on the global scope after the menu and toolbar items are added and before the
            ' labels, so subscribers in any work item see the full item set.
            Me.WorkItem.EventTopics("ReverseToolbarItems").Fire(Me, New EventArgs, Me.WorkItem, PublicationScope.Global)

            Me.AddToolBarLabels()

            ' Passing False lets a caller rebuild the menus without reloading system messages.
            If loadMessages Then
                RaiseEvent LoadSystemMessages(Me, New EventArgs)
            End If

            ' Family alerts are loaded only outside search views.
            If Not IsSearchView() Then
                RaiseEvent LoadFamilyAlerts(Me, New EventArgs)

            End If
        End If
    End Sub

#End Region

#Region " Remove Menu Items "

    Public Sub RemovePrintoutMenuItems()
        If Me._inPopupMode Then
            Exit Sub
        End If
        RaiseEvent ClearClinicServicePrintoutMenu(Me, New EventArgs)
    End Sub

    Public Sub RemoveSignatureHistory()
        RaiseEvent DeleteClinicServiceFileMenu(Me, New EventArgs(Of String)("Signature History"))
    End Sub

    Public Sub RemoveRRSignatureCapture()
        RaiseEvent DeleteClinicServiceFileMenu(Me, New EventArgs(Of String)("R&&R Signature Capture"))
    End Sub

    Public Sub RemoveDocumentScan()
        RaiseEvent DeleteClinicServiceFileMenu(Me, New EventArgs(Of String)("Document Scan"))
    End Sub

    ''' <summary>
    ''' Reverses AddMenuItems using the same name strings; in popup mode nothing was added, so it
    ''' returns at once.
    ''' </summary>
    Public Sub RemoveMenuItems()

        If Me._inPopupMode Then
            Exit Sub
        End If

        'Remove Save menu
        Me.RemoveSaveTask()

        'Remove Refresh
        RemoveRefresh()

        'Remove Recent Family
        RemoveRecentFamily()

        'New Family MN
        RemoveNewFamily()

        'Remove Find
        RaiseEvent DeleteClinicServiceFileMenu(Me, New EventArgs(Of String)("Find"))

        RemoveDocumentScan()

        'Remove Signature History
        RemoveSignatureHistory()

        'Remove R&R Signature Capture
        RemoveRRSignatureCapture()

        Me.RemoveViewUploadUnappliedDataTask()

        ' Raised whatever the delivery method, even though the item is added only for non-EBT.
        RaiseEvent DeleteClinicServiceFileMenu(Me, New EventArgs(Of String)("Change MICR Printer"))

        ' Remove the toolbar labels
        Me.RemoveToolstripLabel()

        'Remove the Edit main menu
        RaiseEvent DeleteEditMenu(Me, New EventArgs)

        ' The delivery method is read again here, not remembered from AddMenuItems, so the card
        ' menu is deleted according to the parameter's current value.
        If Me.WorkItem.Services.Get(Of ISystemParameterService)().GetSystemParameter("System.FoodBenefitDeliveryMethod").CharacterValue.Trim.ToUpper = "EBT" Then
            RaiseEvent DeleteCardActivitiesMenu(Me, New EventArgs)
        End If
        ' Remove the Printout main menu
        RaiseEvent DeletePoutMenu(Me, New EventArgs)

        ' Remove the View main menu
        RaiseEvent DeleteViewMenu(Me, New EventArgs)

        'Remove Messages
        Me.ClearSystemMessages()

        ' Clears the card benefits board, food-benefit alerts, family alerts and system messages,
        ' which AddMenuItems did not add directly.
        RaiseEvent RemoveCardBenefitsBoard(Me, New EventArgs)

        RaiseEvent RemoveFoodBenefitsAlerts(Me, New EventArgs)

        RaiseEvent RemoveFamilyAlerts(Me, New EventArgs)

        'remove system messages.
        RaiseEvent RemoveSystemMessages(Me, New EventArgs)

    End Sub

#End Region

    ''' <summary>
    ''' Matches the view form's trimmed, upper-cased name against seven fixed names, e.g.
    ''' "SimpleSearch " becomes "SIMPLESEARCH" and counts; when ViewForm is Nothing it returns False
    ''' even for transfer-only users.
    ''' </summary>
    Private Function IsSearchView() As Boolean
        Dim returnValue As Boolean

        Dim clinicServicesDataModuleService As IClinicServicesDataModuleService = Me.WorkItem.Services.Get(Of IClinicServicesDataModuleService)()

        If Not Me.ViewForm Is Nothing Then
            If Me.ViewForm.Name.Trim.ToUpper = "SIMPLESEARCH" OrElse _
                Me.ViewForm.Name.Trim.ToUpper = "ADVANCEDSEARCH" OrElse _
                Me.ViewForm.Name.Trim.ToUpper = "WAITINGLISTSEARCHVIEW" OrElse _
                Me.ViewForm.Name.Trim.ToUpper = "FAMILYSEARCH" OrElse _
                Me.ViewForm.Name.Trim.ToUpper = "BF_PC_ASSIGNMENTSEARCH" OrElse _
                Me.ViewForm.Name.Trim.ToUpper = "BF_PC_CASELOADSEARCH" OrElse _
                Me.ViewForm.Name.Trim.ToUpper = "BENEFITAVAILABLELIST" OrElse _
                (Not clinicServicesDataModuleService Is Nothing AndAlso _
                clinicServicesDataModuleService.HasAccessOnlyToTransferFamily) Then

                returnValue = True

            End If

        End If

        Return returnValue

    End Function


    Private Sub OnChangeClinic(ByVal sender As Object, ByVal e As System.EventArgs)

    End Sub

    ''' <summary>
    ''' The active control is saved before SendMessages is raised so focus can be put back on it
    ''' afterwards.
    ''' </summary>
    Public Sub SendSystemMessages(ByVal messages As ClientList(Of cErrorMessage))
        Dim currentFocusedControl As Control = Nothing
        If Not ViewForm Is Nothing Then
            currentFocusedControl = Me.ViewForm.ActiveControl

        End If

        RaiseEvent SendMessages(Me, New EventArgs(Of ClientList(Of cErrorMessage))(messages))

        If Not currentFocusedControl Is Nothing Then
            ' The match is on the exact runtime type name, so a subclass with another name gets no
            ' focus back.
            Dim controlType As String = currentFocusedControl.GetType.Name
            Select Case controlType
                Case "WICComboBox"
                    CType(currentFocusedControl, WICComboBox).Focus()
                Case "TextBox", "YesNoType", "RadioButton", "WICDateTimePicker", _
                    "LinkLabel", "ToggleRadioButton", "WICTreeView"
                    currentFocusedControl.Focus()

                ' Focus goes to the inner navigator combo box rather than to the user control
                ' itself.
                Case "NavigatorUserControl"
                    'enable for contact name and providerNote controls
                    CType(currentFocusedControl, NavigatorUserControl).cboNavigator.Focus()

                ' Only the two named address containers are searched; the first
                ' NavigatorUserControl child gets focus and the method returns, and any other
                ' container gets no focus back.
                Case "ContainerControl"

                    Select Case currentFocusedControl.Name
                        Case "PhysicalAddressContainerControl", "MailingAddressContainerControl"
                            Dim container As ContainerControl = CType(currentFocusedControl, ContainerControl)

                            For Each childControl As Control In container.Controls
                                Dim childControlType As String = childControl.GetType.Name
                                Select Case childControlType
                                    Case "NavigatorUserControl"
                                        'enable for contact name and providerNote controls
                                        CType(childControl, NavigatorUserControl).cboNavigator.Focus()
                                        Return
                                End Select

                            Next

                    End Select

            End Select
        End If

    End Sub

#Region " SendSearchResultsID "

    ''' <summary>
    ''' Sends 0 as the forward-facing family id.
    ''' </summary>
    Protected Sub SendSearchResultsIds(ByVal id As Guid)
        RaiseEvent SendSearchResultID(Me, New EventArgs(Of Guid, Integer)(id, 0))
    End Sub

    Protected Sub SendSearchResultsId(ByVal id As Guid, ByVal FFFamilyId As Integer?)
        Dim newFFFamilyId As Integer = 0
        ' A missing id becomes 0, the same value SendSearchResultsIds sends.
        If FFFamilyId.HasValue Then
            newFFFamilyId = FFFamilyId.Value
        End If

        RaiseEvent SendSearchResultID(Me, New EventArgs(Of Guid, Integer)(id, newFFFamilyId))
    End Sub

    ''' <summary>
    ''' Transfers use their own event instead of SendSearchResultID.
    ''' </summary>
    Protected Sub SendSearchResultsForTransfer(ByVal id As Guid)
        RaiseEvent SetTransferFamily(Me, New EventArgs(Of Guid)(id))
    End Sub

#End Region

#Region " Actions "

    ''' <summary>
    ''' Runs on the UI thread when "RefreshFamily" fires; RefreshWithoutNavigation subscribes to the
    ''' same topic, so both run for one firing.
    ''' </summary>
    <EventSubscription("RefreshFamily", Thread:=ThreadOption.UserInterface)> _
    Protected Sub Refresh()
        Dim clinicServicesDataModuleService As IClinicServicesDataModuleService = Me.WorkItem.Services.Get(Of IClinicServicesDataModuleService)()
        If Not clinicServicesDataModuleService.BenefitFamily Is Nothing Then

            Dim familyId As Guid = clinicServicesDataModuleService.BenefitFamily.ID
            _isNewFamily = clinicServicesDataModuleService.BenefitFamily.isNew

            ' args.Second starts True and OnChangingCSUIArea can clear it to veto the refresh; it
            ' is checked right after.
            Dim args As New EventArgs(Of String, Boolean)("RefreshFamily", True)
            Me.OnChangingCSUIArea(Me, args)
            If args.Second Then
                ' The flag is True only while this refresh runs and is reset at the end of the
                ' branch.
                _isRefreshFamily = True
                Me.ClearSystemMessages()
                ' A new family cannot be reloaded by id, so a fresh forward-facing id is requested
                ' and sent with Guid.Empty, the same path NewFamily takes; an id of 0 or less
                ' means none is available.
                If _isNewFamily Then
                    Dim ffid As Integer = Me.WorkItem.Services.Get(Of IForwardFacingIDService)(True).GetFamilyForwardFacingID
                    If ffid <= 0 Then
                        MessageBox.Show("No Family IDs are available.", "New Family")
                    Else
                        RaiseEvent SendSearchResultID(Me, New EventArgs(Of Guid, Integer)(Guid.Empty, ffid))
                    End If

                Else

                    ' The mouse is locked around the reload and the view refresh, then unlocked.
                    LockMouse()
                    clinicServicesDataModuleService.GetBenefitFamily(familyId)
                    ' can be used to refresh the view
                    Me.OnRefreshFamily()
                    UnLockMouse()
                End If
                _isRefreshFamily = False
            End If

        End If

    End Sub

    <EventSubscription("RefreshFamily", Thread:=ThreadOption.UserInterface)> _
    Protected Sub RefreshWithoutNavigation()
        Dim clinicServicesDataModuleService As IClinicServicesDataModuleService = Me.WorkItem.Services.Get(Of IClinicServicesDataModuleService)()
        If Not clinicServicesDataModuleService.BenefitFamily Is Nothing Then
            Dim familyId As Guid = clinicServicesDataModuleService.BenefitFamily.ID


            ' This args object is not passed to OnChangingCSUIArea, so Second stays True and the
            ' reload runs whenever a family is loaded, new families included, with no mouse lock.
            Dim args As New EventArgs(Of String, Boolean)("RefreshFamily", True)
            If args.Second Then
                Me.ClearSystemMessages()
                clinicServicesDataModuleService.GetBenefitFamily(familyId)
                ' can be used to refresh the view
                Me.OnRefreshFamily()
            End If

        End If

    End Sub

    ''' <summary>
    '''On Click of New Family
    ''' </summary>
    ''' <remarks></remarks>
    Protected Sub NewFamily()
        ' OnChangingCSUIArea can clear Second to cancel, as in Refresh.
        Dim args As New EventArgs(Of String, Boolean)("nodeClinicServicesNewFamily", True)
        Me.OnChangingCSUIArea(Me, args)
        If args.Second Then
            Dim ffid As Integer = Me.WorkItem.Services.Get(Of IForwardFacingIDService)(True).GetFamilyForwardFacingID
            ' Stops before any menus are touched when no family id is available.
            If ffid <= 0 Then
                MessageBox.Show("No Family IDs are available.", "New Family")
                Exit Sub
            End If

            'clean up the menu items
            Me.RemoveMenuItems()
            RaiseEvent SendSearchResultID(Me, New EventArgs(Of Guid, Integer)(Guid.Empty, ffid))

            Me.OnCloseView(False)
        End If
    End Sub

#End Region

#Region "Special MessageDisplay"

    ''' <summary>
    ''' As the default property, Me(code) returns the public error text for that code;
    ''' DisplayPackageSwitchingChanges builds its header this way.
    ''' </summary>
    Default Public ReadOnly Property GetErrorMessage(ByVal errorCode As Integer) As String
        Get
            Return Me.WorkItem.Services.Get(Of ErrorMessageController.Interface.Services.IErrorMessageService)().GetErrorMessage(errorCode).PublicErrorDc
        End Get
    End Property



#End Region

#Region "Display ChangeFoodPackage Switching Messages"

    ''' <summary>
    ''' Displays a message with all the effective date verified successfully for FoodPackage.
    ''' If a day fails, then displays a message with error.
    ''' </summary>
    ''' <param name="changes">Dictionary with FoodPackage Name, EffectiveDate and VerificationStatus.</param>
    ''' <remarks></remarks>
    Public Sub DisplayPackageSwitchingChanges(ByVal changes As Dictionary(Of String, Dictionary(Of Date, Boolean)))

        Dim message As New Text.StringBuilder
        ' status ends as the AND of every entry: once one date fails it stays False.
        Dim status As Boolean = True
        message.AppendLine(Me(4815))


        'message to display when success.
        Dim successMessage As New Text.StringBuilder
        Dim errorMessage As New Text.StringBuilder
        For Each item As KeyValuePair(Of String, Dictionary(Of Date, Boolean)) In changes
            Dim packagename As String = item.Key
            Dim effectiveDatesAndStatus As Dictionary(Of Date, Boolean) = item.Value
            For Each itemD As KeyValuePair(Of Date, Boolean) In effectiveDatesAndStatus
                Dim effectiveDate As Date = itemD.Key
                Dim currentStatus As Boolean = itemD.Value
                'set final status. once it is set false then it stays false.
                If status Then status = currentStatus
                ' Each date goes to exactly one of two builders, each line preceded by a blank
                ' line; the builders are trimmed when joined below.
                If currentStatus Then
                    successMessage.AppendLine()
                    successMessage.AppendLine(packagename.Trim & " with an effective date of " & effectiveDate.ToShortDateString & "  verified successfully.")
                Else
                    errorMessage.AppendLine()
                    errorMessage.AppendLine(packagename.Trim & " with an effective date of " & effectiveDate.ToShortDateString & "  did not verify! Please correct the food package!")
                End If
            Next
        Next

        Dim messageBoxTitle As String = "Food Package"
        Dim messageIcon As MessageBoxIcon = Windows.Forms.MessageBoxIcon.Information
        Dim additionalMessage As String = String.Empty
        ' On any failure the title and icon switch to error, and the extra text for code 4840 and
        ' the failed lines come before the successful ones.
        If Not status Then
            messageBoxTitle = "Food Package - Verification Error"
            messageIcon = Windows.Forms.MessageBoxIcon.Error
            'update the message and icon.
            message.AppendLine()
            message.AppendLine(Me(4840))
            message.AppendLine()
            message.AppendLine(errorMessage.ToString.Trim)


        End If
        ' Successful lines are always appended; with an empty dictionary the dialog shows only the
        ' header text with the information icon.
        message.AppendLine()
        message.AppendLine(successMessage.ToString.Trim)
        MessageBox.Show(message.ToString, messageBoxTitle, MessageBoxButtons.OK, messageIcon)

        ' Family alerts for foods are refreshed after the user closes the dialog.
        UpdateFamilyAlerts(FamilyAlertUpdateData.Foods)
    End Sub

#End Region


End Class
