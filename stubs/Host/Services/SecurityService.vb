' Stand-in for the shell's security service: the user's areas and unit permissions, read from security.xml and clinics.xml.
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.SecurityController.Interface.BusinessEntities
Imports TALMEBEX.SecurityController.Interface.Services

Namespace ShellServices

    ''' <summary>
    ''' One permission of the user on a unit: for one clinic and agency (blank: every one), from a date on.
    ''' </summary>
    Public Class UnitPermission
        Implements IUnitAccess
        Public Property Area As String = "CS"
        Public Property Unit As String
        Public Property LocalAgencyId As Guid?
        Public Property ClinicId As Guid?
        Public Property EffectiveDt As Date?
        Public Property CanView As Boolean Implements IUnitAccess.CanView
        Public Property CanEdit As Boolean Implements IUnitAccess.CanEdit
        Public Property CanExecute As Boolean Implements IUnitAccess.CanExecute
        Public Property UpdateLevel As Level Implements IUnitAccess.UpdateLevel
        Public Property ViewLevel As Level
        Public Property ExecuteLevel As Level

        Public ReadOnly Property CanAccess As Boolean Implements IUnitAccess.CanAccess
            Get
                Return CanView OrElse CanEdit OrElse CanExecute
            End Get
        End Property

        Public Function Applies(ByVal localAgencyId As Guid?, ByVal clinicId As Guid?, ByVal dataDate As Date) As Boolean
            Return (Not Me.LocalAgencyId.HasValue OrElse Me.LocalAgencyId.Equals(localAgencyId)) AndAlso
                (Not Me.ClinicId.HasValue OrElse Me.ClinicId.Equals(clinicId)) AndAlso
                (Not EffectiveDt.HasValue OrElse EffectiveDt.Value <= dataDate)
        End Function
    End Class

    ''' <summary>
    ''' A system area the user may enter, at one clinic or (blank) at every one.
    ''' </summary>
    Public Class AreaAccess
        Public Property Code As String
        Public Property ClinicId As Guid?
    End Class

    ''' <summary>
    ''' A clinic with its agency and their forward-facing numbers.
    ''' </summary>
    Public Class Clinic
        Public Property ID As Guid
        Public Property Name As String
        Public Property FFClinicId As Integer
        Public Property LocalAgencyId As Guid
        Public Property FFLocalAgencyId As Short
    End Class

    Public Class SecurityService
        Implements ISecurityService

        Private ReadOnly _data As DataFolder
        Private ReadOnly _login As LoginService
        Private _permissions As List(Of UnitPermission)
        Private _areas As List(Of AreaAccess)

        Public Sub New(ByVal data As DataFolder, ByVal login As LoginService)
            _data = data
            _login = login
            ResetSecurity()
        End Sub

        ''' <summary>
        ''' Reads the user's permissions again.
        ''' </summary>
        Public Sub ResetSecurity() Implements ISecurityService.ResetSecurity
            _permissions = _data.Read(Of UnitPermission)("security.xml", "Unit")
            _areas = _data.Read(Of AreaAccess)("security.xml", "Area")
        End Sub

        Private Function Find(ByVal areaCode As String, ByVal unitName As String, ByVal localAgencyId As Guid?, ByVal clinicId As Guid?, ByVal dataDate As Date) As UnitPermission
            Return _permissions.FirstOrDefault(Function(p) (areaCode Is Nothing OrElse p.Area = areaCode) AndAlso p.Unit = unitName AndAlso p.Applies(localAgencyId, clinicId, dataDate))
        End Function

        ''' <summary>
        ''' The permission at the user's own agency and clinic.
        ''' </summary>
        Private Function Mine(ByVal areaCode As String, ByVal unitName As String) As UnitPermission
            Dim settings = _login.GetUserApplicationSetting()
            Return Find(areaCode, unitName, settings.LAID, settings.ClinicID, Date.Today)
        End Function

        Public Function CanIAccessSystemAreas(ByVal areaCode As String) As Boolean Implements ISecurityService.CanIAccessSystemAreas
            Dim clinicId As Guid = _login.GetUserApplicationSetting().ClinicID
            Return _areas.Any(Function(a) a.Code = areaCode AndAlso (Not a.ClinicId.HasValue OrElse a.ClinicId.Value = clinicId))
        End Function

        Public Function GetUnitPermission(ByVal areaCode As String, ByVal unitName As String) As IUnitAccess Implements ISecurityService.GetUnitPermission
            Return Mine(areaCode, unitName)
        End Function

        Public Function GetUnitPermission(ByVal areaCode As String, ByVal unitName As String, ByVal localAgencyId As Guid?, ByVal clinicId As Guid?) As IUnitAccess Implements ISecurityService.GetUnitPermission
            Return If(Find(areaCode, unitName, localAgencyId, clinicId, Date.Today), New UnitPermission())
        End Function

        ''' <summary>
        ''' By the forward-facing numbers of the agency and clinic, as clinics.xml maps them.
        ''' </summary>
        Public Function GetUnitPermission(ByVal areaCode As String, ByVal unitName As String, ByVal ffLocalAgencyId As Short?, ByVal ffClinicId As Integer?) As IUnitAccess Implements ISecurityService.GetUnitPermission
            Dim clinic As Clinic = _data.Read(Of Clinic)("clinics.xml", "Clinic").FirstOrDefault(Function(c) c.FFLocalAgencyId = ffLocalAgencyId.GetValueOrDefault() AndAlso c.FFClinicId = ffClinicId.GetValueOrDefault())
            If clinic Is Nothing Then Return New UnitPermission()
            Return GetUnitPermission(areaCode, unitName, clinic.LocalAgencyId, clinic.ID)
        End Function

        Public Function GetUnitPermission(ByVal unitName As String, ByVal dataDate As DateTime, ByVal localAgencyId As Guid?, ByVal clinicId As Guid?) As IUnitAccess Implements ISecurityService.GetUnitPermission
            Return If(Find(Nothing, unitName, localAgencyId, clinicId, dataDate), New UnitPermission())
        End Function

        Public Function GetUnitPermissions(ByVal areaCode As String, ByVal localAgencyId As Guid, ByVal clinicId As Guid) As Dictionary(Of String, IUnitAccess) Implements ISecurityService.GetUnitPermissions
            Dim result As New Dictionary(Of String, IUnitAccess)
            For Each p As UnitPermission In _permissions.Where(Function(x) x.Area = areaCode AndAlso x.Applies(localAgencyId, clinicId, Date.Today))
                If Not result.ContainsKey(p.Unit) Then result.Add(p.Unit, p)
            Next
            Return result
        End Function

        Public Function GetMyPermission(ByVal areaCode As String, ByVal unitName As String) As Permission Implements ISecurityService.GetMyPermission
            Dim p As UnitPermission = Mine(areaCode, unitName)
            If p Is Nothing Then Return Nothing
            Return New Permission With {.CanEnable = p.CanAccess, .CanUpdate = p.CanEdit, .CanExecute = p.CanExecute}
        End Function

        Public Function GetUpdatePermissionLevel(ByVal unitName As String) As Level Implements ISecurityService.GetUpdatePermissionLevel
            Return GetUpdatePermissionLevel(Nothing, unitName)
        End Function

        Public Function GetUpdatePermissionLevel(ByVal areaCode As String, ByVal unitName As String) As Level Implements ISecurityService.GetUpdatePermissionLevel
            Dim p As UnitPermission = Mine(areaCode, unitName)
            Return If(p Is Nothing, Level.None, p.UpdateLevel)
        End Function

        Public Function GetViewPermissionLevel(ByVal areaCode As String, ByVal unitName As String) As Level Implements ISecurityService.GetViewPermissionLevel
            Dim p As UnitPermission = Mine(areaCode, unitName)
            Return If(p Is Nothing, Level.None, p.ViewLevel)
        End Function

        Public Function GetExecutePermissionLevel(ByVal areaCode As String, ByVal unitName As String) As Level Implements ISecurityService.GetExecutePermissionLevel
            Dim p As UnitPermission = Mine(areaCode, unitName)
            Return If(p Is Nothing, Level.None, p.ExecuteLevel)
        End Function
    End Class

End Namespace
