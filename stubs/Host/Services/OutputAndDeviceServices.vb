' Stand-in for the shell's output, signature pad, income guideline and HIE services (placeholder until the screen-services work lands).
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.HIEController.Interface.Services
Imports TALMEBEX.IncomeGuidelineController.Interface.BusinessEntities
Imports TALMEBEX.IncomeGuidelineController.Interface.Services
Imports TALMEBEX.SignatureCaptureController.Interface.BusinessEntities
Imports TALMEBEX.SignatureCaptureController.Interface.Services
Imports TALMEBEX.SignaturePadPromptController.Interface.Services
Imports TALMEBEX.UIOutPutController.Interface.Services
Imports TALMEBEX.UIOutputImageController.Interface.BusinessEntities
Imports TALMEBEX.UIOutputImageController.Interface.Services

Namespace ShellServices
    Public Class UIOutputService
        Implements IUIOutputService
        Public Sub New(ByVal data As DataFolder)
        End Sub
        Public Sub PrintUIOutput(ByVal outputType As Byte, ByVal values As Dictionary(Of Object, Object)) Implements IUIOutputService.PrintUIOutput
            Throw New NotImplementedException()
        End Sub
    End Class

    Public Class UIOutputImageService
        Implements IUIOutputImageService
        Public Sub New(ByVal data As DataFolder)
        End Sub
        Public Function GetUIOutputImages() As ClientList(Of cUIOutputImage) Implements IUIOutputImageService.GetUIOutputImages
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class SignaturePadPromptService
        Implements ISignaturePadPromptService
        Public Sub New(ByVal data As DataFolder)
        End Sub
        Public Function GetSignaturePadPrompt(ByVal signatureType As String, ByVal languageCd As String) As SignaturePadPrompt Implements ISignaturePadPromptService.GetSignaturePadPrompt
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class SignatureCaptureService
        Implements ISignatureCaptureService
        Public Sub New(ByVal data As DataFolder)
        End Sub
        Public Function GetSignature(ByVal request As SignatureRequest) As SignatureResponse Implements ISignatureCaptureService.GetSignature
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class IncomeGuidelineService
        Implements IIncomeGuidelineService
        Public Sub New(ByVal data As DataFolder)
        End Sub
        Public Function GetIncomeGuidelines() As ClientList(Of cIncomeGuidelineRO) Implements IIncomeGuidelineService.GetIncomeGuidelines
            Throw New NotImplementedException()
        End Function
    End Class

    Public Class HIEService
        Implements IHIEService
        Public Sub New(ByVal data As DataFolder)
        End Sub
        Public Function GetParticipantData(ByVal userInput As String) As String Implements IHIEService.GetParticipantData
            Throw New NotImplementedException()
        End Function
    End Class
End Namespace
