' Stand-in for the shell's service contracts and their business entities: security, parameters, messages, login, family IDs and the local cache.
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
