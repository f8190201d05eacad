' Stand-in for the shell's server proxies: the system-admin server's stored errors and the clinic server's family save.
Imports System.Runtime.Serialization
Imports Microsoft.ServiceModel.Samples
Imports TALMEBEX.ClinicProxyService
Imports TALMEBEX.Services.ClinicServices.BusinessObjects
Imports TALMEBEX.SystemAdminProxyService

Namespace ShellServices
    ''' <summary>
    ''' Errors of errors.xml: each Error element holds, under its GroupId, the entity's DataContract XML.
    ''' </summary>
    Public Class SystemAdminProxyService
        Implements ISystemAdminProxyService
        Private ReadOnly _data As DataFolder

        Public Sub New(ByVal data As DataFolder)
            _data = data
        End Sub

        Public Function GetTheError(ByVal errorId As Integer) As Byte() Implements ISystemAdminProxyService.GetTheError
            Dim stored = _data.Root("errors.xml")?.Elements("Error").FirstOrDefault(Function(e) CInt(e.Attribute("GroupId")) = errorId)
            If stored Is Nothing Then Return Nothing
            Dim entity = CType(New DataContractSerializer(GetType(BenefitFamilyDatasetEntity)).ReadObject(stored.Elements().First().CreateReader()), BenefitFamilyDatasetEntity)
            Using compression As New GZipCompression(Of BenefitFamilyDatasetEntity)
                Return compression.Compress(entity)
            End Using
        End Function
    End Class

    ''' <summary>
    ''' Records every family saved and answers with messages saying what was saved and how.
    ''' </summary>
    Public Class ClinicProxyService
        Implements IClinicProxyService
        Public ReadOnly Saved As New List(Of BenefitFamilyDatasetEntity)

        Public Sub New(ByVal data As DataFolder)
        End Sub

        Public Function SaveBenefitFamily(ByVal entity As BenefitFamilyDatasetEntity, ByVal useEbt As Boolean, ByVal flag As Boolean, ByVal useFarmersMarket As Boolean) As BenefitFamilyDatasetEntity Implements IClinicProxyService.SaveBenefitFamily
            entity.ServiceMessages = {String.Format("Saved family {0} ({1}), {2}.", entity.FFFamilyID, entity.BenefitFamilyId, If(entity.Disconnected, "disconnected", "connected")),
                                      "EBT: " & If(useEbt, "yes", "no"),
                                      "Farmers' market: " & If(useFarmersMarket, "yes", "no")}
            Saved.Add(entity)
            Return entity
        End Function
    End Class
End Namespace
