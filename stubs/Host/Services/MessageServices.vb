' Stand-in for the shell's error message and output template services, read from messages.xml and templates.xml.
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.UIOutputTemplateController.Interface.BusinessEntities
Imports TALMEBEX.UIOutputTemplateController.Interface.Services

Namespace ShellServices

    ''' <summary>
    ''' The message of an error number, a new copy on every call; Nothing for an unknown number.
    ''' </summary>
    Public Class ErrorMessageService
        Implements IErrorMessageService
        Private ReadOnly _data As DataFolder

        Public Sub New(ByVal data As DataFolder)
            _data = data
        End Sub

        Public Function GetErrorMessage(ByVal errorNumber As Integer) As cErrorMessage Implements IErrorMessageService.GetErrorMessage
            Return _data.Read(Of cErrorMessage)("messages.xml", "ErrorMessage").FirstOrDefault(Function(m) m.PublicErrorCd = errorNumber)
        End Function
    End Class

    ''' <summary>
    ''' The output templates the Printout menu offers.
    ''' </summary>
    Public Class UIOutputTemplateService
        Implements IUIOutputTemplateService
        Private ReadOnly _data As DataFolder

        Public Sub New(ByVal data As DataFolder)
            _data = data
        End Sub

        Public ReadOnly Property GetUIOutputTemplates As ClientList(Of cUIOutputTemplateReadOnly) Implements IUIOutputTemplateService.GetUIOutputTemplates
            Get
                Return New ClientList(Of cUIOutputTemplateReadOnly)(_data.Read(Of cUIOutputTemplateReadOnly)("templates.xml", "Template"))
            End Get
        End Property
    End Class

End Namespace
