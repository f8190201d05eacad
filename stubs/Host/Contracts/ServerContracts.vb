' Stand-in for the contracts of the shell's server proxies: the clinic server's family entity, stored errors and family saves.
Imports System.Runtime.Serialization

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
