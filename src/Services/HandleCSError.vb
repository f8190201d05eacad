' Turns gzip-compressed BenefitFamilyDatasetEntity bytes into indented XML text for display, and
' sends edited XML back to be saved. GetError fetches the bytes for an error id from the system
' admin proxy, while GetDataInDelta takes bytes from its caller. Both share
' DeserializeByteToEntity, and each replaces an empty result with its own explanatory text.
' UploadDataInDelta runs the path in reverse: it reads the XML back with DataContractSerializer,
' reads two system parameters to choose the save flags, and returns the service messages from the
' clinic proxy's save.
Imports Microsoft.Practices.CompositeUI
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.Services
Imports TALMEBEX.SystemAdminProxyService
Imports TALMEBEX.Services.ClinicServices.BusinessObjects
Imports System.Runtime.Serialization
Imports System.IO
Imports System.Text
Imports Microsoft.ServiceModel.Samples
Imports System.Xml.Linq
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.ClinicProxyService
Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.WICExtensions

Namespace Services
Public Class HandleCSError
    Implements IHandleErrorAndDeltaInterface

    Private _systemAdminService As ISystemAdminProxyService
    Private _translator As IEntityTranslatorService
    Private _rootWorkItem As WorkItem


    <Microsoft.Practices.ObjectBuilder.InjectionConstructor()> _
    Public Sub New(<ServiceDependency()> ByVal rootWorkItem As WorkItem)

        _rootWorkItem = rootWorkItem
        ' The admin proxy is resolved once at construction, while the clinic and parameter
        ' services are resolved on each upload.
        _systemAdminService = _rootWorkItem.Services.Get(Of ISystemAdminProxyService)(True)

    End Sub

    ''' <summary>
    ''' Returns String.Empty for Nothing input, and also whenever decompression, serialization or
    ''' parsing throws, because the exception is caught and discarded. Callers test for blank text
    ''' to choose their fallback message.
    ''' </summary>
    Private Function DeserializeByteToEntity(entityByte As Byte()) As String
        Dim entityData As String = String.Empty

        If Not entityByte Is Nothing Then
            Try
                Using compression As New GZipCompression(Of BenefitFamilyDatasetEntity)
                    Dim result As BenefitFamilyDatasetEntity = compression.Decompress(entityByte)
                    Dim serializer As New DataContractSerializer(GetType(BenefitFamilyDatasetEntity))
                    Dim stream As New System.IO.MemoryStream()
                    serializer.WriteObject(stream, result)

                    stream.Position = 0
                    Dim xml As String = Encoding.UTF8.GetString(stream.ToArray())

                    stream.Close()
                    ' Parsing the XML and printing it again through XDocument indents it, so the
                    ' returned text is readable rather than one long line.
                    entityData = XDocument.Parse(xml).ToString()
                End Using
            Catch ex As Exception

            End Try
        End If

        Return entityData

    End Function

    Public Function GetError(ByVal errorId As Integer) As String Implements IHandleErrorAndDeltaInterface.GetError
        Dim compressedBytes As Byte() = _systemAdminService.GetTheError(errorId)

        Dim data As String = DeserializeByteToEntity(compressedBytes)
        ' Blank output covers both a missing error, where Nothing bytes come back, and a decode
        ' that failed.
        If (String.IsNullOrWhiteSpace(data)) Then
            Dim message As New StringBuilder()
            message.AppendFormat("The event with Group ID {0} is not found for one or more of the following reasons", errorId.ToString())
            ' The reasons are joined with semicolons, so the result is one line: the heading
            ' naming the id, followed by six reasons.
            message.Append(";")
            message.Append("Event did not happen on the server")
            message.Append(";")
            message.Append("Event did not happen in Clinic Services")
            message.Append(";")
            message.Append("Event did not happen during a save")
            message.Append(";")
            message.Append("Event did not happen in a method that saves the delta")
            message.Append(";")
            message.Append("Delta that was saved when event occurred is not compatible with current DB schema definition")
            message.Append(";")
            message.Append("Event group id is wrong")

            data = message.ToString()
        End If

        Return data


    End Function

    Public Function GetDataInDelta(entityByte() As Byte) As String Implements IHandleErrorAndDeltaInterface.GetDataInDelta
        Dim data As String = DeserializeByteToEntity(entityByte)
        If (String.IsNullOrWhiteSpace(data)) Then
            data = "Unable to deserialize the data in delta and display"
        End If

        Return data

    End Function

    Public Function UploadDataInDelta(data As String) As String() Implements IHandleErrorAndDeltaInterface.UploadDataInDelta

        Dim stream As New MemoryStream(Encoding.UTF8.GetBytes(data))
        ' The text must be DataContractSerializer XML for BenefitFamilyDatasetEntity, such as the
        ' output of GetDataInDelta. Malformed text throws here, and the exception is not caught in
        ' this method.
        Dim entity As BenefitFamilyDatasetEntity = CType(New DataContractSerializer(GetType(BenefitFamilyDatasetEntity)).ReadObject(stream), BenefitFamilyDatasetEntity)
        Dim clinicProxyService As IClinicProxyService = _rootWorkItem.Services.Get(Of IClinicProxyService)(True)
        Dim systemParameterService As ISystemParameterService = _rootWorkItem.Services.Get(Of ISystemParameterService)(True)
        Dim systemParameter As cSystemParameter = systemParameterService.GetSystemParameter("System.FoodBenefitDeliveryMethod")
        Dim useEbt As Boolean = False
        ' useEbt becomes True only when the parameter's character value matches "EBT" through
        ' IsEqual, and a blank value leaves it False.
        If Not String.IsNullOrWhiteSpace(systemParameter.CharacterValue) Then
            If systemParameter.CharacterValue.IsEqual("EBT") Then
                useEbt = True
            End If
        End If

        Dim useFarmersMarket As Boolean = False
        systemParameter = systemParameterService.GetSystemParameter("ClinicServices.UseFarmersMarket")
        If Not String.IsNullOrWhiteSpace(systemParameter.CharacterValue) Then
            ' In the same way, farmers-market use is on only for a value that matches "YES".
            useFarmersMarket = systemParameter.CharacterValue.IsEqual("YES")
        End If

        ' Disconnected is cleared before the save, and the third save flag is always passed as
        ' False.
        entity.Disconnected = False
        entity = clinicProxyService.SaveBenefitFamily(entity, useEbt, False, useFarmersMarket)

        ' Only the returned entity's service messages reach the caller, and the saved entity
        ' itself is not returned.
        Return entity.ServiceMessages


    End Function

End Class
End Namespace
