' Stand-in for the shell's services of parameters, login, local cache and forward-facing family IDs, read from the data folder.
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.CacheConfigController.Interface.Services
Imports TALMEBEX.ForwardFacingIDController.Interface.Services
Imports TALMEBEX.LoginController.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities
Imports TALMEBEX.SystemParameterController.Interface.Services

Namespace ShellServices

    ''' <summary>
    ''' System parameters from parameters.xml, read on every call; Nothing for a missing one.
    ''' </summary>
    Public Class SystemParameterService
        Implements ISystemParameterService
        Private ReadOnly _data As DataFolder

        Public Sub New(ByVal data As DataFolder)
            _data = data
        End Sub

        Public Function GetSystemParameter(ByVal parameterName As String) As cSystemParameter Implements ISystemParameterService.GetSystemParameter
            Return _data.Read(Of cSystemParameter)("parameters.xml", "Parameter").FirstOrDefault(Function(p) p.Name = parameterName)
        End Function
    End Class

    ''' <summary>
    ''' The logged-in user from login.xml; the shell's Change Clinic moves the user to another clinic.
    ''' </summary>
    Public Class LoginService
        Implements ILoginService
        Private ReadOnly _settings As cUserApplicationSettings
        Private ReadOnly _stfpId As Guid

        Public Sub New(ByVal data As DataFolder)
            Dim login = data.Root("login.xml")
            _settings = CType(DataFolder.Fill(New cUserApplicationSettings(), login), cUserApplicationSettings)
            _stfpId = CType(DataFolder.Convert(CStr(login.Attribute("StfpID")), GetType(Guid)), Guid)
        End Sub

        Public Function GetStfpID() As Guid Implements ILoginService.GetStfpID
            Return _stfpId
        End Function

        Public Function GetUserApplicationSetting() As cUserApplicationSettings Implements ILoginService.GetUserApplicationSetting
            Return _settings
        End Function

        Public Sub ChangeClinic(ByVal clinic As Clinic)
            _settings.LAID = clinic.LocalAgencyId
            _settings.ClinicID = clinic.ID
        End Sub
    End Class

    ''' <summary>
    ''' Refreshes the local copy of the families from families.xml.
    ''' </summary>
    Public Class CacheConfigService
        Implements ICacheConfigService
        Private ReadOnly _dataModule As ClinicServicesDataModuleService

        Public Sub New(ByVal dataModule As ClinicServicesDataModuleService)
            _dataModule = dataModule
        End Sub

        Public Property LastRefresh As DateTime?

        Public Sub GetCSCache() Implements ICacheConfigService.GetCSCache
            _dataModule.LoadFamilies()
            LastRefresh = DateTime.Now
        End Sub
    End Class

    ''' <summary>
    ''' Hands out the family IDs from NextFFFamilyID to LastFFFamilyID of families.xml, each once.
    ''' </summary>
    Public Class ForwardFacingIDService
        Implements IForwardFacingIDService
        Private _next As Integer
        Private ReadOnly _last As Integer

        Public Sub New(ByVal data As DataFolder)
            Dim families = data.Root("families.xml")
            _next = CInt(If(CStr(families?.Attribute("NextFFFamilyID")), "0"))
            _last = CInt(If(CStr(families?.Attribute("LastFFFamilyID")), "0"))
        End Sub

        Public Function GetFamilyForwardFacingID() As Integer Implements IForwardFacingIDService.GetFamilyForwardFacingID
            If _next <= 0 OrElse _next > _last Then Return 0
            _next += 1
            Return _next - 1
        End Function
    End Class

End Namespace
