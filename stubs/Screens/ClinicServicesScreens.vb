' Stand-in for the Clinic Services screens of other modules: a simple search and a family view built on ClinicServicePresenter.
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.EnterpriseLibrary.Validation
Imports Microsoft.Practices.ObjectBuilder
Imports TALMEBEX.CSViewModule
Imports TALMEBEX.ClinicServicesDataModule
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

''' <summary>
''' The screens module: its controller opens the screens when the navigation tree asks.
''' </summary>
Public Class ScreensModule
    Inherits ModuleInit
    Private ReadOnly _rootWorkItem As WorkItem

    <InjectionConstructor()>
    Public Sub New(<ServiceDependency()> ByVal rootWorkItem As WorkItem)
        _rootWorkItem = rootWorkItem
    End Sub

    Public Overrides Sub Load()
        MyBase.Load()
        _rootWorkItem.Items.AddNew(Of ScreensController)()
    End Sub
End Class

''' <summary>
''' Shows the simple search for its node and the family view for the family-area nodes and for a
''' family the data module has just loaded, in the shell's "MainWorkspace".
''' </summary>
Public Class ScreensController
    <ServiceDependency()> Public Property WorkItem As WorkItem

    <EventSubscription("nodeClinicServicesSearchSimple", Thread:=ThreadOption.UserInterface)>
    Public Sub OnSimpleSearch()
        Show(WorkItem.SmartParts.AddNew(Of SimpleSearch)())
    End Sub

    <EventSubscription("Get Family Search ID", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesActivityAdminHearing", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesActivityAppointmentHistory", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesActivityCustomerServiceLog", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesActivityParticipantViolations", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesActivityRetrieveParticipant", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesActivitySurvey", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesActivityTransferFamily", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesAssessmentAnthropometrics", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesAssessmentBFPCDocumentation", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesAssessmentBlood", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesAssessmentBreastfeeding", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesAssessmentNutritionInterview", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesAssessmentPregnancy", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesAssessmentRisk", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesAssessmentVisitSummary", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesCertificationTerminationCertification", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesEducationAndCareBFEquipment", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesEducationAndCareCarePlanFamily", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesEducationAndCareCarePlanParticipant", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesEducationAndCareNutritionEducation", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFamilyIntakeApplication", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFamilyIntakeCertificationGuide", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFamilyIntakeCommentsAlerts", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFamilyIntakeContactAddress", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFamilyIntakeFamily", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFamilyIntakeIdentity", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFamilyIntakeIncomeResidency", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFamilyIntakeParticipantCategory", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFamilyIntakeReferralsFamily", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFamilyIntakeReferralsParticipant", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFamilyIntakeVoterRegistration", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFoodsEBTOnlyAuditTrail", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFoodsEBTOnlyCardOperations", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFoodsEBTOnlyFMNP", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFoodsEBTOnlyFoodBenefits", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFoodsEBTOnlyFoodPackage", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFoodsEBTOnlyFoodPackageHistory", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFoodsEBTOnlyReturnedFormula", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFoodsPaperOnlyFIHistory", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFoodsPaperOnlyFMNP", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFoodsPaperOnlyFoodBenefits", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFoodsPaperOnlyFoodPackage", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFoodsPaperOnlyFoodPackageHistory", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFoodsPaperOnlyManualFIs", Thread:=ThreadOption.UserInterface)>
    <EventSubscription("nodeClinicServicesFoodsPaperOnlyReturnedFormula", Thread:=ThreadOption.UserInterface)>
    Public Sub OnFamilyArea()
        Show(WorkItem.SmartParts.AddNew(Of FamilyView)())
    End Sub

    Private Sub Show(ByVal view As Form)
        WorkItem.Workspaces("MainWorkspace").Show(view)
    End Sub
End Class

''' <summary>
''' Lists the families of the data module; Open shows the chosen one.
''' </summary>
Public Class SimpleSearch
    Inherits Form
    Private _presenter As SimpleSearchPresenter
    Public ReadOnly Families As New ListBox With {.Dock = DockStyle.Fill, .FormattingEnabled = True}

    <CreateNew()> Public WriteOnly Property Presenter As SimpleSearchPresenter
        Set(ByVal value As SimpleSearchPresenter)
            _presenter = value
            _presenter.View = Me
        End Set
    End Property

    Public Sub New()
        Name = "SimpleSearch"
        Text = "Simple Search"
        Dim open As New Button With {.Text = "Open", .Dock = DockStyle.Bottom}
        AddHandler open.Click, Sub() Me.Open()
        AddHandler Families.DoubleClick, Sub() Me.Open()
        AddHandler Families.Format, Sub(sender, e) e.Value = CType(e.ListItem, BenefitFamily).FFFamilyID & " - " & CType(e.ListItem, BenefitFamily).EndorserFullNameExcludingMnemonics
        Controls.Add(Families)
        Controls.Add(open)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        _presenter.OnViewReady()
        Families.DataSource = _presenter.Families.ToList()
        MyBase.OnLoad(e)
    End Sub

    Public Sub Open()
        If Families.SelectedItem IsNot Nothing Then _presenter.Open(CType(Families.SelectedItem, BenefitFamily))
    End Sub
End Class

Public Class SimpleSearchPresenter
    Inherits ClinicServicePresenter(Of SimpleSearch)

    Public ReadOnly Property Families As IEnumerable(Of BenefitFamily)
        Get
            Return CType(WorkItem.Services.Get(Of TALMEBEX.ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService)(), ShellServices.ClinicServicesDataModuleService).Families
        End Get
    End Property

    Public Sub Open(ByVal family As BenefitFamily)
        SendSearchResultsId(family.ID, family.FFFamilyID)
    End Sub
End Class

''' <summary>
''' Shows the loaded family's participants and lets the user change the endorser's name.
''' </summary>
Public Class FamilyView
    Inherits BaseClass_ParticipantHeader_Navigator_Form
    Private _presenter As FamilyPresenter
    Public ReadOnly EndorserName As New TextBox With {.Dock = DockStyle.Top}
    Private _showing As Boolean

    <CreateNew()> Public WriteOnly Property Presenter As FamilyPresenter
        Set(ByVal value As FamilyPresenter)
            _presenter = value
            _presenter.View = Me
        End Set
    End Property

    Public Sub New()
        Name = "FamilyView"
        Text = "Family"
        Controls.Add(EndorserName)
        Controls.Add(New Label With {.Text = "Endorser", .Dock = DockStyle.Top})
        AddHandler EndorserName.TextChanged, Sub() If Not _showing Then _presenter.ChangeEndorser(EndorserName.Text)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        _presenter.OnViewReady()
        ShowFamily()
        MyBase.OnLoad(e)
    End Sub

    Public Sub ShowFamily()
        _showing = True
        BindParticipantData()
        EndorserName.Text = DataModule.BenefitFamily?.EndorserFullNameExcludingMnemonics
        _showing = False
    End Sub
End Class

Public Class FamilyPresenter
    Inherits ClinicServicePresenter(Of FamilyView)

    Private ReadOnly Property Family As BenefitFamily
        Get
            Return WorkItem.Services.Get(Of TALMEBEX.ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService)().BenefitFamily
        End Get
    End Property

    Public Sub ChangeEndorser(ByVal name As String)
        Family.EndorserFullNameExcludingMnemonics = name
        Family.CheckIfSaveNeeded = True
    End Sub

    ''' <summary>
    ''' A family needs its endorser's name (message 1101).
    ''' </summary>
    Protected Overrides Sub UpdateViewData()
        Dim results As New ValidationResults()
        If Family IsNot Nothing AndAlso String.IsNullOrWhiteSpace(Family.EndorserFullNameExcludingMnemonics) Then results.AddResult(New WICValidationResult(1101))
        DisplayErrorMessages(results)
    End Sub

    Public Overrides Function Save() As Boolean
        UpdateViewData()
        Return SaveBenefitFamily()
    End Function

    <EventSubscription("ShowOverAgeAndDeceased", Thread:=ThreadOption.UserInterface)>
    Protected Overrides Sub OnRefreshFamily()
        View.ShowFamily()
    End Sub
End Class
