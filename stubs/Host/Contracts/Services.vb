' Stand-in for the shell's service contracts and their business entities (security, parameters, messages, output, devices, servers).
Imports System.Runtime.Serialization
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

Namespace TALMEBEX.SecurityController.Interface.BusinessEntities
    Public Class Permission
        Public Property CanEnable As Boolean
        Public Property CanUpdate As Boolean
        Public Property CanExecute As Boolean
    End Class
End Namespace

Namespace TALMEBEX.SecurityController.Interface.Services
    Public Interface ISecurityService
        Function CanIAccessSystemAreas(ByVal areaCode As String) As Boolean
        Function GetUnitPermission(ByVal areaCode As String, ByVal unitName As String) As IUnitAccess
        Function GetUnitPermission(ByVal areaCode As String, ByVal unitName As String, ByVal localAgencyId As Guid?, ByVal clinicId As Guid?) As IUnitAccess
        Function GetUnitPermission(ByVal areaCode As String, ByVal unitName As String, ByVal ffLocalAgencyId As Short?, ByVal ffClinicId As Integer?) As IUnitAccess
        Function GetUnitPermission(ByVal unitName As String, ByVal dataDate As DateTime, ByVal localAgencyId As Guid?, ByVal clinicId As Guid?) As IUnitAccess
        Function GetUnitPermissions(ByVal areaCode As String, ByVal localAgencyId As Guid, ByVal clinicId As Guid) As Dictionary(Of String, IUnitAccess)
        Function GetMyPermission(ByVal areaCode As String, ByVal unitName As String) As BusinessEntities.Permission
        Sub ResetSecurity()
        Function GetUpdatePermissionLevel(ByVal unitName As String) As Level
        Function GetUpdatePermissionLevel(ByVal areaCode As String, ByVal unitName As String) As Level
        Function GetViewPermissionLevel(ByVal areaCode As String, ByVal unitName As String) As Level
        Function GetExecutePermissionLevel(ByVal areaCode As String, ByVal unitName As String) As Level
    End Interface
End Namespace

Namespace TALMEBEX.SystemParameterController.Interface.BusinessEntities
    Public Class cSystemParameter
        Public Property Name As String
        Public Property CharacterValue As String
    End Class
End Namespace

Namespace TALMEBEX.SystemParameterController.Interface.Services
    Public Interface ISystemParameterService
        Function GetSystemParameter(ByVal parameterName As String) As BusinessEntities.cSystemParameter
    End Interface
End Namespace

Namespace TALMEBEX.ErrorMessageController.Interface.BusinessEntities
    Public Class cErrorMessage
        Public Property PublicErrorCd As Integer
        ''' <summary>
        ''' The message text; {0}-style placeholders take the parameters.
        ''' </summary>
        Public Property PublicErrorDc As String
        ''' <summary>
        ''' 16 marks a blocking message.
        ''' </summary>
        Public Property MessageBoxType As Integer?
    End Class
End Namespace

Namespace TALMEBEX.ErrorMessageController.Interface.Services
    Public Interface IErrorMessageService
        Function GetErrorMessage(ByVal errorNumber As Integer) As BusinessEntities.cErrorMessage
    End Interface
End Namespace

Namespace TALMEBEX.LoginController.Interface.Services
    Public Interface ILoginService
        Function GetStfpID() As Guid
        Function GetUserApplicationSetting() As cUserApplicationSettings
    End Interface
End Namespace

Namespace TALMEBEX.ForwardFacingIDController.Interface.Services
    Public Interface IForwardFacingIDService
        ''' <summary>
        ''' Reserves the next family ID; 0 or less when none is left.
        ''' </summary>
        Function GetFamilyForwardFacingID() As Integer
    End Interface
End Namespace

Namespace TALMEBEX.CacheConfigController.Interface.Services
    Public Interface ICacheConfigService
        Sub GetCSCache()
    End Interface
End Namespace

Namespace TALMEBEX.UIOutPutController.Interface.Services
    Public Interface IUIOutputService
        Sub PrintUIOutput(ByVal outputType As Byte, ByVal values As Dictionary(Of Object, Object))
    End Interface
End Namespace

Namespace TALMEBEX.UIOutputImageController.Interface.BusinessEntities
    Public Class cUIOutputImage
        Public Property ImageTypeCd As String
        Public Property OutputImage As Byte()
    End Class
End Namespace

Namespace TALMEBEX.UIOutputImageController.Interface.Services
    Public Interface IUIOutputImageService
        Function GetUIOutputImages() As ClientList(Of BusinessEntities.cUIOutputImage)
    End Interface
End Namespace

Namespace TALMEBEX.UIOutputTemplateController.Interface.BusinessEntities
    Public Class cUIOutputTemplateReadOnly
        Public Property ID As Byte
        Public Property Name As String
        ''' <summary>
        ''' ENGL, SPAN or BOTH.
        ''' </summary>
        Public Property CSListingCd As String
    End Class
End Namespace

Namespace TALMEBEX.UIOutputTemplateController.Interface.Services
    Public Interface IUIOutputTemplateService
        ReadOnly Property GetUIOutputTemplates As ClientList(Of BusinessEntities.cUIOutputTemplateReadOnly)
    End Interface
End Namespace

Namespace TALMEBEX.IncomeGuidelineController.Interface.BusinessEntities
    Public Class cIncomeGuidelineRO
        Public Property FamilySizeQt As Integer
        Public Property EffectiveDt As DateTimeOffset
        Public Property AnnualAmt As Decimal
        Public Property MonthlyAmt As Decimal
        Public Property TwiceMonthlyAmt As Decimal
        Public Property BiWeeklyAmt As Decimal
        Public Property WeeklyAmt As Decimal
    End Class
End Namespace

Namespace TALMEBEX.IncomeGuidelineController.Interface.Services
    Public Interface IIncomeGuidelineService
        Function GetIncomeGuidelines() As ClientList(Of BusinessEntities.cIncomeGuidelineRO)
    End Interface
End Namespace

Namespace TALMEBEX.HIEController.Interface.Services
    Public Interface IHIEService
        Function GetParticipantData(ByVal userInput As String) As String
    End Interface
End Namespace

Namespace TALMEBEX.SignatureCaptureController.Interface.BusinessEntities
    Public Class SignatureRequest
        Public Property PersonType As ClientList(Of String)
        Public Property SignaturePadText As String
        Public Property LanguageCd As String
        Public Property SignatureType As String
        ''' <summary>
        ''' Who may sign: family member id and name.
        ''' </summary>
        Public Property Signees As Dictionary(Of Guid, String)
        ''' <summary>
        ''' Fills the {0} of the pad prompt.
        ''' </summary>
        Public Property Variable As String
    End Class

    Public Class SignatureResponse
        ''' <summary>
        ''' Blank when the capture succeeded.
        ''' </summary>
        Public Property ErrorMessage As String
        Public Property SignaturePadText As String
        Public Property SPP_ID As Guid?
        Public Property FMemId As Guid?
        Public Property ImageCapture As Byte()
        Public Property ReasonCode As String
        Public Property ProofOfId As String
    End Class
End Namespace

Namespace TALMEBEX.SignatureCaptureController.Interface.Services
    Public Interface ISignatureCaptureService
        Function GetSignature(ByVal request As BusinessEntities.SignatureRequest) As BusinessEntities.SignatureResponse
    End Interface
End Namespace

Namespace TALMEBEX.SignaturePadPromptController.Interface.Services
    Public Class SignaturePadPrompt
        Public Property ID As Guid
        Public Property SignatureType As String
        Public Property LanguageCd As String
        ''' <summary>
        ''' The pad text; {0} takes the names.
        ''' </summary>
        Public Property DisplayText As String
    End Class

    Public Interface ISignaturePadPromptService
        Function GetSignaturePadPrompt(ByVal signatureType As String, ByVal languageCd As String) As SignaturePadPrompt
    End Interface
End Namespace

Namespace TALMEBEX.Services.ClinicServices.BusinessObjects
    ''' <summary>
    ''' A family as the clinic server stores and exchanges it.
    ''' </summary>
    <DataContract()>
    Public Class BenefitFamilyDatasetEntity
        <DataMember()> Public Property BenefitFamilyId As Guid
        <DataMember()> Public Property FFFamilyID As Integer
        <DataMember()> Public Property Disconnected As Boolean
        <DataMember()> Public Property ServiceMessages As String()
    End Class
End Namespace

Namespace TALMEBEX.SystemAdminProxyService
    Public Interface ISystemAdminProxyService
        ''' <summary>
        ''' The compressed entity stored for an error group, or Nothing.
        ''' </summary>
        Function GetTheError(ByVal errorId As Integer) As Byte()
    End Interface
End Namespace

Namespace TALMEBEX.ClinicProxyService
    Public Interface IClinicProxyService
        Function SaveBenefitFamily(ByVal entity As TALMEBEX.Services.ClinicServices.BusinessObjects.BenefitFamilyDatasetEntity, ByVal useEbt As Boolean, ByVal flag As Boolean, ByVal useFarmersMarket As Boolean) As TALMEBEX.Services.ClinicServices.BusinessObjects.BenefitFamilyDatasetEntity
    End Interface
End Namespace
