' Stand-in for the smart-client shell: its window, its start-up code and the services it hands the modules.
Imports System.IO
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.CompositeUI.Services
Imports Microsoft.Practices.CompositeUI.WinForms
Imports SCSFContrib.CompositeUI.WinForms.Workspaces
Imports ShellServices
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.CacheConfigController.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.ForwardFacingIDController.Interface.Services
Imports TALMEBEX.LoginController.Interface.Services
Imports TALMEBEX.SecurityController.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.UIOutputTemplateController.Interface.Services
Imports TALMEBEX.SystemAdminProxyService
Imports TALMEBEX.ClinicProxyService
Imports TALMEBEX.UIOutPutController.Interface.Services
Imports TALMEBEX.UIOutputImageController.Interface.Services
Imports TALMEBEX.SignaturePadPromptController.Interface.Services
Imports TALMEBEX.SignatureCaptureController.Interface.Services
Imports TALMEBEX.IncomeGuidelineController.Interface.Services
Imports TALMEBEX.HIEController.Interface.Services

Public Class Program
    <STAThread()>
    Public Shared Sub Main(ByVal args As String())
        Application.EnableVisualStyles()
        AddHandler Application.ThreadException, Sub(sender, e) MessageBox.Show(e.Exception.Message, "Clinic Services", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Dim data As String = If(args.Length > 0, args(0), Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"))
        Application.Run(ShellForm.Start(data))
    End Sub
End Class

''' <summary>
''' The shell's window: the outlook bar on the left, the screens on the right, menus, toolbar and status bar.
''' </summary>
Public Class ShellForm
    Inherits Form

    Public ReadOnly RootWorkItem As New WorkItem()
    Public ReadOnly Data As DataFolder
    Public ReadOnly Login As LoginService
    Public ReadOnly LeftWorkspace As New OutlookBarWorkspace() With {.Dock = DockStyle.Left, .Width = 220}
    Public ReadOnly MainWorkspace As New DeckWorkspace() With {.Dock = DockStyle.Fill}
    Public ReadOnly MainMenu As New MenuStrip()
    Public ReadOnly FileMenu As New ToolStripMenuItem("&File")
    Public ReadOnly MainToolbar As New ToolStrip()
    Public ReadOnly StatusLabel As New ToolStripStatusLabel("Ready")
    Public ReadOnly Messages As New ListBox() With {.Dock = DockStyle.Bottom, .Height = 60}

    <EventPublication("LoadCS", PublicationScope.Global)>
    Public Event LoadCS As EventHandler(Of System.EventArgs)
    <EventPublication("BeforeCardActivities", PublicationScope.Global)>
    Public Event BeforeCardActivities As EventHandler(Of EventArgs(Of Boolean))
    <EventPublication("ClinicChanged", PublicationScope.Global)>
    Public Event ClinicChanged As EventHandler(Of EventArgs(Of String))
    <EventPublication("Close", PublicationScope.Global)>
    Public Event CloseRequested As EventHandler(Of EventArgs(Of Boolean))

    Private _screensStayed As Boolean

    ''' <summary>
    ''' Creates the shell on a data folder: its work item, services, workspaces and sites, then loads
    ''' the modules of ShellCatalog.xml.
    ''' </summary>
    Public Shared Function Start(ByVal dataPath As String) As ShellForm
        Dim shell As New ShellForm(New DataFolder(dataPath))
        Dim catalog As New XmlCatalogModuleEnumerator(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ShellCatalog.xml"))
        Dim loader As IModuleLoaderService = shell.RootWorkItem.Services.Get(Of IModuleLoaderService)()
        loader.Load(shell.RootWorkItem, catalog.EnumerateModules())
        Return shell
    End Function

    Private Sub New(ByVal data As DataFolder)
        Me.Data = data
        Text = "Clinic Services"
        Size = New Size(1000, 700)
        Dim status As New StatusStrip()
        status.Items.Add(StatusLabel)
        FileMenu.DropDownItems.Add("Change &Clinic...", Nothing, Sub() ChooseClinic())
        MainMenu.Items.Add(FileMenu)
        Controls.Add(MainWorkspace)
        Controls.Add(Messages)
        Controls.Add(New Splitter())
        Controls.Add(LeftWorkspace)
        Controls.Add(MainToolbar)
        Controls.Add(MainMenu)
        Controls.Add(status)
        MainMenuStrip = MainMenu

        Login = New LoginService(data)
        Dim dataModule As New ClinicServicesDataModuleService(data, Login)
        Dim catalog As New XmlCatalogModuleEnumerator()
        With RootWorkItem.Services
            .Add(Of IModuleEnumerator)(catalog)
            .Add(Of TALMEBEX.Infrastructure.Library.Services.IModuleInfoStore)(catalog)
            .Add(Of IModuleLoaderService)(New ModuleLoaderService())
            .Add(Of ISystemParameterService)(New SystemParameterService(data))
            .Add(Of ILoginService)(Login)
            .Add(Of ISecurityService)(New SecurityService(data, Login))
            .Add(Of IForwardFacingIDService)(New ForwardFacingIDService(data))
            .Add(Of ICacheConfigService)(New CacheConfigService(dataModule))
            .Add(Of IClinicServicesDataModuleService)(dataModule)
            .Add(Of IErrorMessageService)(New ErrorMessageService(data))
            .Add(Of IUIOutputTemplateService)(New UIOutputTemplateService(data))
            .Add(Of ISystemAdminProxyService)(New SystemAdminProxyService(data))
            .Add(Of IClinicProxyService)(New ClinicProxyService(data))
            .Add(Of IUIOutputService)(New UIOutputService(data))
            .Add(Of IUIOutputImageService)(New UIOutputImageService(data))
            .Add(Of ISignaturePadPromptService)(New SignaturePadPromptService(data))
            .Add(Of ISignatureCaptureService)(New SignatureCaptureService(data))
            .Add(Of IIncomeGuidelineService)(New IncomeGuidelineService(data))
            .Add(Of IHIEService)(New HIEService(data))
        End With
        LeftWorkspace.WorkItem = RootWorkItem
        RootWorkItem.Workspaces.Add(LeftWorkspace, "LeftWorkspace")
        RootWorkItem.Workspaces.Add(MainWorkspace, "MainWorkspace")
        RootWorkItem.UIExtensionSites.RegisterSite("MainToolbar", MainToolbar)
        RootWorkItem.UIExtensionSites.RegisterSite("FileMenu", FileMenu.DropDownItems)
        RootWorkItem.Items.Add(dataModule, "ClinicServicesDataModule")
        RootWorkItem.Items.Add(Me, "Shell")
        RootWorkItem.Items.Add(New UnappliedDeltasScreen(), "UnappliedDeltas")
    End Sub

    <EventSubscription("StatusUpdate", Thread:=ThreadOption.UserInterface)>
    Public Sub OnStatusUpdate(ByVal sender As Object, ByVal e As EventArgs(Of String))
        StatusLabel.Text = e.Data
    End Sub

    ''' <summary>
    ''' Asks the open screens to close, as before a switch (each may ask to save); False when one stays open.
    ''' </summary>
    Private Function CloseScreens() As Boolean
        Dim e As New EventArgs(Of Boolean)(True)
        RaiseEvent CloseRequested(Me, e)
        Return e.Data
    End Function

    <EventSubscription("PreRequestCS", Thread:=ThreadOption.UserInterface)>
    Public Sub OnPreRequestCS(ByVal sender As Object, ByVal e As System.EventArgs)
        _screensStayed = Not CloseScreens()
    End Sub

    ''' <summary>
    ''' The outlook bar's Clinic Services group asks for the pane; the shell opens it unless an open screen stayed.
    ''' </summary>
    <EventSubscription("RequestCS", Thread:=ThreadOption.UserInterface)>
    Public Sub OnRequestCS(ByVal sender As Object, ByVal e As System.EventArgs)
        If Not _screensStayed Then RaiseEvent LoadCS(Me, System.EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Shows the business area's message, the parameter BusinessAreaMessage.(area), in the status bar.
    ''' </summary>
    <EventSubscription("ShowBusinessAreaMessage", Thread:=ThreadOption.UserInterface)>
    Public Sub OnShowBusinessAreaMessage(ByVal sender As Object, ByVal e As EventArgs(Of String))
        Dim message = RootWorkItem.Services.Get(Of ISystemParameterService)().GetSystemParameter("BusinessAreaMessage." & e.Data)
        If message IsNot Nothing Then StatusLabel.Text = message.CharacterValue
    End Sub

#Region " Menus built from the module's topics "

    ''' <summary>
    ''' The main menu of that name, added (at the index, when given) if it is not there yet.
    ''' </summary>
    Private Function TopMenu(ByVal name As String, ByVal text As String, Optional ByVal index As Integer = -1) As ToolStripMenuItem
        Dim menu As ToolStripMenuItem = MainMenu.Items.OfType(Of ToolStripMenuItem)().FirstOrDefault(Function(m) m.Name = name)
        If menu Is Nothing Then
            menu = New ToolStripMenuItem(text) With {.Name = name}
            MainMenu.Items.Insert(If(index < 0 OrElse index > MainMenu.Items.Count, MainMenu.Items.Count, index), menu)
        End If
        Return menu
    End Function

    <EventSubscription("MainMenuEdit", Thread:=ThreadOption.UserInterface)>
    Public Sub OnMainMenuEdit(ByVal sender As Object, ByVal e As EventArgs(Of String))
        TopMenu("Edit", "&" & e.Data)
    End Sub

    <EventSubscription("MainMenuView", Thread:=ThreadOption.UserInterface)>
    Public Sub OnMainMenuView(ByVal sender As Object, ByVal e As EventArgs(Of String))
        TopMenu("View", "&" & e.Data)
    End Sub

    ''' <summary>
    ''' The Printout menu, under the name and at the index the module gives.
    ''' </summary>
    <EventSubscription("MainMenuPrintout", Thread:=ThreadOption.UserInterface)>
    Public Sub OnMainMenuPrintout(ByVal sender As Object, ByVal e As EventArgs(Of String, Integer))
        TopMenu(e.First, "&Printout", e.Second)
    End Sub

    <EventSubscription("FileMenuUpdate", Thread:=ThreadOption.UserInterface)>
    Public Sub OnFileMenuUpdate(ByVal sender As Object, ByVal e As EventArgs(Of ToolStripMenuItem))
        FileMenu.DropDownItems.Add(e.Data)
    End Sub

    <EventSubscription("ViewMenuUpdate", Thread:=ThreadOption.UserInterface)>
    Public Sub OnViewMenuUpdate(ByVal sender As Object, ByVal e As EventArgs(Of ToolStripMenuItem))
        TopMenu("View", "&View").DropDownItems.Add(e.Data)
    End Sub

    <EventSubscription("PrintMenuUpdate", Thread:=ThreadOption.UserInterface)>
    Public Sub OnPrintMenuUpdate(ByVal sender As Object, ByVal e As EventArgs(Of ToolStripMenuItem))
        TopMenu("Pout", "&Printout").DropDownItems.Add(e.Data)
    End Sub

    ''' <summary>
    ''' Takes the File menu items tagged with the given text away, shortcuts and all.
    ''' </summary>
    <EventSubscription("FileMenuDelete", Thread:=ThreadOption.UserInterface)>
    Public Sub OnFileMenuDelete(ByVal sender As Object, ByVal e As EventArgs(Of String))
        For Each item As ToolStripMenuItem In FileMenu.DropDownItems.OfType(Of ToolStripMenuItem)().Where(Function(i) e.Data.Equals(i.Tag)).ToList()
            FileMenu.DropDownItems.Remove(item)
            ' Under Mono a removed item still answers its shortcut (even when disposed); without one it cannot.
            item.ShortcutKeys = Keys.None
        Next
    End Sub

    <EventSubscription("PrintoutMenuClear", Thread:=ThreadOption.UserInterface)>
    Public Sub OnPrintoutMenuClear()
        MainMenu.Items.OfType(Of ToolStripMenuItem)().FirstOrDefault(Function(m) m.Name = "Pout")?.DropDownItems.Clear()
    End Sub

    <EventSubscription("EditMenuDelete", Thread:=ThreadOption.UserInterface)>
    Public Sub OnEditMenuDelete()
        MainMenu.Items.RemoveByKey("Edit")
    End Sub

    <EventSubscription("ViewMenuDelete", Thread:=ThreadOption.UserInterface)>
    Public Sub OnViewMenuDelete()
        MainMenu.Items.RemoveByKey("View")
    End Sub

    <EventSubscription("PrintoutMenuDelete", Thread:=ThreadOption.UserInterface)>
    Public Sub OnPrintoutMenuDelete()
        MainMenu.Items.RemoveByKey("Pout")
    End Sub

    <EventSubscription("CActMenuDelete", Thread:=ThreadOption.UserInterface)>
    Public Sub OnCardActivitiesMenuDelete()
        MainMenu.Items.RemoveByKey("CardActivities")
    End Sub

    ''' <summary>
    ''' The Card Activities menu: each activity is enabled by its permission level (numeric text, 0 = none).
    ''' </summary>
    <EventSubscription("MainMenuCAct", Thread:=ThreadOption.UserInterface)>
    Public Sub OnMainMenuCardActivities(ByVal sender As Object, ByVal e As EventArgs(Of String, String, String, String, String))
        Dim menu As ToolStripMenuItem = TopMenu("CardActivities", "&Card Activities")
        menu.DropDownItems.Clear()
        Dim levels As String() = {e.First, e.Second, e.Third, e.Fourth, e.Fifth}
        Dim names As String() = {"Card Balance", "Unlock PIN", "Benefit Inquiry", "Print Family Food Benefits", "Change PIN"}
        For index As Integer = 0 To 4
            Dim item As New ToolStripMenuItem(names(index)) With {.Enabled = levels(index) <> "0"}
            AddHandler item.Click, Sub(s, a) StartCardActivity(CType(s, ToolStripMenuItem).Text)
            menu.DropDownItems.Add(item)
        Next
    End Sub

    ''' <summary>
    ''' Asks the open screen first (it may save or reload the family), then starts the activity.
    ''' </summary>
    Public Sub StartCardActivity(ByVal activity As String)
        Dim e As New EventArgs(Of Boolean)(True)
        RaiseEvent BeforeCardActivities(Me, e)
        If e.Data Then StatusLabel.Text = activity
    End Sub

    ' The screens of these requests belong to other modules; the shell shows what was asked.
    <EventSubscription("ShowSignatureHistory", Thread:=ThreadOption.UserInterface)>
    Public Sub OnShowSignatureHistory()
        StatusLabel.Text = "Signature History"
    End Sub

    <EventSubscription("ShowDocumentScan", Thread:=ThreadOption.UserInterface)>
    Public Sub OnShowDocumentScan()
        StatusLabel.Text = "Document Scan"
    End Sub

    <EventSubscription("ShowChangeMICRPrinter", Thread:=ThreadOption.UserInterface)>
    Public Sub OnShowChangeMICRPrinter()
        StatusLabel.Text = "Change MICR Printer"
    End Sub

    <EventSubscription("ShowMessages", Thread:=ThreadOption.UserInterface)>
    Public Sub OnShowMessages(ByVal sender As Object, ByVal e As EventArgs(Of TALMEBEX.Infrastructure.Interface.BusinessEntities.ClientList(Of TALMEBEX.ErrorMessageController.Interface.BusinessEntities.cErrorMessage)))
        Messages.Items.Clear()
        Messages.Items.AddRange(e.Data.Select(Function(m) m.PublicErrorDc).ToArray())
    End Sub

#End Region

    ''' <summary>
    ''' Moves the user to another clinic of clinics.xml, once the open screens have closed, and tells the modules.
    ''' </summary>
    Public Sub ChangeClinic(ByVal clinic As Clinic)
        If Not CloseScreens() Then Return
        Login.ChangeClinic(clinic)
        Text = "Clinic Services - " & clinic.Name
        RaiseEvent ClinicChanged(Me, New EventArgs(Of String)("CS"))
    End Sub

    Private Sub ChooseClinic()
        Dim clinics As List(Of Clinic) = Data.Read(Of Clinic)("clinics.xml", "Clinic")
        Using dialog As New Form() With {.Text = "Change Clinic", .Size = New Size(300, 120), .StartPosition = FormStartPosition.CenterParent}
            Dim list As New ComboBox() With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "Name", .DataSource = clinics}
            Dim ok As New Button() With {.Text = "OK", .Dock = DockStyle.Bottom, .DialogResult = DialogResult.OK}
            dialog.Controls.AddRange(New Control() {list, ok})
            dialog.AcceptButton = ok
            If dialog.ShowDialog(Me) = DialogResult.OK AndAlso list.SelectedItem IsNot Nothing Then ChangeClinic(CType(list.SelectedItem, Clinic))
        End Using
    End Sub
End Class
