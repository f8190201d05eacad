' Stand-in for the shell's output, output image, signature pad prompt, income guideline and HIE services and for the signature pad device, read from the data folder.
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Xml.Linq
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

    ''' <summary>
    ''' Records each print request in printed.xml of the data folder: a Request element with the
    ''' template id and a Value element per key.
    ''' </summary>
    Public Class UIOutputService
        Implements IUIOutputService
        Private ReadOnly _data As DataFolder

        Public Sub New(ByVal data As DataFolder)
            _data = data
        End Sub

        Public Sub PrintUIOutput(ByVal outputType As Byte, ByVal values As Dictionary(Of Object, Object)) Implements IUIOutputService.PrintUIOutput
            Dim root As XElement = If(_data.Root("printed.xml"), New XElement("Printed"))
            root.Add(New XElement("Request", New XAttribute("TemplateID", outputType),
                values.Select(Function(v) New XElement("Value", New XAttribute("Key", v.Key), New XAttribute("Value", v.Value)))))
            root.Save(Path.Combine(_data.Path, "printed.xml"))
        End Sub
    End Class

    ''' <summary>
    ''' The header and footer images of printouts, from outputimages.xml.
    ''' </summary>
    Public Class UIOutputImageService
        Implements IUIOutputImageService
        Private ReadOnly _data As DataFolder

        Public Sub New(ByVal data As DataFolder)
            _data = data
        End Sub

        Public Function GetUIOutputImages() As ClientList(Of cUIOutputImage) Implements IUIOutputImageService.GetUIOutputImages
            Return New ClientList(Of cUIOutputImage)(_data.Read(Of cUIOutputImage)("outputimages.xml", "OutputImage"))
        End Function
    End Class

    ''' <summary>
    ''' The signature pad's prompts, from prompts.xml; Nothing when there is none of that type and language.
    ''' </summary>
    Public Class SignaturePadPromptService
        Implements ISignaturePadPromptService
        Private ReadOnly _data As DataFolder

        Public Sub New(ByVal data As DataFolder)
            _data = data
        End Sub

        Public Function GetSignaturePadPrompt(ByVal signatureType As String, ByVal languageCd As String) As SignaturePadPrompt Implements ISignaturePadPromptService.GetSignaturePadPrompt
            Return _data.Read(Of SignaturePadPrompt)("prompts.xml", "Prompt").FirstOrDefault(Function(p) p.SignatureType = signatureType AndAlso p.LanguageCd = languageCd)
        End Function
    End Class

    ''' <summary>
    ''' The signature pad: it shows the prompt of the request's type and language with the request's
    ''' names in it, and the first signee signs. A request naming no one, or with no prompt to show,
    ''' gets an error message.
    ''' </summary>
    Public Class SignatureCaptureService
        Implements ISignatureCaptureService
        Private ReadOnly _prompts As SignaturePadPromptService

        Public Sub New(ByVal data As DataFolder)
            _prompts = New SignaturePadPromptService(data)
        End Sub

        Public Function GetSignature(ByVal request As SignatureRequest) As SignatureResponse Implements ISignatureCaptureService.GetSignature
            Dim prompt As SignaturePadPrompt = _prompts.GetSignaturePadPrompt(request.SignatureType, request.LanguageCd)
            If prompt Is Nothing OrElse String.IsNullOrWhiteSpace(request.Variable) OrElse request.Signees Is Nothing OrElse request.Signees.Count = 0 Then
                Return New SignatureResponse With {.ErrorMessage = "The signature pad has nothing to sign."}
            End If
            ' The signature itself is a blank placeholder image.
            Using signature As New Bitmap(300, 80), stream As New MemoryStream()
                signature.Save(stream, ImageFormat.Png)
                Return New SignatureResponse With {.SignaturePadText = String.Format(prompt.DisplayText, request.Variable), .SPP_ID = prompt.ID,
                    .FMemId = request.Signees.Keys.First(), .ImageCapture = stream.ToArray()}
            End Using
        End Function
    End Class

    ''' <summary>
    ''' The income guidelines by household size and effective date, from incomeguidelines.xml.
    ''' </summary>
    Public Class IncomeGuidelineService
        Implements IIncomeGuidelineService
        Private ReadOnly _data As DataFolder

        Public Sub New(ByVal data As DataFolder)
            _data = data
        End Sub

        Public Function GetIncomeGuidelines() As ClientList(Of cIncomeGuidelineRO) Implements IIncomeGuidelineService.GetIncomeGuidelines
            Return New ClientList(Of cIncomeGuidelineRO)(_data.Read(Of cIncomeGuidelineRO)("incomeguidelines.xml", "IncomeGuideline"))
        End Function
    End Class

    ''' <summary>
    ''' The health information exchange server: for the input "id;name;yyyy-MM-dd" it answers the
    ''' Patient element of hie.xml with that name and birth date, as XML; blank when it knows no such patient.
    ''' </summary>
    Public Class HIEService
        Implements IHIEService
        Private ReadOnly _data As DataFolder

        Public Sub New(ByVal data As DataFolder)
            _data = data
        End Sub

        Public Function GetParticipantData(ByVal userInput As String) As String Implements IHIEService.GetParticipantData
            Dim fields As String() = userInput.Split(";"c)
            Dim root As XElement = _data.Root("hie.xml")
            If root Is Nothing Then Return String.Empty
            Dim patient As XElement = root.Elements("Patient").FirstOrDefault(Function(p) CStr(p.Attribute("Name")) = fields(1) AndAlso CStr(p.Attribute("BirthDt")) = fields(2))
            Return If(patient Is Nothing, String.Empty, patient.ToString(SaveOptions.DisableFormatting))
        End Function
    End Class

End Namespace
