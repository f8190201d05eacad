' Serves as the shared abstract base for clinic-services presenters over a view of type TView,
' building on the CompositeUI Presenter. Platform services arrive through write-only properties
' marked ServiceDependency, which the CompositeUI object builder sets when it builds the
' presenter. Each setter only stores its service in a private field for use inside this class.
' Other private fields hold toolbar items, mode flags, header and footer images, and printing
' counters that make up the class's shared state. Events tagged with EventPublication are
' broadcast globally through the event broker under fixed topic names, so other modules can update
' menus and the navigation tree without direct references.
Imports TALMEBEX.Infrastructure.Interface
Imports Microsoft.Practices.CompositeUI.Utility
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.Infrastructure.Interface.Exceptions
Imports TALMEBEX.IncomeGuidelineController.Interface.Services
Imports TALMEBEX.SignatureCaptureController.Interface.Services
Imports TALMEBEX.SignaturePadPromptController.Interface.Services
Imports TALMEBEX.HIEController.Interface.Services
Imports TALMEBEX.CSViewModule.Enumerations
Imports TALMEBEX.CSViewModule.UIController
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.Infrastructure.Interface.Utillity
Imports System.Drawing.Printing
Imports TALMEBEX.UIOutPutController.Interface.Services
Imports TALMEBEX.UIOutPutController.Interface.Enumerations
Imports TALMEBEX.UIOutputImageController.Interface.BusinessEntities
Imports TALMEBEX.UIOutputImageController.Interface.Services

''' <summary>
''' Define the ClinicServices Presenter interface. This interface will share with other modules
''' </summary>
''' <remarks></remarks>
Partial Public MustInherit Class ClinicServicePresenter(Of TView)
    Inherits Presenter(Of TView)

#Region "Constructors"

    ''' <summary>
    ''' Protected because the class is MustInherit, so only derived presenters construct it.
    ''' Services are injected after construction, so the constructor must not rely on them.
    ''' </summary>
    Protected Sub New()
        MyBase.New()
    End Sub

#End Region

#Region "Properties"

#Region "Services"
    ''' <summary>
    ''' Write-only, so the injected service is reachable only inside this class through
    ''' _systemParmService.
    ''' </summary>
    <ServiceDependency()> _
    Public WriteOnly Property SystemParmService() As ISystemParameterService
        Set(ByVal value As ISystemParameterService)
            _systemParmService = value
        End Set
    End Property

    <ServiceDependency()> _
    Public WriteOnly Property HIEService() As IHIEService
        Set(ByVal value As IHIEService)
            _hieService = value
        End Set
    End Property

    ''' <summary>
    ''' Backing fields for the two services above. They stay Nothing until injection has run.
    ''' </summary>
    Dim _systemParmService As ISystemParameterService
    Dim _hieService As IHIEService
    <ServiceDependency()> _
    Public WriteOnly Property IncomeGuideline() As IIncomeGuidelineService
        Set(ByVal value As IIncomeGuidelineService)
            _incomeGuideline = value
        End Set
    End Property

    ''' <summary>
    ''' Like the other dependency setters, this keeps the service in a private field and never
    ''' exposes it again.
    ''' </summary>
    <ServiceDependency()> _
    Public WriteOnly Property CaptureSIService() As ISignatureCaptureService
        Set(ByVal value As ISignatureCaptureService)
            _signatureservice = value
        End Set
    End Property
    '''<summary>
    ''' Adding New Controller for Signature Pad Prompt Service
    '''</summary>
    ''' <remarks></remarks>
    <ServiceDependency()> _
    Public WriteOnly Property FromPadPromtseService() As ISignaturePadPromptService
        Set(ByVal value As ISignaturePadPromptService)
            _signaturePadPromtService = value
        End Set
    End Property

#End Region
    ''' <summary>
    ''' Created eagerly, so it is never Nothing, even before any error message is added.
    ''' </summary>
    Dim _errorMessages As New ClientList(Of cErrorMessage)

    Dim _toolStripHiddenLabelFirst As ToolStripLabel
    Dim _toolStripHiddenLabelSecond As ToolStripLabel
    Dim _toolStripHiddenLabelPrim As ToolStripLabel
    Dim _changeClinic As ToolStripButton
    Dim _newFamilyButton As ToolStripButton
    Dim _toolStripRecentFamily As ToolStripDropDownButton
    Dim _refresh As ToolStripButton
    Dim _menuItemShowOverAgeAndDeceased As ToolStripMenuItem
    Dim _menuItemRecentFamily As ToolStripMenuItem
    Dim _lblFamily As ToolStripLabel
    Dim _lblFamilyData As ToolStripLabel
    Dim _lblHiddenMember As ToolStripLabel

    Dim _lblFoster As ToolStripLabel
    ''' <summary>
    ''' These mode flags start False. IsRefreshFamily exposes only the first one, read-only, to
    ''' derived presenters.
    ''' </summary>
    Dim _isRefreshFamily As Boolean = False
    Dim _inPopupMode As Boolean = False
    Dim _isNewFamily As Boolean = False

    Dim _incomeGuideline As IIncomeGuidelineService
    Dim _signatureservice As ISignatureCaptureService
    Dim _signaturePadPromtService As ISignaturePadPromptService

    Dim _headerImage As cUIOutputImage
    Dim _footerImage As cUIOutputImage
    Dim _UIOutputImagesService As IUIOutputImageService

    ''' <summary>
    ''' WithEvents lets Handles clauses in this class attach to the document's print events. The one
    ''' instance is created with the presenter and kept for its lifetime.
    ''' </summary>
    Private WithEvents _printDocument As PrintDocument = New PrintDocument()
    Dim _curr As Integer
    Dim _currthree As Integer
    Dim _currfour As Integer
    Dim iVal As Short
    Dim tmpinf As Integer
    Dim _currinfant As Integer
    Dim valinf As Integer
    Dim _currfive As Integer
    Dim icontact As Integer = 0
    Dim NewPage As Boolean
    Dim nPageNo As Short
    ''' <summary>
    ''' Print-progress counters. _pageIndex and icontact start at zero explicitly, and the other
    ''' numeric fields start at zero by default.
    ''' </summary>
    Dim _pageIndex As Integer = 0
    Dim _printedRows As Integer

    Protected ReadOnly Property ViewForm() As System.Windows.Forms.Form
        Get
            ' TryCast yields Nothing when the view is not a Form, so callers must check the result
            ' before using it.
            Return TryCast(Me.View, Form)

        End Get
    End Property
    Protected ReadOnly Property IsRefreshFamily() As Boolean
        Get
            Return _isRefreshFamily
        End Get
    End Property
#End Region

#Region "Events"

    ''' <summary>
    ''' Global scope delivers the event to subscribers in any work item that subscribe to the same
    ''' topic string. Changing a topic name silently disconnects those subscribers.
    ''' </summary>
    <EventPublication("UpdateNavigationTreeview", PublicationScope.Global)> _
    Public Event UpdateNavigationTreeview As EventHandler(Of EventArgs)
    <EventPublication("SelectSearchNode", PublicationScope.Global)> _
    Public Event SelectSearchNode As EventHandler(Of EventArgs)

    ''' <summary>
    ''' The argument carries a single string for subscribers to read.
    ''' </summary>
    <EventPublication("MainMenuEdit", PublicationScope.Global)> _
    Public Event AddMainMenuEdit As EventHandler(Of EventArgs(Of String))
    <EventPublication("EditMenuDelete", PublicationScope.Global)> _
    Public Event DeleteEditMenu As EventHandler(Of EventArgs)
    ''' <summary>
    ''' One argument object carries five strings, which subscribers must read by position.
    ''' </summary>
    <EventPublication("MainMenuCAct", PublicationScope.Global)> _
    Public Event AddMainMenuCardActivities As EventHandler(Of EventArgs(Of String, String, String, String, String))
    <EventPublication("CActMenuDelete", PublicationScope.Global)> _
    Public Event DeleteCardActivitiesMenu As EventHandler(Of EventArgs)
    <EventPublication("MainMenuView", PublicationScope.Global)> _
    Public Event AddMainMenuView As EventHandler(Of EventArgs(Of String))
    <EventPublication("ViewMenuDelete", PublicationScope.Global)> _
    Public Event DeleteViewMenu As EventHandler(Of EventArgs)
    ''' <summary>
    ''' Pairs a string with an integer in one argument.
    ''' </summary>
    <EventPublication("MainMenuPrintout", PublicationScope.Global)> _
    Public Event AddMainMenuPrintout As EventHandler(Of EventArgs(Of String, Integer))
    <EventPublication("PrintoutMenuDelete", PublicationScope.Global)> _
    Public Event DeletePoutMenu As EventHandler(Of EventArgs)
    ''' <summary>
    ''' Hands subscribers the ToolStripMenuItem instance itself rather than only its text.
    ''' </summary>
    <EventPublication("PrintMenuUpdate", PublicationScope.Global)> _
    Public Event UpdateClinicServicePrintMenu As EventHandler(Of EventArgs(Of System.Windows.Forms.ToolStripMenuItem))
#End Region

End Class
