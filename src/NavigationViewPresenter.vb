' Presenter for the clinic services navigation tree. It sets up the tree's branches from system
' parameters and enables them from the loaded family's participants. It also checks the user's
' permissions for nodes and units, and turns each node the view selects into a global event-broker
' publication that other modules subscribe to. Most methods branch on the family held by the
' injected data module, so whether a family is loaded decides both which permissions apply and
' which nodes are enabled. The family-loading handlers hold the mouse lock around a fixed
' sequence: close views, load the family, show alerts, select a node. Exceptions raised while
' dispatching a node are written to a log file and rethrown.
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.CompositeUI.Services
Imports Microsoft.Practices.ObjectBuilder
Imports System.Windows.Forms
Imports TALMEBEX.SecurityController.Interface.Services
Imports TALMEBEX.SecurityController.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.LoginController.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ForwardFacingIDController.Interface.Services
Imports System.IO

''' <summary>
''' View is typed as INavigationView through the base Presenter. Every event below is published with
''' global scope, so subscribers receive it in any WorkItem and not only in this presenter's own.
''' </summary>
Public Class NavigationViewPresenter
    Inherits Presenter(Of INavigationView)

#Region " WorkItem references "

    ''' <summary>
    ''' Set by dependency injection through SystemParameterService. Only the private BuildMenu reads
    ''' it, for the voter registration parameter. The other parameter accessors fetch the service
    ''' from WorkItem.Services on each read.
    ''' </summary>
    Private _systemParameterService As ISystemParameterService
    ''' <summary>
    ''' Set by dependency injection. Its BenefitFamily is the shared state that decides the
    ''' permission source in GetAccessToNode, whether UpdateMenu enables or disables the tree, and
    ''' which node OnShowFamily selects.
    ''' </summary>
    Private _datamodule As IClinicServicesDataModuleService

#End Region

#Region " Local variables "

    Private _navigationView As NavigationView
    ''' <summary>
    ''' Keyed by node name. It is replaced on every GetAccessToNode call made while a family is
    ''' loaded, so it only ever holds the permissions for the most recent family's agency and
    ''' clinic.
    ''' </summary>
    Private _unitAccesses As Dictionary(Of String, IUnitAccess)


    ''' <summary>
    ''' Keys passed to GetSystemParameter. Their CharacterValue strings are later trimmed and
    ''' upper-cased before they are compared with YES or NO.
    ''' </summary>
    Const STATE_USE_FARMERS_MARKET As String = "ClinicServices.UseFarmersMarket"
    Const STATE_EMERGENCY_PREPAREDNESS As String = "System.UseEmergencyPreparedness"
    Const FOOD_BENEFIT_DELIVERY_METHOD As String = "System.FoodBenefitDeliveryMethod"
    Const EBT_DELIVERY_METHOD As String = "EBT.EBTDeliveryMethod"
    Const STATE_USE_VOTER_REGISTRATION As String = "ClinicServices.UseVoterRegistration"

    ''' <summary>
    ''' Returned by EBTDeliveryMethod when the parameter's value is Nothing or empty.
    ''' </summary>
    Const EBT_SMARTCARD As String = "SmartCard"
#End Region

#Region " Services "
    ''' <summary>
    ''' Filled in by ObjectBuilder when the presenter is built. It is write-only because the class
    ''' reads only the backing field.
    ''' </summary>
    <ServiceDependency()> _
    Public WriteOnly Property SystemParameterService() As ISystemParameterService
        Set(ByVal value As ISystemParameterService)
            _systemParameterService = value
        End Set
    End Property
    ''' <summary>
    ''' Injected the same way. Every method that touches the family reads it through this reference,
    ''' so it must be set before any event handler runs.
    ''' </summary>
    <ServiceDependency()> _
    Public WriteOnly Property ClinicServicesDataModule() As IClinicServicesDataModuleService
        Set(ByVal value As IClinicServicesDataModuleService)
            _datamodule = value
        End Set
    End Property
#End Region

#Region " State Parameter Accessors "

    ''' <summary>
    ''' Each of these accessors queries the service anew on every read; nothing is cached. They
    ''' return the raw CharacterValue, which can be Nothing or padded, so callers must trim and test
    ''' it themselves, as BuildMenu does.
    ''' </summary>
    Friend ReadOnly Property StateUseFarmersMarket() As String
        Get
            Return WorkItem.Services.Get(Of ISystemParameterService)().GetSystemParameter(STATE_USE_FARMERS_MARKET).CharacterValue
        End Get
    End Property

    Friend ReadOnly Property StateEmergencyPreparedness() As String
        Get
            Return WorkItem.Services.Get(Of ISystemParameterService)().GetSystemParameter(STATE_EMERGENCY_PREPAREDNESS).CharacterValue
        End Get
    End Property

    Friend ReadOnly Property StateUseVoterRegistration() As String
        Get
            Return WorkItem.Services.Get(Of ISystemParameterService)().GetSystemParameter(STATE_USE_VOTER_REGISTRATION).CharacterValue
        End Get
    End Property

    ''' <summary>
    ''' Passed unchanged to View.BuildMenu, with no trimming or case change.
    ''' </summary>
    Friend ReadOnly Property FoodBenefitDeliveryMethod() As String
        Get
            Return WorkItem.Services.Get(Of ISystemParameterService)().GetSystemParameter(FOOD_BENEFIT_DELIVERY_METHOD).CharacterValue
        End Get
    End Property

    ''' <summary>
    ''' Normalises the configured method by trimming and upper-casing it: " card " becomes "CARD". A
    ''' Nothing or empty value yields the constant exactly as written, "SmartCard", which keeps its
    ''' mixed case.
    ''' </summary>
    Friend ReadOnly Property EBTDeliveryMethod() As String
        Get
            Dim returnValue As String = EBT_SMARTCARD
            Dim result As cSystemParameter = WorkItem.Services.Get(Of ISystemParameterService)().GetSystemParameter(EBT_DELIVERY_METHOD)
            ' IsNullOrEmpty does not treat whitespace as empty, so a value of "   " passes this
            ' test and comes out as "" after Trim.
            If Not String.IsNullOrEmpty(result.CharacterValue) Then
                returnValue = result.CharacterValue.Trim().ToUpper()
            End If
            Return returnValue
        End Get
    End Property

#End Region

#Region " Events "
    'Search
    <EventPublication("nodeClinicServicesSearchSimple", PublicationScope.Global)> _
    Public Event LoadSearchSimple As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Topic strings here match the tree node names that LoadModules compares against. Renaming a
    ''' node therefore means changing the topic, the Select Case in LoadModules and, for search
    ''' nodes, the list in CanMoveFromView.
    ''' </summary>
    <EventPublication("nodeClinicServicesSearchAdvanced", PublicationScope.Global)> _
    Public Event LoadSearchAdvanced As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesSearchBFPCCaseload", PublicationScope.Global)> _
    Public Event LoadSearchBFPCCaseload As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesSearchBFPCAssignment", PublicationScope.Global)> _
    Public Event LoadSearchBFPCAssignment As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesSearchInvestigatorFamily", PublicationScope.Global)> _
    Public Event LoadSearchInvestigatorFamily As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesSearchWaitingList", PublicationScope.Global)> _
    Public Event LoadSearchWaitingList As EventHandler(Of EventArgs)

    'Benefits Available List
    <EventPublication("nodeClinicServicesBenefitsAvailableList", PublicationScope.Global)> _
Public Event LoadBenefitsAvailableList As EventHandler(Of EventArgs)

    'Family Intake
    <EventPublication("nodeClinicServicesFamilyIntakeCertificationGuide", PublicationScope.Global)> _
Public Event LoadFamilyIntakeCertificationGuide As EventHandler(Of EventArgs)

    ''' <summary>
    ''' The family intake topics follow the same node-name convention. LoadModules raises each one
    ''' with a fresh, empty EventArgs.
    ''' </summary>
    <EventPublication("nodeClinicServicesFamilyIntakeFamily", PublicationScope.Global)> _
    Public Event LoadFamilyIntakeFamily As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesFamilyIntakeIdentity", PublicationScope.Global)> _
    Public Event LoadFamilyIntakeIdentity As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesFamilyIntakeContactAddress", PublicationScope.Global)> _
    Public Event LoadFamilyIntakeContactAddress As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesFamilyIntakeIncomeResidency", PublicationScope.Global)> _
    Public Event LoadFamilyIntakeIncomeResidency As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesFamilyIntakeVoterRegistration", PublicationScope.Global)> _
    Public Event LoadFamilyIntakeVoterRegistration As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesFamilyIntakeApplication", PublicationScope.Global)> _
    Public Event LoadFamilyIntakeApplication As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesFamilyIntakeParticipantCategory", PublicationScope.Global)> _
    Public Event LoadFamilyIntakeParticipantCategory As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesFamilyIntakeReferralsParticipant", PublicationScope.Global)> _
    Public Event LoadFamilyIntakeReferralsParticipant As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesFamilyIntakeReferralsFamily", PublicationScope.Global)> _
    Public Event LoadFamilyIntakeReferralsFamily As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesFamilyIntakeCommentsAlerts", PublicationScope.Global)> _
    Public Event LoadFamilyIntakeCommentsAlerts As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesActivityAppointmentHistory", PublicationScope.Global)> _
    Public Event LoadActivityAppointmentHistory As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesActivityTransferFamily", PublicationScope.Global)> _
    Public Event LoadActivityTransferFamily As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesActivityRetrieveParticipant", PublicationScope.Global)> _
Public Event LoadActivityRetrieveParticipant As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesActivitySurvey", PublicationScope.Global)> _
    Public Event LoadActivitySurvey As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesActivityCustomerServiceLog", PublicationScope.Global)> _
Public Event LoadActivityCustomerServiceLog As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesActivityParticipantViolations", PublicationScope.Global)> _
Public Event LoadActivityParticipantViolations As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesActivityAdminHearing", PublicationScope.Global)> _
Public Event LoadActivityAdminHearing As EventHandler(Of EventArgs)

    'Assessment
    <EventPublication("nodeClinicServicesAssessmentVisitSummary", PublicationScope.Global)> _
Public Event LoadAssessmentVisitSummary As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesAssessmentPregnancy", PublicationScope.Global)> _
    Public Event LoadAssessmentPregnancy As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesAssessmentBFPCDocumentation", PublicationScope.Global)> _
Public Event LoadAssessmentBFPCDocumentation As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesAssessmentAnthropometrics", PublicationScope.Global)> _
Public Event LoadAssessmentAnthropometrics As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesAssessmentBreastfeeding", PublicationScope.Global)> _
Public Event LoadAssessmentBreastfeeding As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesAssessmentBlood", PublicationScope.Global)> _
Public Event LoadAssessmentBlood As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesAssessmentNutritionInterview", PublicationScope.Global)> _
Public Event LoadAssessmentNutritionInterview As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesAssessmentRisk", PublicationScope.Global)> _
Public Event LoadAssessmentRisk As EventHandler(Of EventArgs)

    'Certification
    <EventPublication("nodeClinicServicesCertificationTerminationCertification", PublicationScope.Global)> _
Public Event LoadCertificationTerminationCertification As EventHandler(Of EventArgs)

    'Education Care
    <EventPublication("nodeClinicServicesEducationAndCareNutritionEducation", PublicationScope.Global)> _
Public Event LoadEducationAndCareNutritionEducation As EventHandler(Of EventArgs)
    <EventPublication("nodeClinicServicesEducationAndCareCarePlanParticipant", PublicationScope.Global)> _
Public Event LoadEducationAndCareCarePlanParticipant As EventHandler(Of EventArgs)
    <EventPublication("nodeClinicServicesEducationAndCareCarePlanFamily", PublicationScope.Global)> _
Public Event LoadEducationAndCareCarePlanFamily As EventHandler(Of EventArgs)
    <EventPublication("nodeClinicServicesEducationAndCareBFEquipment", PublicationScope.Global)> _
Public Event LoadEducationAndCareBFEquipment As EventHandler(Of EventArgs)

    'Foods
    'Foods Paper
    <EventPublication("nodeClinicServicesFoodsPaperOnlyFoodPackage", PublicationScope.Global)> _
    Public Event LoadFoodsPaperOnlyFoodPackage As EventHandler(Of EventArgs)
    ''' <summary>
    ''' Paper-only and EBT-only food topics are separate node names, so the view decides which
    ''' branch exists. Its BuildMenu call receives the food benefit delivery method for that
    ''' purpose.
    ''' </summary>
    <EventPublication("nodeClinicServicesFoodsPaperOnlyFoodPackageHistory", PublicationScope.Global)> _
    Public Event LoadFoodsPaperOnlyFoodPackageHistory As EventHandler(Of EventArgs)
    <EventPublication("nodeClinicServicesFoodsPaperOnlyReturnedFormula", PublicationScope.Global)> _
    Public Event LoadFoodsPaperOnlyReturnedFormula As EventHandler(Of EventArgs)
    <EventPublication("nodeClinicServicesFoodsPaperOnlyFoodBenefits", PublicationScope.Global)> _
    Public Event LoadFoodsPaperOnlyFoodBenefits As EventHandler(Of EventArgs)
    <EventPublication("nodeClinicServicesFoodsPaperOnlyFIHistory", PublicationScope.Global)> _
    Public Event LoadFoodsPaperOnlyFIHistory As EventHandler(Of EventArgs)
    <EventPublication("nodeClinicServicesFoodsPaperOnlyFMNP", PublicationScope.Global)> _
    Public Event LoadFoodsPaperOnlyFMNP As EventHandler(Of EventArgs)
    <EventPublication("nodeClinicServicesFoodsPaperOnlyManualFIs", PublicationScope.Global)> _
   Public Event LoadFoodsPaperOnlyManualFIs As EventHandler(Of EventArgs)

    'Foods EBT
    <EventPublication("nodeClinicServicesFoodsEBTOnlyFoodPackage", PublicationScope.Global)> _
    Public Event LoadFoodsEBTOnlyFoodPackage As EventHandler(Of EventArgs)
    <EventPublication("nodeClinicServicesFoodsEBTOnlyFoodPackageHistory", PublicationScope.Global)> _
    Public Event LoadFoodsEBTOnlyFoodPackageHistory As EventHandler(Of EventArgs)
    <EventPublication("nodeClinicServicesFoodsEBTOnlyReturnedFormula", PublicationScope.Global)> _
    Public Event LoadFoodsEBTOnlyReturnedFormula As EventHandler(Of EventArgs)
    <EventPublication("nodeClinicServicesFoodsEBTOnlyCardOperations", PublicationScope.Global)> _
    Public Event LoadFoodsEBTOnlyCardOperations As EventHandler(Of EventArgs)
    <EventPublication("nodeClinicServicesFoodsEBTOnlyFoodBenefits", PublicationScope.Global)> _
    Public Event LoadFoodsEBTOnlyFoodBenefits As EventHandler(Of EventArgs)
    <EventPublication("nodeClinicServicesFoodsEBTOnlyAuditTrail", PublicationScope.Global)> _
    Public Event LoadFoodsEBTOnlyAuditTrail As EventHandler(Of EventArgs)
    <EventPublication("nodeClinicServicesFoodsEBTOnlyFMNP", PublicationScope.Global)> _
    Public Event LoadFoodsEBTOnlyFMNP As EventHandler(Of EventArgs)

    'Close Your View in Function Navigation
    <EventPublication("CloseYourView", PublicationScope.Global)> _
    Public Event CloseYourView As EventHandler(Of EventArgs(Of Boolean))

    <EventPublication("Load Benefit Family Data", PublicationScope.Global)> _
    Public Event LoadBenefitFamilyData As EventHandler(Of EventArgs(Of Guid))

    ''' <summary>
    ''' OnShowFamily raises this with the Guid and Integer it received, passed on unchanged. The
    ''' published topic differs from the subscribed one, so the presenter does not receive its own
    ''' publication back.
    ''' </summary>
    <EventPublication("Get Family Search ID", PublicationScope.Global)> _
    Public Event LoadSetBenefitFamilySearch As EventHandler(Of EventArgs(Of Guid, Integer))

    <EventPublication("Get Family Audit Trail", PublicationScope.Global)> _
Public Event LoadBenefitFamilyAuditTrail As EventHandler(Of EventArgs(Of Guid, Integer))

    ''' <summary>
    ''' CanMoveFromView raises this with the target area and True, then reads Second back. Whatever
    ''' value the subscribers leave there decides whether navigation proceeds.
    ''' </summary>
    <EventPublication("ChangingCSUIArea", PublicationScope.Global)> _
    Public Event ChangingCSUIArea As EventHandler(Of EventArgs(Of String, Boolean))

    <EventPublication("MainMenuCAct", PublicationScope.Global)> _
    Public Event AddMainMenuCardActivities As EventHandler(Of EventArgs(Of String))

    ''' <summary>
    ''' Raised only after ChangingCSUIArea has left Second set to True.
    ''' </summary>
    <EventPublication("CloseYourCSView", PublicationScope.Global)> _
    Public Event CloseYourCSView As EventHandler(Of EventArgs)

    ''' <summary>
    ''' Raised with Nothing as its EventArgs, so subscribers must not dereference the argument.
    ''' </summary>
    <EventPublication("BringToFrontFamilyAlerts", PublicationScope.Global)> _
    Public Event BringFamilyAlertsToFront As EventHandler(Of EventArgs)

#Region " Member: BuildMenu "
    ''' <summary>
    ''' All four family-data topics end in UpdateMenu, which only enables or disables nodes.
    ''' Building the tree is done by the parameterless private BuildMenu, which shares this name but
    ''' is a different method. ThreadOption.UserInterface marshals the call to the UI thread, which
    ''' is required because the view's tree is touched.
    ''' </summary>
    <EventSubscription("BenefitFamilyDatasetEntityLoaded", Thread:=ThreadOption.UserInterface)> _
    <EventSubscription("BenefitFamilyDatasetEntityRefreshed", Thread:=ThreadOption.UserInterface)> _
    <EventSubscription("BenefitFamilyDatasetEntityCleared", Thread:=ThreadOption.UserInterface)> _
    <EventSubscription("UpdateNavigationTreeview", Thread:=ThreadOption.UserInterface)> _
    Public Sub BuildMenu(ByVal sender As Object, ByVal e As EventArgs)
        UpdateMenu()
    End Sub

    ''' <summary>
    ''' LoadModules also calls this directly for a new family, passing Guid.Empty and a newly issued
    ''' ID, so both paths share the same sequence. Steps run in order: close views, publish the
    ''' family search, raise alerts, select a node. The isNew check comes after the search event, so
    ''' it sees whatever family the subscribers left in the data module.
    ''' </summary>
    <EventSubscription("Set Family Search ID", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnShowFamily(ByVal sender As Object, ByVal e As EventArgs(Of Guid, Integer))
        'lock the mouse
        LockMouse()

        ' Published before the family search so that subscribers receive it while the previous
        ' family is still current.
        RaiseEvent CloseYourView(Me, New EventArgs(Of Boolean)(True))

        RaiseEvent LoadSetBenefitFamilySearch(Me, e)

        RaiseEvent BringFamilyAlertsToFront(Me, Nothing)

        ' The cast requires BenefitFamily to be a cWICBusinessObject. A new, unsaved family goes
        ' to the new-family node; an existing one goes to the family node.
        If CType(_datamodule.BenefitFamily, cWICBusinessObject).isNew Then
            View.SelectNewFamilyNode()
        Else
            View.SelectFamilyNode()
        End If

        Me.UnlockMouse()
    End Sub

    ''' <summary>
    ''' Unlike OnShowFamily, this loads the family directly through the data module by its Guid and
    ''' does not publish a search event. The Long in e.Second is not read here.
    ''' </summary>
    <EventSubscription("Load Family To AuditTrail", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnLoadFamilyToAuditTrail(ByVal sender As Object, ByVal e As EventArgs(Of Guid, Long))
        'lock the mouse
        LockMouse()

        RaiseEvent CloseYourView(Me, New EventArgs(Of Boolean)(True))

        ' The family is loaded before the alerts and audit trail events are raised, so those
        ' subscribers see the requested family.
        _datamodule.GetBenefitFamily(e.First)

        RaiseEvent BringFamilyAlertsToFront(Me, Nothing)

        RaiseEvent LoadFoodsEBTOnlyAuditTrail(Me, New EventArgs)

        ' The tree selection follows the view load, so the node changes only after the audit trail
        ' event has been published.
        View.SelectAuditTrailNode()

        Me.UnlockMouse()
    End Sub

#End Region

    <EventSubscription("Set Transfer Family Search ID", Thread:=ThreadOption.UserInterface)> _
   Public Sub OnShowTransferFamily(ByVal sender As Object, ByVal e As EventArgs(Of Guid))
        'lock the mouse
        LockMouse()

        RaiseEvent CloseYourView(Me, New EventArgs(Of Boolean)(True))

        ' The family is fetched for transfer unless it is the one already loaded, which is used
        ' as is.
        If (_datamodule.BenefitFamily Is Nothing) OrElse _datamodule.BenefitFamily.ID <> e.Data Then
            _datamodule.GetBenefitFamilyToTransfer(e.Data)
        End If

        ' If neither the existing family nor the fetch produced a family, no transfer view is
        ' opened and no node is selected. The mouse is still unlocked below.
        If (_datamodule.BenefitFamily IsNot Nothing) Then
            RaiseEvent LoadActivityTransferFamily(Me, New EventArgs())
            View.SelectTransferFamilyNode()
        End If

        Me.UnlockMouse()
    End Sub

    <EventSubscription("SelectFamilyNode", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnSelectFamilyNode(ByVal sender As Object, ByVal e As EventArgs)
        View.SelectFamilyNode()
    End Sub

    <EventSubscription("SelectSearchNode", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnSelectSearchNode(ByVal sender As Object, ByVal e As EventArgs)
        View.SelectSearchNode()
    End Sub

    <EventSubscription("SelectAddressNode", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnSelectAddressNode(ByVal sender As Object, ByVal e As EventArgs)
        View.SelectAddressNode()
    End Sub

    ''' <summary>
    ''' BeforeProcess and AfterProcess only switch the view's indicator on and off. Nothing is
    ''' counted, so one AfterProcess clears it even after several BeforeProcess events.
    ''' </summary>
    <EventSubscription("BeforeProcess", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnBeforeProcess(ByVal sender As Object, ByVal e As EventArgs)
        View.ProcessIsOn(True)
    End Sub

    <EventSubscription("AfterProcess", Thread:=ThreadOption.UserInterface)> _
    Public Sub OnAfterProcess(ByVal sender As Object, ByVal e As EventArgs)
        View.ProcessIsOn(False)
    End Sub
#End Region

    ''' <summary>
    ''' The disconnected-login flag is copied to the view before the tree is built, so it is already
    ''' set while the branches are created. This calls the parameterless BuildMenu; node enabling
    ''' waits for the first family event handled by UpdateMenu.
    ''' </summary>
    Public Overrides Sub OnViewReady()
        MyBase.OnViewReady()

        Dim userSettings As cUserApplicationSettings
        userSettings = WorkItem.Services.Get(Of ILoginService)().GetUserApplicationSetting()
        View.IsDisconnected = userSettings.IsDisconnectedLogin

        BuildMenu()
    End Sub

    Public Sub ResetSecurity()
        WorkItem.Services.Get(Of ISecurityService)().ResetSecurity()
    End Sub

#Region " Public Method: General Access Rights "

    ''' <summary>
    ''' Permissions come from two sources. With a family loaded, they are unit permissions for the
    ''' "CS" area scoped to the family's local agency and clinic, refetched on every call, and the
    ''' result is CanAccess. Without a family, they are the user's own "CS" permission, and the
    ''' result is CanEnable. Any missing permission gives False.
    ''' </summary>
    Public Function GetAccessToNode(ByVal name As String) As Boolean
        Dim actionEnable As Boolean = False
        Dim securityService As ISecurityService = WorkItem.Services.Get(Of ISecurityService)()
        If _datamodule.BenefitFamily IsNot Nothing Then
            'get unit permissions
            _unitAccesses = securityService.GetUnitPermissions("CS", _datamodule.BenefitFamily.LocalAgencyId, _datamodule.BenefitFamily.ClinicId)

            'find permission for autorization node
            Dim unitAccess As IUnitAccess = Nothing
            ' Guards against a Nothing dictionary and an absent key, so an unknown node name
            ' returns False instead of throwing KeyNotFoundException.
            If _unitAccesses IsNot Nothing AndAlso _unitAccesses.ContainsKey(name) Then
                unitAccess = _unitAccesses(name)
            End If
            If unitAccess IsNot Nothing Then
                actionEnable = unitAccess.CanAccess
            End If
        Else
            'find permission for autorization node
            Dim permission As Permission = securityService.GetMyPermission("CS", name)
            If permission IsNot Nothing Then
                actionEnable = permission.CanEnable
            End If
        End If

        Return actionEnable
    End Function

    ''' <summary>
    ''' Always uses the user's own permission, whatever family is loaded. The Boolean starts as
    ''' False, so an absent permission returns False.
    ''' </summary>
    Public Function GetAccessToUnit(ByVal name As String) As Boolean
        Dim actionEnable As Boolean
        Dim securityService As ISecurityService = WorkItem.Services.Get(Of ISecurityService)()
        'find permission for autorization node
        Dim permission As Permission = securityService.GetMyPermission("CS", name)
        If permission IsNot Nothing Then
            actionEnable = permission.CanEnable
        End If

        Return actionEnable
    End Function

    ''' <summary>
    ''' Same lookup as GetAccessToUnit, but it returns CanUpdate; an absent permission gives False.
    ''' </summary>
    Public Function GetUpdateAccessToUnit(ByVal name As String) As Boolean
        Dim actionEnable As Boolean
        Dim securityService As ISecurityService = WorkItem.Services.Get(Of ISecurityService)()
        'find permission for autorization node
        Dim permission As Permission = securityService.GetMyPermission("CS", name)
        If permission IsNot Nothing Then
            actionEnable = permission.CanUpdate
        End If

        Return actionEnable
    End Function

    ''' <summary>
    ''' Same lookup again, returning CanExecute; an absent permission gives False.
    ''' </summary>
    Public Function GetExecuteAccessToUnit(ByVal name As String) As Boolean
        Dim actionEnable As Boolean
        Dim securityService As ISecurityService = WorkItem.Services.Get(Of ISecurityService)()
        'find permission for autorization node
        Dim permission As Permission = securityService.GetMyPermission("CS", name)
        If permission IsNot Nothing Then
            actionEnable = permission.CanExecute
        End If

        Return actionEnable
    End Function

#End Region

#Region " Build Menu "

    ''' <summary>
    ''' The three flags have different defaults. Voter registration is on unless the parameter is
    ''' exactly NO after trim and upper-casing: " no " turns it off, "N" leaves it on. Farmers
    ''' market and emergency preparedness are off unless the value is YES: " yes" turns them on, "Y"
    ''' does not. Blank values keep the defaults.
    ''' </summary>
    Private Sub BuildMenu()
        Dim useVoterRegistration As Boolean = True
        Dim useFarmersMarket As Boolean
        Dim useEmergencyPreparedness As Boolean

        Dim voterRegistrationParameter As cSystemParameter = _systemParameterService.GetSystemParameter(STATE_USE_VOTER_REGISTRATION)

        ' Inside this branch the value is already known to equal NO, so the assignment below
        ' always sets False.
        If Not String.IsNullOrWhiteSpace(voterRegistrationParameter.CharacterValue) AndAlso voterRegistrationParameter.CharacterValue.Trim().ToUpper() = "NO" Then
            useVoterRegistration = (voterRegistrationParameter.CharacterValue.Trim().ToUpper() <> "NO")
        End If

        ' StateUseFarmersMarket is read twice here, so the service is queried twice.
        If Not String.IsNullOrWhiteSpace(Me.StateUseFarmersMarket) Then
            useFarmersMarket = (Me.StateUseFarmersMarket.Trim().ToUpper() = "YES")
        End If

        If Not String.IsNullOrWhiteSpace(Me.StateEmergencyPreparedness) Then
            useEmergencyPreparedness = (Me.StateEmergencyPreparedness.Trim().ToUpper() = "YES")
        End If

        View.BuildMenu(useVoterRegistration, useFarmersMarket, useEmergencyPreparedness, Me.FoodBenefitDeliveryMethod)

        ' Expanding runs after BuildMenu so that the newly created nodes are included.
        View.ExpandTreeView()

    End Sub

    ''' <summary>
    ''' Enables nodes by participant category. isPregnant covers pregnant, breastfeeding and
    ''' not-breastfeeding participants; isChild covers children and infants. For example, a
    ''' breastfeeding woman followed by an infant sets both flags after two iterations and the loop
    ''' exits. An empty participant list gives EnabledMenu(False, False). With no family loaded, the
    ''' whole menu is disabled.
    ''' </summary>
    Private Sub UpdateMenu()
        If _datamodule.BenefitFamily IsNot Nothing Then
            Dim participants As ClientList(Of cParticipant)
            Dim isPregnant As Boolean = False
            Dim isChild As Boolean = False
            ' When over-age and deceased participants are being shown, they also count towards the
            ' flags; otherwise only current participants do.
            If _datamodule.ShowingOverAgeAndDeceased Then
                participants = _datamodule.BenefitFamily.AllParticipants
            Else
                participants = _datamodule.BenefitFamily.CurrentParticipants
            End If

            For Each participant As cParticipant In participants
                ' Participants with no status record are skipped entirely, even if their category
                ' properties would be true.
                If participant.MostRecentParticipantStatus IsNot Nothing Then
                    ' Once a flag is True it is never re-evaluated, so later participants cannot
                    ' turn it back off.
                    If Not isPregnant Then
                        isPregnant = participant.IsPregnant OrElse participant.IsBreastfeeding OrElse participant.IsNotBreastfeeding
                    End If

                    If Not isChild Then
                        isChild = participant.IsChild OrElse participant.IsInfant
                    End If
                End If

                If isPregnant = True And isChild = True Then
                    Exit For
                End If
            Next
            View.EnabledMenu(isPregnant, isChild)
        Else
            View.DisableMenu()
        End If
    End Sub

    Private Sub AddCardActivitiesMenu()
    End Sub

#End Region

#Region " Method: CloseView "

    Public Sub OnCloseView()
        MyBase.CloseView()
    End Sub

#End Region

#Region " Method: CanMoveFromView "

    ''' <summary>
    ''' Maps the target node to a UI area. All six search nodes share "ClinicServices.Search", so
    ''' "nodeClinicServicesSearchWaitingList" yields that area. Every unlisted node, including all
    ''' family, assessment and food nodes, falls to "ClinicServices.BenefitFamily". With no
    ''' subscriber changing Second, the method returns True and CloseYourCSView is raised.
    ''' </summary>
    Public Function CanMoveFromView(ByVal nodeName As String) As Boolean
        Dim uiArea As String
        Select Case nodeName
            Case "nodeClinicServicesBenefitsAvailableList"
                uiArea = "ClinicServices.BenefitsAvailableList"
            Case "nodeClinicServicesSearchSimple", _
                 "nodeClinicServicesSearchAdvanced", _
                 "nodeClinicServicesSearchBFPCCaseload", _
                 "nodeClinicServicesSearchBFPCAssignment", _
                 "nodeClinicServicesSearchInvestigatorFamily", _
                 "nodeClinicServicesSearchWaitingList"
                uiArea = "ClinicServices.Search"
            Case "nodeClinicServicesNewFamily"
                uiArea = "ClinicServices.NewFamily"
            Case Else
                uiArea = "ClinicServices.BenefitFamily"
        End Select

        Dim e As New EventArgs(Of String, Boolean)(uiArea, True)
        RaiseEvent ChangingCSUIArea(Me, e)

        ' The current CS view is closed only when navigation is allowed, so a veto leaves it open.
        If e.Second Then
            RaiseEvent CloseYourCSView(Me, New EventArgs())
        End If

        Return e.Second
    End Function

    ''' <summary>
    ''' Public wrappers over the base class lock calls. The family handlers and LoadModules use them
    ''' as a pair around their work.
    ''' </summary>
    Public Sub LockMouse()
        MyBase.LockMouse()
    End Sub

    Public Sub UnlockMouse()
        MyBase.UnLockMouse()
    End Sub

#End Region

#Region " Method: LoadModules "

    ''' <summary>
    ''' Select Case True tests the cases in order and runs only the first whose String.Equals
    ''' (ordinal, case-sensitive) comparison holds. An unknown name raises nothing, but the lock and
    ''' unlock still happen. A Nothing nodeName throws on .Equals, and that exception is logged and
    ''' rethrown like any other.
    ''' </summary>
    Public Sub LoadModules(ByVal nodeName As String)

        Try
            'lock the mouse
            LockMouse()

            Select Case True
                Case (nodeName.Equals("nodeClinicServicesSearchSimple"))
                    RaiseEvent LoadSearchSimple(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesSearchAdvanced"))
                    RaiseEvent LoadSearchAdvanced(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesSearchBFPCCaseload"))
                    RaiseEvent LoadSearchBFPCCaseload(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesSearchBFPCAssignment"))
                    RaiseEvent LoadSearchBFPCAssignment(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesSearchInvestigatorFamily"))
                    RaiseEvent LoadSearchInvestigatorFamily(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesSearchWaitingList"))
                    RaiseEvent LoadSearchWaitingList(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesNewFamily"))
                    ' The True argument makes the service lookup throw when
                    ' IForwardFacingIDService is not registered, instead of returning Nothing. An
                    ' ID of zero or less is treated as none available.
                    Dim familyID As Integer = WorkItem.Services.Get(Of IForwardFacingIDService)(True).GetFamilyForwardFacingID()
                    If familyID <= 0 Then
                        MessageBox.Show("No Family IDs are available.", "New Family")
                    Else
                        ' Routes a new family through the same handler as a searched family.
                        ' Guid.Empty marks that no existing family is being loaded.
                        Me.OnShowFamily(Me, New EventArgs(Of Guid, Integer)(Guid.Empty, familyID))
                    End If
                Case (nodeName.Equals("nodeClinicServicesFamilyIntakeCertificationGuide"))
                    RaiseEvent LoadFamilyIntakeCertificationGuide(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFamilyIntakeFamily"))
                    RaiseEvent LoadFamilyIntakeFamily(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFamilyIntakeIdentity"))
                    RaiseEvent LoadFamilyIntakeIdentity(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFamilyIntakeContactAddress"))
                    RaiseEvent LoadFamilyIntakeContactAddress(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFamilyIntakeIncomeResidency"))
                    RaiseEvent LoadFamilyIntakeIncomeResidency(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFamilyIntakeVoterRegistration"))
                    RaiseEvent LoadFamilyIntakeVoterRegistration(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFamilyIntakeApplication"))
                    RaiseEvent LoadFamilyIntakeApplication(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFamilyIntakeParticipantCategory"))
                    RaiseEvent LoadFamilyIntakeParticipantCategory(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFamilyIntakeReferralsFamily"))
                    RaiseEvent LoadFamilyIntakeReferralsFamily(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFamilyIntakeReferralsParticipant"))
                    RaiseEvent LoadFamilyIntakeReferralsParticipant(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFamilyIntakeCommentsAlerts"))
                    RaiseEvent LoadFamilyIntakeCommentsAlerts(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesActivityAppointmentHistory"))
                    RaiseEvent LoadActivityAppointmentHistory(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesActivityTransferFamily"))
                    RaiseEvent LoadActivityTransferFamily(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesActivityRetrieveParticipant"))
                    RaiseEvent LoadActivityRetrieveParticipant(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesActivitySurvey"))
                    RaiseEvent LoadActivitySurvey(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesActivityCustomerServiceLog"))
                    RaiseEvent LoadActivityCustomerServiceLog(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesActivityParticipantViolations"))
                    RaiseEvent LoadActivityParticipantViolations(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesActivityAdminHearing"))
                    RaiseEvent LoadActivityAdminHearing(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesAssessmentVisitSummary"))
                    RaiseEvent LoadAssessmentVisitSummary(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesAssessmentPregnancy"))
                    RaiseEvent LoadAssessmentPregnancy(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesAssessmentBFPCDocumentation"))
                    RaiseEvent LoadAssessmentBFPCDocumentation(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesAssessmentAnthropometrics"))
                    RaiseEvent LoadAssessmentAnthropometrics(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesAssessmentBreastfeeding"))
                    RaiseEvent LoadAssessmentBreastfeeding(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesAssessmentBlood"))
                    RaiseEvent LoadAssessmentBlood(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesAssessmentNutritionInterview"))
                    RaiseEvent LoadAssessmentNutritionInterview(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesAssessmentRisk"))
                    RaiseEvent LoadAssessmentRisk(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesCertificationTerminationCertification"))
                    RaiseEvent LoadCertificationTerminationCertification(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesEducationAndCareNutritionEducation"))
                    RaiseEvent LoadEducationAndCareNutritionEducation(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesEducationAndCareCarePlanParticipant"))
                    RaiseEvent LoadEducationAndCareCarePlanParticipant(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesEducationAndCareCarePlanFamily"))
                    RaiseEvent LoadEducationAndCareCarePlanFamily(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesEducationAndCareBFEquipment"))
                    RaiseEvent LoadEducationAndCareBFEquipment(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFoodsPaperOnlyFoodPackage"))
                    RaiseEvent LoadFoodsPaperOnlyFoodPackage(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFoodsPaperOnlyFoodPackageHistory"))
                    RaiseEvent LoadFoodsPaperOnlyFoodPackageHistory(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFoodsPaperOnlyReturnedFormula"))
                    RaiseEvent LoadFoodsPaperOnlyReturnedFormula(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFoodsPaperOnlyFoodBenefits"))
                    RaiseEvent LoadFoodsPaperOnlyFoodBenefits(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFoodsPaperOnlyFIHistory"))
                    RaiseEvent LoadFoodsPaperOnlyFIHistory(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFoodsPaperOnlyFMNP"))
                    RaiseEvent LoadFoodsPaperOnlyFMNP(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFoodsPaperOnlyManualFIs"))
                    RaiseEvent LoadFoodsPaperOnlyManualFIs(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFoodsEBTOnlyFoodPackage"))
                    RaiseEvent LoadFoodsEBTOnlyFoodPackage(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFoodsEBTOnlyFoodPackageHistory"))
                    RaiseEvent LoadFoodsEBTOnlyFoodPackageHistory(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFoodsEBTOnlyReturnedFormula"))
                    RaiseEvent LoadFoodsEBTOnlyReturnedFormula(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFoodsEBTOnlyCardOperations"))
                    RaiseEvent LoadFoodsEBTOnlyCardOperations(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFoodsEBTOnlyFoodBenefits"))
                    RaiseEvent LoadFoodsEBTOnlyFoodBenefits(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFoodsEBTOnlyAuditTrail"))
                    RaiseEvent LoadFoodsEBTOnlyAuditTrail(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesFoodsEBTOnlyFMNP"))
                    RaiseEvent LoadFoodsEBTOnlyFMNP(Me, New EventArgs)
                Case (nodeName.Equals("nodeClinicServicesBenefitsAvailableList"))
                    RaiseEvent LoadBenefitsAvailableList(Me, New EventArgs)
            End Select
        Catch ex As Exception
            ' The exception is logged first and then rethrown with Throw, which keeps its original
            ' stack trace; the Finally block still unlocks the mouse.
            LogError(ex)
            Throw
        Finally
            'unlock the mouse
            UnlockMouse()
        End Try

    End Sub

    ''' <summary>
    ''' Writes one file per call. The name joins the UTC year, month, day, hour, minute and second
    ''' without zero padding, so month 1 day 12 and month 11 day 2 both produce "112". WriteAllText
    ''' replaces any existing file, so a second error with the same name overwrites the first.
    ''' </summary>
    Public Sub LogError(ByVal ex As Exception)
        ' Write the string to a file
        If Directory.Exists("c:\TALMEBEXLog") = False Then
            Directory.CreateDirectory("c:\TALMEBEXLog")
        End If
        Dim fileText As String = CreateExceptionLogString(ex, 0)
        System.IO.File.WriteAllText("c:\TALMEBEXLog\log" & DateTime.UtcNow.Year.ToString() & DateTime.UtcNow.Month.ToString() & DateTime.UtcNow.Day.ToString() & DateTime.UtcNow.Hour.ToString() & DateTime.UtcNow.Minute.ToString() & DateTime.UtcNow.Second.ToString() & ".txt", fileText)
    End Sub

    ''' <summary>
    ''' Builds the text recursively, raising the level by one per nesting. An EventTopicException
    ''' expands every subscriber exception it collected and does not follow its own InnerException.
    ''' Any other exception follows its InnerException chain. For example, a topic exception
    ''' wrapping two handler exceptions, each with one inner exception, logs levels 0, 1, 2, 1, 2.
    ''' </summary>
    Private Function CreateExceptionLogString(ByVal ex As Exception, ByVal lvl As Integer) As String
        Dim returnText As String = String.Empty
        returnText = returnText + "Level " & lvl.ToString() & " " & ex.Message & vbCrLf & ex.StackTrace & vbCrLf & vbCrLf

        If TypeOf ex Is EventTopicException Then
            ' Each subscriber's exception is expanded in collection order, each with its own inner
            ' chain, so the log keeps every failing handler and not just the first.
            For Each childException As Exception In DirectCast(ex, EventTopicException).Exceptions
                returnText = returnText & CreateExceptionLogString(childException, lvl + 1)
            Next
        ElseIf ex.InnerException IsNot Nothing Then
            returnText = returnText & CreateExceptionLogString(ex.InnerException, lvl + 1)
        End If
        Return returnText
    End Function

#End Region

End Class
