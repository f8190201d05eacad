' Stand-in for the contracts of the shell's output, signature pad, income guideline and HIE services and their entities.
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities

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
