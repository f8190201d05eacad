' Connects the clinic services presenter to the CompositeUI event broker. It declares globally
' scoped events for other modules and handles broker topics raised elsewhere, always on the UI
' thread. The close and area-change handlers run CheckAndSave first and write the result back into
' the mutable event args, so the publisher learns whether leaving may go ahead. Only after a
' successful save is the root work item's "FFFamilyID" item removed. The benefit family loaded,
' refreshed and cleared topics keep the header, printout menu, document scan and signature capture
' state in step with the current family.
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker                                                                         'Add this so we can specify thread options for EventSubscription.
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.SystemAdminDataModule.Interface.Services
Imports TALMEBEX.SecurityController.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.Standards.Enumerations
Imports TALMEBEX.ClinicServiceProxyService
Imports TALMEBEX.Common
Imports TALMEBEX.Lists
Imports TALMEBEX.UIOutputController.Interface.Services
Imports TALMEBEX.UIOutputTemplateController.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services.SystemUserService
Imports TALMEBEX.CSViewModule.Enumerations

Partial Public MustInherit Class ClinicServicePresenter(Of TView)
    Inherits Presenter(Of TView)

    <EventSubscription("Load Benefit Family Data", Thread:=ThreadOption.UserInterface)> _
    Public Sub LoadBenefitFamilyData(ByVal sender As Object, ByVal e As TALMEBEX.Infrastructure.Interface.EventArgs(Of Guid))

    End Sub


#Region "Event: PublishRemoveFoodBenefitsAlerts"

    ''' <summary>
    ''' Global publication scope lets the broker deliver to subscribers of this topic in any work
    ''' item. Subscribers match on the topic string, not on the event name.
    ''' </summary>
    <EventPublication("RemoveFoodBenefitsAlerts", PublicationScope.Global)> _
    Public Event RemoveFoodBenefitsAlerts As EventHandler(Of System.EventArgs)

#End Region

#Region "Event: PublishRemoveCardBenefitsBoard"

    <EventPublication("RemoveCardBenefitsBoard", PublicationScope.Global)> _
    Public Event RemoveCardBenefitsBoard As EventHandler(Of System.EventArgs)

#End Region

#Region "Event: LoadSystemMessages"

    ''' <summary>
    ''' The topic "LoadMessageBoard" differs from the event name LoadSystemMessages, so subscribers
    ''' must use the topic string.
    ''' </summary>
    <EventPublication("LoadMessageBoard", PublicationScope.Global)> _
      Public Event LoadSystemMessages As EventHandler(Of System.EventArgs)

#End Region

#Region "Event: RemoveSystemMessages"
    <EventPublication("RemoveMessageBoard", PublicationScope.Global)> _
       Public Event RemoveSystemMessages As EventHandler(Of System.EventArgs)

#End Region

#Region "Event: UpdateFamilyAlerts"

    <EventPublication("FamilyAlertsUpdateDisplay", PublicationScope.Global)> _
      Public Event OnUpdateFamilyAlerts As EventHandler(Of TALMEBEX.Infrastructure.Interface.EventArgs(Of FamilyAlertUpdateData))

#End Region

#Region "Event: Send Food Benefits Alerts"

    ''' <summary>
    ''' The payload is the whole alert list wrapped in EventArgs, so subscribers receive the list in
    ''' one event rather than one event per alert.
    ''' </summary>
    <EventPublication("ShowFoodBenefitsAlerts", PublicationScope.Global)> _
    Public Event SendFoodBenefitsAlerts As EventHandler(Of TALMEBEX.Infrastructure.Interface.EventArgs(Of TALMEBEX.Infrastructure.Interface.BusinessEntities.ClientList(Of TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom.Alert)))

#End Region

#Region "Event: Set Transfer Family Search ID"
    <EventPublication("Set Transfer Family Search ID", PublicationScope.Global)> _
      Public Event SetTransferFamily As EventHandler(Of TALMEBEX.Infrastructure.Interface.EventArgs(Of Guid))

#End Region

#Region "Event: Close Advanced Search Popup"

    <EventPublication("CloseAdvancedSearchPopup", PublicationScope.Global)> _
      Public Event CloseAdvancedSearchPopupEvent As EventHandler(Of System.EventArgs)

#End Region

#Region "Event: Close the View"

    ''' <summary>
    ''' Both topics route to this handler. e.Data is an output that the publisher reads afterwards
    ''' to decide whether the close succeeded.
    ''' </summary>
    <EventSubscription("Close", Thread:=ThreadOption.UserInterface)> _
    <EventSubscription("CloseYourView", Thread:=ThreadOption.UserInterface)> _
    Public Overridable Sub CloseMyView(ByVal sender As Object, ByVal e As TALMEBEX.Infrastructure.Interface.EventArgs(Of Boolean))

        ' Pre-close processing runs before the save check, so anything it changes is included in
        ' what CheckAndSave sees.
        Me.ProcessPreClose()

        ' True asks CheckAndSave to treat this as a close. A False result leaves e.Data False and
        ' skips everything below, so the view stays open.
        e.Data = CheckAndSave(True)

        If e.Data Then
            ' The family id is dropped only after a successful save. A failed or cancelled save
            ' keeps it, so the family context survives.
            If Me.WorkItem.RootWorkItem.Items.Contains("FFFamilyID") Then
                Me.WorkItem.RootWorkItem.Items.Remove(Me.WorkItem.RootWorkItem.Items("FFFamilyID"))
            End If
            Me.OnCloseView()
        End If

    End Sub

    ''' <summary>
    ''' e.Data is both the input flag passed to CheckAndSaveForCardActivities and the result handed
    ''' back to the publisher.
    ''' </summary>
    <EventSubscription("BeforeCardActivities", Thread:=ThreadOption.UserInterface)> _
    Public Sub BeforeCardActivities(ByVal sender As Object, ByVal e As TALMEBEX.Infrastructure.Interface.EventArgs(Of Boolean))
        e.Data = CheckAndSaveForCardActivities(e.Data)
    End Sub

    ''' <summary>
    ''' This overload takes plain EventArgs and closes straight away, with no pre-close processing,
    ''' no save check and no family id cleanup.
    ''' </summary>
    <EventSubscription("CloseYourCSView", Thread:=ThreadOption.UserInterface)> _
    Public Overridable Sub CloseMyView(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.OnCloseView()
    End Sub


#End Region

#Region "Event: Document Scan Sensible"
    <EventPublication("DocumentScanEnableDisable", PublicationScope.Global)> _
      Public Event DocumentScanEnableDisable As EventHandler(Of TALMEBEX.Infrastructure.Interface.EventArgs(Of Boolean))

#End Region

#Region "Event: Signature Capture enable disable"
    <EventPublication("SignatureCaptureEnableDisable", PublicationScope.Global)> _
      Public Event SignatureCaptureEnableDisable As EventHandler(Of TALMEBEX.Infrastructure.Interface.EventArgs(Of Boolean))
#End Region

#Region "Event: Publish Call HIE Service Event"
    ''' <summary>
    ''' The payload carries one Integer and two Strings, read by subscribers as First, Second and
    ''' Third.
    ''' </summary>
    <EventPublication("Call HIE Service", PublicationScope.Global)> _
    Public Event CallHIEService As EventHandler(Of TALMEBEX.Infrastructure.Interface.EventArgs(Of Integer, String, String))

#End Region

#Region "Event: Show HIE Data Event"

    <EventPublication("Show HIE Data", PublicationScope.Global)> _
    Public Event ShowHIEData As System.EventHandler(Of System.EventArgs)

#End Region

    'we can only assume that we need to CheckAndSave because they are leaving. However, depending on what processing is going on we may not need to do this.
    <EventSubscription("ChangingCSUIArea", Thread:=ThreadOption.UserInterface)> _
    Public Overridable Sub OnChangingCSUIArea(ByVal sender As Object, ByVal e As TALMEBEX.Infrastructure.Interface.EventArgs(Of String, Boolean))

        ' Errors are gathered up front. Only the BenefitFamily branch acts on them directly.
        Dim pErrorMessages As TALMEBEX.Infrastructure.Interface.BusinessEntities.ClientList(Of TALMEBEX.ErrorMessageController.Interface.BusinessEntities.cErrorMessage) = GetErrorMessages()
        Dim bCloseWhenDone As Boolean

        ' Moving to the benefit family area never saves. It is blocked only when error messages
        ' exist. With no errors, e.Second is left as the publisher set it.
        If e.First = "ClinicServices.BenefitFamily" Then
            If pErrorMessages.Count > 0 Then
                MessageBox.Show(GetErrorMessagesString(pErrorMessages), "Information", MessageBoxButtons.OK, MessageBoxIcon.Asterisk)
                e.Second = False
                Exit Sub
            End If
        Else
            ' Only these three destinations close the view after saving. Any other area, such as a
            ' participant screen, saves with bCloseWhenDone left False.
            If e.First = "ClinicServices.Search" OrElse e.First = "ClinicServices.BenefitsAvailableList" OrElse e.First = "ClinicServices.NewFamily" Then
                bCloseWhenDone = True
            End If

            ' The save result becomes the publisher's go/no-go answer. For example, a failed save
            ' sets e.Second False, and the FFFamilyID item is then kept.
            e.Second = CheckAndSave(bCloseWhenDone)
            If e.Second AndAlso Me.WorkItem.RootWorkItem.Items.Contains("FFFamilyID") Then
                Me.WorkItem.RootWorkItem.Items.Remove(Me.WorkItem.RootWorkItem.Items("FFFamilyID"))
            End If
        End If

    End Sub

    ''' <summary>
    ''' Loading and refreshing the family dataset both rebuild the header and menu. The loaded topic
    ''' also triggers UpdateRecentFamilyControlItems below.
    ''' </summary>
    <EventSubscription("BenefitFamilyDatasetEntityRefreshed", Thread:=ThreadOption.UserInterface)> _
    <EventSubscription("BenefitFamilyDatasetEntityLoaded", Thread:=ThreadOption.UserInterface)> _
    Public Sub UpdateHeadersAndMenu(ByVal sender As Object, ByVal e As System.EventArgs)

        ' make sure we have a valid family
        Me.UpdateFamilyHeader()

        ' Printout menu items are added on every load or refresh.
        Me.AddPrintoutMenuItems()

        Dim pService As IClinicServicesDataModuleService = WorkItem.Services.Get(Of IClinicServicesDataModuleService)()
        Dim pSecurityService = WorkItem.Services.Get(Of ISecurityService)(True)
        Dim pUnitAccess As Infrastructure.Interface.IUnitAccess
        ' Scan and signature capture events are raised only when the data service, a loaded family
        ' and the security service are all present. Otherwise neither event fires.
        If Not pService Is Nothing AndAlso Not pService.BenefitFamily Is Nothing AndAlso Not pSecurityService Is Nothing Then

            'Document Scan - You only have access to this if you have access to Unit.CS MN Document Scan VIEW
            pUnitAccess = pSecurityService.GetUnitPermission("CS", "MN Document Scan", pService.BenefitFamily.LocalAgencyId, pService.BenefitFamily.ClinicId)
            ' Document scan is enabled when the user has either view or edit permission on that
            ' unit for the family's agency and clinic.
            RaiseEvent DocumentScanEnableDisable(Me, New TALMEBEX.Infrastructure.Interface.EventArgs(Of Boolean)(pUnitAccess.CanView OrElse pUnitAccess.CanEdit))

            'Check to see if the Family has at least one participant that needs to have his/her signature recorded
            'Signature Capture - You only have access to this if you have access to Unit.CS MN SignatureCapture VIEW
            Dim bShowSignatureCapture As Boolean = False
            Dim pParticipantsWithNoSIRecord As List(Of TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.cParticipant)
            ' Signature capture is needed only if this list is non-null and has at least one
            ' active or pending participant.
            pParticipantsWithNoSIRecord = pService.BenefitFamily.CurrentActiveandPendingParticipantsWithNoSIRecord
            If Not pParticipantsWithNoSIRecord Is Nothing Then
                If pParticipantsWithNoSIRecord.Count > 0 Then
                    bShowSignatureCapture = True
                End If
            End If

            pUnitAccess = pSecurityService.GetUnitPermission("CS", "MN RR Signature Capture", pService.BenefitFamily.LocalAgencyId, pService.BenefitFamily.ClinicId)
            ' Without permission, signature capture is disabled whatever the participants. With
            ' permission, it follows bShowSignatureCapture. For example, with view access but an
            ' empty list, the event sends False.
            If Not pUnitAccess.CanView AndAlso Not pUnitAccess.CanEdit Then
                RaiseEvent SignatureCaptureEnableDisable(Me, New TALMEBEX.Infrastructure.Interface.EventArgs(Of Boolean)(False))
            Else
                RaiseEvent SignatureCaptureEnableDisable(Me, New TALMEBEX.Infrastructure.Interface.EventArgs(Of Boolean)(bShowSignatureCapture))
            End If
        End If
        ' Only navigator forms hold participant bindings, so other view forms skip the rebind.
        If TypeOf Me.ViewForm Is TALMEBEX.ClinicServicesDataModule.BaseClass_ParticipantHeader_Navigator_Form Then
            Dim navigatorForm As TALMEBEX.ClinicServicesDataModule.BaseClass_ParticipantHeader_Navigator_Form = CType(Me.ViewForm, TALMEBEX.ClinicServicesDataModule.BaseClass_ParticipantHeader_Navigator_Form)
            navigatorForm.BindParticipantData()
        End If

        ' The post-save refresh runs last, after the header, menu and participant bindings have
        ' been updated.
        Me.RefreshAfterSave()
    End Sub

    ''' <summary>
    ''' Clearing the dataset removes only the printout menu items. The header and the scan and
    ''' signature settings are left as they were.
    ''' </summary>
    <EventSubscription("BenefitFamilyDatasetEntityCleared", Thread:=ThreadOption.UserInterface)> _
    Public Sub ClearHeadersAndMenu(ByVal sender As Object, ByVal e As System.EventArgs)

        ' clear the family from the menu
        Me.RemovePrintoutMenuItems()

    End Sub

    <EventSubscription("BenefitFamilyDatasetEntityLoaded", Thread:=ThreadOption.UserInterface)> _
    Public Sub UpdateRecentFamilyControlItems(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Calls the parameterless overload, which the broker does not call directly. This runs
        ' alongside UpdateHeadersAndMenu for the same loaded topic.
        UpdateRecentFamilyControlItems()

    End Sub

End Class
