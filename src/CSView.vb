' Shows an outlook-bar smart part whose entry is enabled only when the security service grants
' access to the "CS" system area. The injected presenter is wired back to this view when it is
' set. On load the presenter is signalled before the base load runs. Access is asked of the
' presenter again each time smart part info or GetAccess is requested, and the answer is cached in
' _access, which the Access property also exposes.
Imports Microsoft.Practices.CompositeUI.SmartParts
Imports Microsoft.Practices.ObjectBuilder
Imports SCSFContrib.CompositeUI.WinForms.Workspaces
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.SecurityController.Interface.Services

<SmartPart()> _
Partial Public Class CSView
    Implements ICSView, ISmartPartInfoProvider

    Private _presenter As CSViewPresenter = Nothing
    ''' <summary>
    ''' The builder sets this to a newly created presenter, and the setter must run before OnLoad or
    ''' GetSmartPartInfo, because both dereference _presenter.
    ''' </summary>
    <CreateNew()> Public WriteOnly Property Presenter() As CSViewPresenter
        Set(ByVal value As CSViewPresenter)
            _presenter = value
            _presenter.View = Me
        End Set
    End Property

    Private _access As Boolean

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Property Access() As Boolean Implements ICSView.Access
        Get
            Return _access
        End Get
        Set(ByVal value As Boolean)
            _access = value
        End Set
    End Property

    Protected Overrides Sub OnLoad(ByVal e As System.EventArgs)
        ' The presenter is told the view is ready before the base Load event handlers run.
        _presenter.OnViewReady()
        MyBase.OnLoad(e)
    End Sub

    Public Function GetSmartPartInfo(ByVal smartPartInfoType As System.Type) As Microsoft.Practices.CompositeUI.SmartParts.ISmartPartInfo Implements Microsoft.Practices.CompositeUI.SmartParts.ISmartPartInfoProvider.GetSmartPartInfo
        'Return the smart part info. 
        _access = _presenter.GetAccess
        Dim info As New OutlookBarSmartPartInfo("Clinic Services", My.Resources.CustomerSelect, "RequestCS", "PreRequestCS")
        info.Enabled = _access 'sets enabled/disabled based on the findings from above.
        Return info
    End Function

    Public Function GetAccess() As Boolean
        ' This re-queries the security service on every call rather than trusting the cached
        ' value.
        _access = _presenter.GetAccess()
        Return _access
    End Function

    Public Sub ShowBusinessAreaMessage() Implements ICSView.ShowBusinessAreaMessage
        _presenter.ShowBizAreaMessage()
    End Sub

End Class
