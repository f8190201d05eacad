' Supplies the view with its security answer and business-area message, both keyed by the literal
' "CS". Access is looked up from the work item's ISecurityService on every call.
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.SecurityController.Interface.Services

Public Class CSViewPresenter
    Inherits Presenter(Of ICSView)

    Public Sub New()

    End Sub

    Public Overrides Sub OnViewReady()
        MyBase.OnViewReady()


    End Sub

    Public Sub OnCloseView()
        CloseView()
    End Sub

    Public Function GetAccess() As Boolean
        Dim security As ISecurityService = WorkItem.Services.Get(Of ISecurityService)()
        Return security.CanIAccessSystemAreas("CS")
    End Function
    Public Sub ShowBizAreaMessage()
        ShowBusinessAreaMessage("CS")
    End Sub

End Class
