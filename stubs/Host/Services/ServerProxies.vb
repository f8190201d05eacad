' Stand-in for the shell's server proxies (placeholder until the unapplied-delta work lands).
Imports TALMEBEX.ClinicProxyService
Imports TALMEBEX.Services.ClinicServices.BusinessObjects
Imports TALMEBEX.SystemAdminProxyService

Namespace ShellServices
    Public Class SystemAdminProxyService
        Implements ISystemAdminProxyService
        Public Sub New(ByVal data As DataFolder)
        End Sub
        Public Function GetTheError(ByVal errorId As Integer) As Byte() Implements ISystemAdminProxyService.GetTheError
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class ClinicProxyService
        Implements IClinicProxyService
        Public Sub New(ByVal data As DataFolder)
        End Sub
        Public Function SaveBenefitFamily(ByVal entity As BenefitFamilyDatasetEntity, ByVal useEbt As Boolean, ByVal flag As Boolean, ByVal useFarmersMarket As Boolean) As BenefitFamilyDatasetEntity Implements IClinicProxyService.SaveBenefitFamily
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
