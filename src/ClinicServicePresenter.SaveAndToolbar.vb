' Handles the unsaved-changes prompt before the presenter moves on, saving the benefit family,
' closing the view, and building the shared toolbar labels, recent-family lists and File, View and
' Print menu items. The current family is read from the IClinicServicesDataModuleService held by
' the WorkItem, and every method asks the WorkItem for that service again rather than keeping it.
' AddToolBarLabels must run before UpdateFamilyHeader can show anything, because the label fields
' stay Nothing until then. Menu items are not placed directly: they are handed to the host through
' the UpdateClinicService*Menu events. A successful or blocked SaveBenefitFamily rebuilds the
' recent-family drop-downs.
Option Explicit On

Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports TALMEBEX.Infrastructure.Library
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.CSViewModule.ClinicServiceEvents
Imports TALMEBEX.SystemParameterController.Interface
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities
Imports TALMEBEX.UIOutPutController.Interface
Imports TALMEBEX.UIOutPutController.Interface.Services
Imports TALMEBEX.UIOutputImageController.Interface
Imports TALMEBEX.UIOutputImageController.Interface.Services
Imports TALMEBEX.UIOutputTemplateController.Interface
Imports TALMEBEX.UIOutputTemplateController.Interface.BusinessEntities
Imports TALMEBEX.UIOutputTemplateController.Interface.Services
Imports TALMEBEX.SecurityController.Interface.Services
Imports System.Drawing
Imports System.Collections.Generic
Imports System.Windows.Forms
Imports System.Text
Partial Public MustInherit Class ClinicServicePresenter(Of TView)
    Inherits Presenter(Of TView)

#Region "Private Variables"

#End Region

#Region "Save Methods"

    ''' <summary>
    ''' Asks whether the loaded family's pending edits should be saved and returns whether the
    ''' caller may go on. Yes saves through SaveBenefitFamily and clears the family dataset only if
    ''' that save succeeds. No discards the edits by clearing the dataset. Cancel returns False and
    ''' changes nothing. When nothing needs saving, or no family is loaded, the dataset is cleared
    ''' only if clearBenefitFamily is True.
    ''' </summary>
    Protected Function CheckAndSave(ByVal clearBenefitFamily As Boolean) As Boolean

        Dim clinicServices As IClinicServicesDataModuleService = WorkItem.Services.Get(Of IClinicServicesDataModuleService)()
        Dim continueAction As Boolean = True
        'Checks to see if the family needs to be saved
        'or if the user made no changes.
        If ViewForm IsNot Nothing Then
            'Following code is for LA name and Clinic name
            UpdateViewData()
            ' Validating first makes the control being edited run its validation before
            ' CheckIfSaveNeeded is asked, after UpdateViewData has pushed the view's agency and
            ' clinic names.
            ViewForm.Validate()
        End If

        ' A missing family skips the prompt and falls to the Else branch, where only
        ' clearBenefitFamily decides whether anything is cleared.
        If clinicServices.BenefitFamily IsNot Nothing AndAlso clinicServices.BenefitFamily.CheckIfSaveNeeded Then

            Select Case MessageBox.Show(WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(9041).PublicErrorDc, _
                                        "Save Confirmation", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)

                Case Windows.Forms.DialogResult.Yes
                    'Save Family Links
                    continueAction = SaveBenefitFamily()
                    If continueAction = True Then
                        ' Clearing waits for a successful save, so a failed save keeps the family
                        ' and its edits loaded and returns False to stop the caller.
                        clinicServices.ClearBenefitFamilyDataset()
                        _isNewFamily = False
                    End If

                Case Windows.Forms.DialogResult.No
                    continueAction = True
                    ' Choosing No throws away the unsaved edits by clearing the dataset, yet the
                    ' caller still proceeds.
                    clinicServices.ClearBenefitFamilyDataset()

                Case Windows.Forms.DialogResult.Cancel
                    ' Cancel leaves the family and its edits in place and tells the caller to
                    ' stop.
                    continueAction = False

            End Select
        Else
            If clearBenefitFamily Then
                clinicServices.ClearBenefitFamilyDataset()
            End If
        End If

        Return continueAction
    End Function

    ''' <summary>
    ''' Empty overridable hook; nothing in this file calls it.
    ''' </summary>
    Public Overridable Sub RefreshAfterSave()
    End Sub

    ''' <summary>
    ''' Same prompt as CheckAndSave with three differences: Yes calls the overridable Save instead
    ''' of SaveBenefitFamily, nothing is ever cleared, and a missing family returns False. For
    ''' example, with no family loaded the output prompt is told not to continue.
    ''' </summary>
    Public Overridable Function CheckAndSaveForUIOutputPrompt() As Boolean

        Dim clinicServices As IClinicServicesDataModuleService = WorkItem.Services.Get(Of IClinicServicesDataModuleService)()
        Dim continueAction As Boolean = True
        'Checks to see if the family needs to be saved
        'or if the user made no changes.
        If ViewForm IsNot Nothing Then
            'Following code is for LA name and Clinic name
            UpdateViewData()
            ViewForm.Validate()
        End If

        If clinicServices.BenefitFamily IsNot Nothing Then
            If clinicServices.BenefitFamily.CheckIfSaveNeeded Then
                Select Case MessageBox.Show(WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(9041).PublicErrorDc(),
                                            "Save Confirmation", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)

                    Case Windows.Forms.DialogResult.Yes
                        continueAction = Save()
                    Case Windows.Forms.DialogResult.No
                        continueAction = True
                    Case Windows.Forms.DialogResult.Cancel
                        continueAction = False
                End Select
            Else
                continueAction = True
            End If
        Else
            ' No family is loaded, so there is nothing for the caller to act on.
            continueAction = False
        End If


        Return continueAction
    End Function

    ''' <summary>
    ''' Prompt used before card activities. When propogate is False it returns False at once, with
    ''' no validation and no prompt. Unlike the other two checks it skips UpdateViewData, and a
    ''' missing family returns True.
    ''' </summary>
    Public Overridable Function CheckAndSaveForCardActivities(ByVal propogate As Boolean) As Boolean
        Dim clinicServices As IClinicServicesDataModuleService = WorkItem.Services.Get(Of IClinicServicesDataModuleService)()
        Dim continueAction As Boolean = True

        If propogate = False Then Return False

        'Checks to see if the family needs to be saved
        'or if the user made no changes.
        If ViewForm IsNot Nothing Then
            ViewForm.Validate()
        End If

        If clinicServices.BenefitFamily IsNot Nothing Then
            If clinicServices.BenefitFamily.CheckIfSaveNeeded Then
                Select Case MessageBox.Show(WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(9041).PublicErrorDc(),
                                        "Save Confirmation", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)

                    Case Windows.Forms.DialogResult.Yes
                        continueAction = Save()
                    Case Windows.Forms.DialogResult.No
                        ' Choosing No discards edits by reloading the family from the service by
                        ' its current ID. The mouse is locked, and _isRefreshFamily is raised
                        ' while OnRefreshFamily runs so that code can tell a reload is under way.
                        LockMouse()
                        _isRefreshFamily = True
                        ClearSystemMessages()
                        ' The ID is read from the family that is about to be replaced, so the same
                        ' family is read back without the unsaved edits.
                        clinicServices.GetBenefitFamily(clinicServices.BenefitFamily.ID)
                        OnRefreshFamily()
                        _isRefreshFamily = False
                        UnLockMouse()
                        continueAction = True
                    Case Windows.Forms.DialogResult.Cancel
                        continueAction = False
                End Select
            Else
                continueAction = True
            End If
        Else
            continueAction = True
        End If


        Return continueAction

    End Function

    'Save the Benefit Family Returns: Boolean
    '                                 True -> Save Succeed
    '                                 False -> Save Failed
    Protected Function SaveBenefitFamily() As Boolean
        ' The mouse is locked before the Try, and the Finally releases it even when the save
        ' throws.
        LockMouse()

        Try

            Dim clinicServices As IClinicServicesDataModuleService = WorkItem.Services.Get(Of IClinicServicesDataModuleService)()
            If ViewForm IsNot Nothing Then
                ViewForm.Validate()
            End If

            ' Only messages picked by GetErrorMessages block the save; all other queued messages
            ' are ignored here.
            Dim errorMessages As ClientList(Of cErrorMessage) = GetErrorMessages()
            If errorMessages.Count <= 0 Then
                ' PrepareToSave runs before the service save so the presenter can finish its data
                ' first.
                PrepareToSave()
                clinicServices.SaveBenefitFamily()
                SaveBenefitFamily = True
            Else
                MessageBox.Show(GetErrorMessagesString(errorMessages), "Information", MessageBoxButtons.OK, MessageBoxIcon.Information)
            End If
            ' The recent-family lists are rebuilt whether the save ran or was blocked, but not
            ' when an exception escapes the Try.
            UpdateRecentFamilyControlItems()
        Finally
            UnLockMouse()
        End Try

    End Function

    'Get error messages
    Private Function GetErrorMessages() As ClientList(Of cErrorMessage)
        ' Filters _errorMessages to entries whose MessageBoxType has a value equal to 16. Entries
        ' with no type are skipped. For example, types 16, Nothing and 32 give a list of one.
        Dim errorMessages As New ClientList(Of cErrorMessage)
        For Each errorMessage As cErrorMessage In _errorMessages
            If errorMessage.MessageBoxType.HasValue Then
                If errorMessage.MessageBoxType.Value = 16 Then
                    errorMessages.Add(errorMessage)
                End If
            End If
        Next
        Return errorMessages
    End Function

    Private Function GetErrorMessagesString(ByVal errorMessages As ClientList(Of cErrorMessage)) As String
        ' Each message text is followed by a newline, so two messages give two lines ending in a
        ' newline, and an empty list gives an empty string.
        Dim errorMessagesString As New StringBuilder
        For Each errorMessage As cErrorMessage In errorMessages
            errorMessagesString.Append(errorMessage.PublicErrorDc + Environment.NewLine)
        Next
        Return errorMessagesString.ToString
    End Function


#End Region

#Region "CloseView"

    ''' <summary>
    ''' This parameterless overload always removes the menu items.
    ''' </summary>
    Public Overridable Sub OnCloseView()
        OnCloseView(True)
    End Sub

    ''' <summary>
    ''' Steps run in order: CloseView, then menu items are removed if asked, then the view is
    ''' disposed when it implements IDisposable, and the presenter itself is disposed last.
    ''' </summary>
    Public Overridable Sub OnCloseView(ByVal removeMenuItems As Boolean)
        CloseView()

        If removeMenuItems Then
            Me.RemoveMenuItems()
        End If

        If TypeOf View Is IDisposable Then
            CType(View, IDisposable).Dispose()
        End If

        Dispose()

    End Sub

#End Region

#Region "Family Tool Bar Labels"

    Public Sub UpdateFamilyHeader()
        Dim clinicServices As IClinicServicesDataModuleService = WorkItem.Services.Get(Of IClinicServicesDataModuleService)()
        If clinicServices.BenefitFamily IsNot Nothing Then
            ' The hidden-member flag is shown only when the family has over-age or deceased
            ' members and they are not currently displayed. If ShowingOverAgeAndDeceased is True,
            ' the flag is False even when such members exist.
            UpdateFamilyHeader(clinicServices.BenefitFamily.OverAgeDeceasedExist AndAlso clinicServices.ShowingOverAgeAndDeceased = False,
                               clinicServices.BenefitFamily.FosterParticipants)
        Else
            ' With no family loaded, the hidden-member and foster labels are hidden and the family
            ' data label is cleared.
            UpdateFamilyHeader(False, 0)
        End If
    End Sub

    Public Sub UpdateFamilyHeader(ByVal showHidden As Boolean, ByVal fosterChildren As Integer)

        'Primary Endorser, Family ID,
        Dim clinicServices As IClinicServicesDataModuleService = WorkItem.Services.Get(Of IClinicServicesDataModuleService)()

        ' Each label is Nothing until AddToolBarLabels runs, so each is checked on its own, and a
        ' call made earlier updates nothing.
        If _lblFamilyData IsNot Nothing Then
            If clinicServices.BenefitFamily IsNot Nothing Then
                ' Text is the family ID, three spaces, the endorser name, twelve spaces, then the
                ' local agency and clinic ID and name.
                _lblFamilyData.Text = clinicServices.BenefitFamily.FFFamilyID.ToString() & "   " & _
                                      clinicServices.BenefitFamily.EndorserFullNameExcludingMnemonics & _
                                      "            " & clinicServices.BenefitFamily.LAClinicIdAndNameExcludingMnemonics
            Else
                _lblFamilyData.Text = String.Empty
            End If
        End If

        If _lblHiddenMember IsNot Nothing Then
            _lblHiddenMember.Visible = showHidden
        End If

        If _lblFoster IsNot Nothing Then
            ' A count of zero or less hides the label; a count of 2 shows "Foster=2".
            If fosterChildren > 0 Then
                _lblFoster.Text = "Foster=" & fosterChildren.ToString()
                _lblFoster.Visible = True
            Else
                _lblFoster.Visible = False
            End If
        End If

    End Sub

#End Region

#Region " Controls "

    ''' <summary>
    ''' Rebuilds the menu and toolbar recent-family drop-downs in step from RecentlyReadFamilies,
    ''' and only when both exist. Each item's Tag holds the family, local agency and clinic IDs
    ''' joined by commas, and clicks go to OnRecentFamily.
    ''' </summary>
    Private Sub UpdateRecentFamilyControlItems()
        Dim clinicServices As IClinicServicesDataModuleService = WorkItem.Services.Get(Of IClinicServicesDataModuleService)()
        Dim index As Integer = 0
        If _menuItemRecentFamily IsNot Nothing AndAlso _toolStripRecentFamily IsNot Nothing Then
            ' Clearing first makes each new item's position match index. For example, the second
            ' family read goes in at index 1 in both lists, so Tag and the handler land on the
            ' right item.
            _menuItemRecentFamily.DropDownItems.Clear()
            _toolStripRecentFamily.DropDownItems.Clear()
            For Each rf As RecentlyReadFamily In clinicServices.RecentlyReadFamilies
                With _menuItemRecentFamily
                    .DropDownItems.Add(rf.DisplayValue)
                    .DropDownItems(index).Tag = rf.BenefitFamilyId.ToString & "," & _
                                                rf.LocalAgencyId.ToString & "," & _
                                                rf.ClinicId.ToString
                    AddHandler .DropDownItems(index).Click, AddressOf OnRecentFamily
                End With
                With _toolStripRecentFamily
                    .DropDownItems.Add(rf.DisplayValue)
                    .DropDownItems(index).Tag = rf.BenefitFamilyId.ToString & "," & _
                                                rf.LocalAgencyId.ToString & "," & _
                                                rf.ClinicId.ToString
                    AddHandler .DropDownItems(index).Click, AddressOf OnRecentFamily
                End With

                index += 1

            Next
        End If
    End Sub

#End Region

#Region "ToolBar"

    ''' <summary>
    ''' Creates the four toolbar labels and three blank-text spacer labels, then adds them to
    ''' MainToolbar in this sequence: spacer, "Family:", family data, spacer, hidden member, spacer,
    ''' foster. The hidden-member and foster labels start invisible until UpdateFamilyHeader
    ''' decides.
    ''' </summary>
    Protected Sub AddToolBarLabels()
        _lblFamilyData = New ToolStripLabel()
        _lblFamily = New ToolStripLabel()
        _lblHiddenMember = New ToolStripLabel()
        _lblFoster = New ToolStripLabel()

        _toolStripHiddenLabelFirst = New ToolStripLabel()
        _toolStripHiddenLabelSecond = New ToolStripLabel()

        _toolStripHiddenLabelPrim = New ToolStripLabel()
        _toolStripHiddenLabelPrim.Text = "        "
        WorkItem.UIExtensionSites("MainToolbar").Add(_toolStripHiddenLabelPrim)

        ' Family Label
        With _lblFamily
            .Text = "Family: "
            .Font = New Font("Tahoma", 8.25, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
            .ForeColor = Color.Blue
        End With
        WorkItem.UIExtensionSites("MainToolbar").Add(_lblFamily)

        ' Family Data Label
        With _lblFamilyData
            .Size = New Size(100, 25)
            .Font = New Font("Tahoma", 8.25, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
            .TextAlign = ContentAlignment.MiddleLeft

        End With
        WorkItem.UIExtensionSites("MainToolbar").Add(_lblFamilyData)

        _toolStripHiddenLabelFirst.Text = "        "
        WorkItem.UIExtensionSites("MainToolbar").Add(_toolStripHiddenLabelFirst)

        'HiddenMember label
        With _lblHiddenMember
            .Text = "Hidden Member"
            .Size = New Size(25, 25)
            .Font = New Font("Tahoma", 8.25, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
            .ForeColor = Color.Red
            .AutoSize = True
            .Visible = False
        End With
        WorkItem.UIExtensionSites("MainToolbar").Add(_lblHiddenMember)

        'foster label
        _toolStripHiddenLabelSecond.Text = "                        "
        WorkItem.UIExtensionSites("MainToolbar").Add(_toolStripHiddenLabelSecond)

        'Foster label
        With _lblFoster
            .Text = "Foster="
            .Size = New Size(25, 25)
            .Font = New Font("Tahoma", 8.25, FontStyle.Bold, GraphicsUnit.Point, CType(0, Byte))
            .AutoSize = True
            .Visible = False
        End With
        WorkItem.UIExtensionSites("MainToolbar").Add(_lblFoster)
        
        ' Called last so every label field exists before the header is filled from the current
        ' family.
        UpdateFamilyHeader()

    End Sub

    ''' <summary>
    ''' The toolbar drop-down is added to MainToolbar directly. The matching File menu item is only
    ''' handed to the host through UpdateClinicServiceFileMenu, after it has been filled with recent
    ''' families.
    ''' </summary>
    Protected Sub AddRecentFamily()
        _toolStripRecentFamily = New ToolStripDropDownButton()


        With _toolStripRecentFamily
            .DisplayStyle = ToolStripItemDisplayStyle.Image
            .ImageScaling = ToolStripItemImageScaling.None
            .Image = My.Resources.Recent_Family
            .Name = "RecentFamilyComboBox"
            .ToolTipText = "Recent Family"
        End With
        WorkItem.UIExtensionSites("MainToolbar").Add(_toolStripRecentFamily)


        _menuItemRecentFamily = New ToolStripMenuItem("Recent Family")

        With _menuItemRecentFamily
            .Name = "RecentFamilyMenuItem"
            .Tag = "Recent Family"
            .ShowShortcutKeys = True
            ' Ctrl+F opens the recent-family menu item.
            .ShortcutKeys = Keys.Control Or Keys.F
        End With

        UpdateRecentFamilyControlItems()

        RaiseEvent UpdateClinicServiceFileMenu(Me, New EventArgs(Of ToolStripMenuItem)(_menuItemRecentFamily))

    End Sub

    ''' <summary>
    ''' The item's check starts from the service's current show state, and CheckOnClick lets each
    ''' click toggle it. The item reaches the View menu only through the UpdateClinicServiceViewMenu
    ''' event.
    ''' </summary>
    Protected Sub AddShowOverAgeAndDeceased()
        Dim clinicServices As IClinicServicesDataModuleService = WorkItem.Services.Get(Of IClinicServicesDataModuleService)()

        _menuItemShowOverAgeAndDeceased = New ToolStripMenuItem("Show Hidden Members")
        With _menuItemShowOverAgeAndDeceased
            .Tag = "Show Over Age and Deceased"
            .ShowShortcutKeys = False
            .CheckOnClick = True
            .Checked = clinicServices.ShowingOverAgeAndDeceased
            AddHandler .Click, AddressOf OnShowOverAgeAndDeceased
        End With

        RaiseEvent UpdateClinicServiceViewMenu(Me, New EventArgs(Of ToolStripMenuItem)(_menuItemShowOverAgeAndDeceased))

    End Sub

    ''' <summary>
    ''' The toolbar button and the Ctrl+R File menu item both go to OnRefresh.
    ''' </summary>
    Protected Sub AddRefresh()
        _refresh = New ToolStripButton()

        With _refresh
            .DisplayStyle = ToolStripItemDisplayStyle.Image
            .ImageScaling = ToolStripItemImageScaling.None
            .Image = My.Resources.Refresh
            .ToolTipText = "Refresh"
        End With

        AddHandler _refresh.Click, AddressOf OnRefresh
        WorkItem.UIExtensionSites("MainToolbar").Add(_refresh)

        Dim menuItem As ToolStripMenuItem = New ToolStripMenuItem("Refresh")
        With menuItem
            .Tag = "Refresh"
            .ShowShortcutKeys = True
            .ShortcutKeys = Keys.Control Or Keys.R
            AddHandler .Click, AddressOf OnRefresh
        End With

        RaiseEvent UpdateClinicServiceFileMenu(Me, New EventArgs(Of ToolStripMenuItem)(menuItem))

    End Sub

    Protected Sub AddNewFamily()
        _newFamilyButton = New ToolStripButton()
        ' The update permission for "IN Family" is used as a condition. When it tests False, the
        ' button is still shown but has no click handler, and no File menu item is raised.
        Dim updatePermission As Level = WorkItem.Services.Get(Of ISecurityService).GetUpdatePermissionLevel("IN Family")

        With _newFamilyButton
            .DisplayStyle = ToolStripItemDisplayStyle.Image
            .ImageScaling = ToolStripItemImageScaling.None
            .Image = My.Resources.create
            .ToolTipText = "New Family"
            If updatePermission Then AddHandler .Click, AddressOf OnNewFamily
        End With
        WorkItem.UIExtensionSites("MainToolbar").Add(_newFamilyButton)

        If updatePermission Then
            Dim newFamilyMenuItem As ToolStripMenuItem = New ToolStripMenuItem("New Family")
            With newFamilyMenuItem
                .Tag = "New Family"
                .ShowShortcutKeys = True
                .ShortcutKeys = Keys.Control Or Keys.N
                AddHandler .Click, AddressOf OnNewFamily
            End With
            RaiseEvent UpdateClinicServiceFileMenu(Me, New EventArgs(Of ToolStripMenuItem)(newFamilyMenuItem))
        End If
    End Sub

#End Region

#Region " Printout"

    ''' <summary>
    ''' Rebuilds the Print menu entries for the loaded family from the output templates. Nothing is
    ''' done in popup mode. Existing printout items are removed before any family check, so with no
    ''' family loaded the menu is left without printout items.
    ''' </summary>
    Protected Sub AddPrintoutMenuItems()
        If _inPopupMode = True Then Exit Sub

        Dim menuItemPrint As ToolStripMenuItem = Nothing

        Dim clinicServices As IClinicServicesDataModuleService = WorkItem.Services.Get(Of IClinicServicesDataModuleService)()


        'MCR-1593 - Enabled UseFarmersMarket functiolity for Clinic Services. 
        Dim farmersMarketSysParam As cSystemParameter
        Dim systemParametersService As ISystemParameterService = WorkItem.Services.Get(Of ISystemParameterService)()
        farmersMarketSysParam = systemParametersService.GetSystemParameter("ClinicServices.UseFarmersMarket")
        ' Farmers' market receipts are offered only when the system parameter exists and its
        ' character value matches "YES".
        Dim useFarmersMarket As Boolean = (farmersMarketSysParam IsNot Nothing AndAlso farmersMarketSysParam.CharacterValue.IsEqual("YES"))
        RemovePrintoutMenuItems()

        If clinicServices.BenefitFamily IsNot Nothing Then

            Dim benefitOutputLanguageCode As String = clinicServices.BenefitFamily.OutputLanguageCd()
            Dim outputTemplates As ClientList(Of cUIOutputTemplateReadOnly) = WorkItem.Services.Get(Of IUIOutputTemplateService)().GetUIOutputTemplates
            ' Templates are sorted by Name ascending, so entries are raised in name order.
            outputTemplates.SortList("Name", System.ComponentModel.ListSortDirection.Ascending)
            For Each template As cUIOutputTemplateReadOnly In outputTemplates
                Dim displayText As String = String.Empty
                Dim processFlag As Boolean = False
                ' Chooses by the template's listing code and the family's output language. ENGL
                ' shows when the family code is blank or ENGL. BOTH shows when it is blank, ENGL
                ' or SPAN. SPAN shows only for SPAN. BOTH is labelled English, so a SPAN family
                ' gets "Signed Statement - English" for a BOTH template. Any other listing code,
                ' or family code, shows nothing.
                Select Case template.CSListingCd
                    Case "ENGL", "BOTH"
                        displayText = " - English"
                        If String.IsNullOrWhiteSpace(benefitOutputLanguageCode) OrElse benefitOutputLanguageCode = "ENGL" Then
                            processFlag = True
                        End If

                        If template.CSListingCd = "BOTH" AndAlso (String.IsNullOrWhiteSpace(benefitOutputLanguageCode) OrElse benefitOutputLanguageCode = "SPAN") Then
                            processFlag = True
                            Exit Select
                        End If
                    Case "SPAN"
                        displayText = " - Spanish"
                        If Not String.IsNullOrWhiteSpace(benefitOutputLanguageCode) AndAlso benefitOutputLanguageCode = "SPAN" Then
                            processFlag = True
                            Exit Select
                        End If
                End Select

                If processFlag Then
                    Dim menuItemText As String = template.Name & displayText
                    menuItemPrint = New ToolStripMenuItem(menuItemText)
                    menuItemPrint.ShowShortcutKeys = False
                    ' Names are trimmed and upper-cased before matching, and any name not listed
                    ' is dropped by Case Else. Three templates replace the text with the bare
                    ' template name, dropping the language suffix.
                    Select Case template.Name.Trim().ToUpper
                        Case "PRINTED FARMERS' MARKET NUTRITION PROGRAM RECEIPT", "FARMERS' MARKET NUTRITION PROGRAM RECEIPT"
                            If useFarmersMarket Then
                                menuItemPrint.Tag = "FMNPReceiptPrintout"
                                AddHandler menuItemPrint.Click, AddressOf OnFMNPReceiptPrintout
                            Else
                                processFlag = False
                            End If
                        Case "GENERAL SIGNATURE DOCUMENT"
                            menuItemPrint.Text = template.Name
                            menuItemPrint.Tag = "GeneralSignatureDocumentPrintout"
                            AddHandler menuItemPrint.Click, AddressOf OnGeneralSignatureDocumentPrintout
                        Case "NOTICE OF INELIGIBILITY"
                            menuItemPrint.Tag = "NoticeOfIneligibilityPrintout"
                            AddHandler menuItemPrint.Click, AddressOf OnNoticeOfIneligibilityPrintout
                        Case "NOTICE OF TERMINATION"
                            menuItemPrint.Tag = "NoticeOfTerminationPrintout"
                            AddHandler menuItemPrint.Click, AddressOf OnNoticeOfTerminationPrintout
                        Case "NOTICE OF WAITING LIST"
                            menuItemPrint.Tag = "NoticeOfWaitingListPrintout"
                            AddHandler menuItemPrint.Click, AddressOf OnNoticeOfWaitingListPrintout
                        Case "RELEASE OF INFORMATION"
                            menuItemPrint.Text = template.Name
                            menuItemPrint.Tag = "ReleaseOfInformationPrintout"
                            AddHandler menuItemPrint.Click, AddressOf OnReleaseOfInformationPrintout
                        Case "RIGHTS AND RESPONSIBILITIES"
                            menuItemPrint.Tag = "RightsAndResponsibilitiesPrintout"
                            AddHandler menuItemPrint.Click, AddressOf OnRightsAndResponsibilitiesPrintout
                        Case "SIGNED STATEMENT"
                            menuItemPrint.Tag = "SignedStatementPrintout"
                            AddHandler menuItemPrint.Click, AddressOf OnSignedStatementPrintout
                        Case "VERIFICATION OF CERTIFICATION"
                            menuItemPrint.Text = template.Name
                            menuItemPrint.Tag = "VerificationOfCertificationPrintout"
                            AddHandler menuItemPrint.Click, AddressOf OnVerificationOfCertificationPrintout
                        Case Else
                            processFlag = False
                    End Select
                    ' processFlag is checked again because the name match can clear it. Only then
                    ' is the item raised to the host, so farmers' market receipts without the
                    ' parameter and unknown templates never appear.
                    If processFlag Then
                        RaiseEvent UpdateClinicServicePrintMenu(Me, New EventArgs(Of ToolStripMenuItem)(menuItemPrint))
                    End If
                End If
            Next
        End If

    End Sub

#End Region

End Class
