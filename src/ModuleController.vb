' Coordinates one business area of a Composite UI Application Block shell. Run only docks CSView
' in LeftWorkspace. The global "LoadCS" event builds the navigation view and loads module catalogs
' on first use, then refreshes cached data and either reopens a stored family or shows the search
' screens. "ClinicChanged" toggles CSView by access and either resets the navigation view or tears
' it down. _navigationView being Nothing marks "not yet built", and both event handlers
' dereference _csView, so Run must have executed before they fire.
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.CompositeUI.Commands
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.WICExtensions



Public Class ModuleController
    Inherits WorkItemController


    ''' <summary>
    ''' Nothing until the first LoadCS, and set back to Nothing when a clinic change denies access,
    ''' so the next LoadCS builds a new view and runs LoadModules again.
    ''' </summary>
    Private _navigationView As NavigationView
    ''' <summary>
    ''' Assigned only in AddViews, and used by OnLoadCS and OnClinicChanged without a Nothing check.
    ''' </summary>
    Private _csView As CSView

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Only docks the view; module loading waits for the first LoadCS event.
    ''' </summary>
    Public Overrides Sub Run()
        AddViews()
    End Sub


    Private Sub AddViews()
        ' Add the view to the UI
        _csView = Me.ShowViewInWorkspace(Of CSView)("CSViewModule", "LeftWorkspace")


    End Sub


    ''' <summary>
    ''' Loads the base catalog first, then at most one extra catalog chosen by a system parameter.
    ''' Modules already loaded are skipped, so running this again after the navigation view is
    ''' rebuilt does not load an assembly twice.
    ''' </summary>
    Private Sub LoadModules()

        Dim moduleInfoStore As TALMEBEX.Infrastructure.Library.Services.IModuleInfoStore = WorkItem.Services.Get(Of TALMEBEX.Infrastructure.Library.Services.IModuleInfoStore)(True)
        ' Puts the process working directory at the application folder, so anything resolved
        ' against the current directory uses that folder for catalog names like "CSCatalog.xml".
        Environment.CurrentDirectory = System.Windows.Forms.Application.StartupPath
        moduleInfoStore.SetCatalogPath("CSCatalog.xml")

        Dim moduleEnumerator As Microsoft.Practices.CompositeUI.Services.IModuleEnumerator = WorkItem.Services.Get(Of Microsoft.Practices.CompositeUI.Services.IModuleEnumerator)(True)
        Dim modules As Microsoft.Practices.CompositeUI.Configuration.IModuleInfo() = moduleEnumerator.EnumerateModules()

        Dim moduleLoader As Microsoft.Practices.CompositeUI.Services.IModuleLoaderService = WorkItem.Services.Get(Of Microsoft.Practices.CompositeUI.Services.IModuleLoaderService)()

        For Each moduleInfo As Microsoft.Practices.CompositeUI.Configuration.IModuleInfo In modules
            ' Also covers assemblies listed in more than one catalog, or loaded by another
            ' controller.
            If Not CheckModuleLoaded(moduleInfo) Then
                moduleLoader.Load(WorkItem.RootWorkItem, moduleInfo)
            End If

        Next

        ' Load other module base on food benefit delivery method
        Dim systemParameterService As TALMEBEX.SystemParameterController.Interface.Services.ISystemParameterService = WorkItem.Services.Get(Of TALMEBEX.SystemParameterController.Interface.Services.ISystemParameterService)()
        ' The trimmed, upper-cased value picks the extra catalog: " ebt " becomes "EBT" and adds
        ' CSEBTCatalog.xml, and "FI" adds CSFICatalog.xml. A blank value or any other value loads
        ' nothing beyond the base catalog.
        Dim foodBenefitMethod As TALMEBEX.SystemParameterController.Interface.BusinessEntities.cSystemParameter = systemParameterService.GetSystemParameter("System.FoodBenefitDeliveryMethod")

        If Not String.IsNullOrWhiteSpace(foodBenefitMethod.CharacterValue) Then
            If foodBenefitMethod.CharacterValue.Trim().ToUpper() = "EBT" Then

                moduleInfoStore = WorkItem.Services.Get(Of TALMEBEX.Infrastructure.Library.Services.IModuleInfoStore)(True)
                moduleInfoStore.SetCatalogPath("CSEBTCatalog.xml")

                WorkItem.Services.Get(Of Microsoft.Practices.CompositeUI.Services.IModuleEnumerator)(True)
                modules = moduleEnumerator.EnumerateModules()

                WorkItem.Services.Get(Of Microsoft.Practices.CompositeUI.Services.IModuleLoaderService)()

                For Each m As Microsoft.Practices.CompositeUI.Configuration.IModuleInfo In modules
                    If Not CheckModuleLoaded(m) Then
                        moduleLoader.Load(WorkItem.RootWorkItem, m)
                    End If

                Next

            ElseIf foodBenefitMethod.CharacterValue.Trim().ToUpper() = "FI" Then

                moduleInfoStore = WorkItem.Services.Get(Of TALMEBEX.Infrastructure.Library.Services.IModuleInfoStore)(True)
                moduleInfoStore.SetCatalogPath("CSFICatalog.xml")

                WorkItem.Services.Get(Of Microsoft.Practices.CompositeUI.Services.IModuleEnumerator)(True)
                modules = moduleEnumerator.EnumerateModules()

                WorkItem.Services.Get(Of Microsoft.Practices.CompositeUI.Services.IModuleLoaderService)()

                For Each m As Microsoft.Practices.CompositeUI.Configuration.IModuleInfo In modules
                    If Not CheckModuleLoaded(m) Then
                        moduleLoader.Load(WorkItem.RootWorkItem, m)
                    End If

                Next

            End If
        End If

    End Sub

    ''' <summary>
    ''' Matches on file name only: it compares each loaded assembly's manifest module name with the
    ''' catalog entry's AssemblyFile, trimmed and case-insensitively. "Foo.dll" matches " foo.DLL ",
    ''' but an entry written as "bin\Foo.dll" matches nothing.
    ''' </summary>
    Private Function CheckModuleLoaded(ByVal moduleInfo As Microsoft.Practices.CompositeUI.Configuration.IModuleInfo) As Boolean

        ' The list is fetched fresh on every call, so a module loaded earlier in the same loop
        ' counts as loaded.
        Dim loadedModulesList As IList(Of Microsoft.Practices.CompositeUI.Services.LoadedModuleInfo) = WorkItem.Services.Get(Of Microsoft.Practices.CompositeUI.Services.IModuleLoaderService)().LoadedModules
        For Each loadedModule As Microsoft.Practices.CompositeUI.Services.LoadedModuleInfo In loadedModulesList
            If loadedModule.Assembly.ManifestModule.Name.Trim().Equals(moduleInfo.AssemblyFile.ToString().Trim(), StringComparison.CurrentCultureIgnoreCase) Then
                Return True
            End If
        Next

        Return False

    End Function


    ''' <summary>
    ''' Subscribers in other modules bind by the topic string, not by the event name. For example,
    ''' LoadSystemMessage publishes on "LoadMessageBoard".
    ''' </summary>
    <EventPublication("StatusUpdate", PublicationScope.Global)>
    Public Event ShowStatusMessage As EventHandler(Of EventArgs(Of String))

    <EventPublication("SelectSearchNode", PublicationScope.Global)>
    Public Event SelectSearchNode As EventHandler(Of EventArgs)

    ' Family Alert
    <EventPublication("LoadFamilyAlerts", PublicationScope.Global)>
    Public Event LoadFamilyAlerts As EventHandler(Of EventArgs)
    <EventPublication("RemoveFamilyAlerts", PublicationScope.Global)>
    Public Event RemoveFamilyAlerts As EventHandler(Of EventArgs) 'for remove family alerts from workspace if navigate to other business area
    <EventPublication("BringToFrontFamilyAlerts", PublicationScope.Global)>
    Public Event BringFamilyAlertsToFront As EventHandler(Of EventArgs)

    ' Food Benefits Alert
    <EventPublication("LoadFoodBenefitsAlerts", PublicationScope.Global)>
    Public Event LoadFoodBenefitsAlerts As EventHandler(Of EventArgs)
    <EventPublication("RemoveFoodBenefitsAlerts", PublicationScope.Global)>
    Public Event RemoveFoodBenefitsAlerts As EventHandler(Of EventArgs) 'for remove food benefits alerts from workspace if navigate to other business area
    <EventPublication("BringToFrontFoodBenefitsAlerts", PublicationScope.Global)>
    Public Event BringFoodBenefitsAlertsToFront As EventHandler(Of EventArgs)

    ' Message Board
    <EventPublication("LoadMessageBoard", PublicationScope.Global)>
    Public Event LoadSystemMessage As EventHandler(Of EventArgs)
    <EventPublication("RemoveMessageBoard", PublicationScope.Global)>
    Public Event RemoveMessageBoard As EventHandler(Of EventArgs)

    <EventPublication("nodeClinicServicesSearchSimple", PublicationScope.Global)>
    Public Event LoadSearchSimple As EventHandler(Of EventArgs)
    ''' <summary>
    ''' Raised from OnLoadCS with an ID type of 0.
    ''' </summary>
    <EventPublication("Set Family Search ID", PublicationScope.Global)>
    Public Event LoadFamily As EventHandler(Of EventArgs(Of Guid, Integer)) 'Family ID, ID type
    <EventPublication("Load Family To AuditTrail", PublicationScope.Global)>
    Public Event LoadFamilyToAuditTrail As EventHandler(Of EventArgs(Of Guid, Long)) 'Family ID, EUID

    'System Messages
    <EventPublication("BringToFrontSystemMessages", PublicationScope.Global)>
    Public Event BringSystemMessages As EventHandler(Of EventArgs)


    ''' <summary>
    ''' Runs on the UI thread. On first use it builds the navigation view and loads modules. Later
    ''' calls reapply menu security to the existing view. Every call refreshes the cache, shows the
    ''' view, and then opens either a stored family or the search screens.
    ''' </summary>
    <EventSubscription("LoadCS", Thread:=ThreadOption.UserInterface)>
    Public Sub OnLoadCS(ByVal sender As Object, ByVal e As EventArgs)

        If _navigationView Is Nothing Then
            _navigationView = WorkItem.SmartParts.AddNew(Of NavigationView)()

            _navigationView.SetCursor(Windows.Forms.Cursors.WaitCursor)
            RaiseEvent ShowStatusMessage(Me, New EventArgs(Of String)("Preparing Clinic Services..."))
            ' Pumps pending messages so the wait cursor and status text appear before the blocking
            ' module load.
            System.Windows.Forms.Application.DoEvents()

            LoadModules()

            _navigationView.SetCursor(Windows.Forms.Cursors.Default)
            RaiseEvent ShowStatusMessage(Me, New EventArgs(Of String)("Ready"))
            System.Windows.Forms.Application.DoEvents()

        Else
            ' enable security here
            _navigationView.SetNavigation()
            ' Same calls as the access branch of OnClinicChanged, minus ResetSecurity.
            _navigationView.DisableMenu()
            _navigationView.AdjustMenu()
        End If

        ' Get cache data from database and store it into local data
        Dim cacheConfigService As TALMEBEX.CacheConfigController.Interface.Services.ICacheConfigService = WorkItem.Services.Get(Of TALMEBEX.CacheConfigController.Interface.Services.ICacheConfigService)(True)
        _navigationView.SetCursor(Windows.Forms.Cursors.WaitCursor)
        RaiseEvent ShowStatusMessage(Me, New EventArgs(Of String)("Checking and Refreshing Local Data..."))
        System.Windows.Forms.Application.DoEvents()
        ' Runs synchronously on the UI thread, which is why the wait cursor and message pumping
        ' surround it.
        cacheConfigService.GetCSCache()
        _navigationView.SetCursor(Windows.Forms.Cursors.Default)
        RaiseEvent ShowStatusMessage(Me, New EventArgs(Of String)("Ready"))
        System.Windows.Forms.Application.DoEvents()

        ' After being shown, the view is dropped from the work item's SmartParts collection. The
        ' field still holds it, so later calls reuse this instance, and OnClinicChanged closes it
        ' through the workspace.
        WorkItem.Workspaces("LeftWorkspace").Show(_navigationView)
        WorkItem.SmartParts.Remove(_navigationView)


        ' Load Family base on session value
        Dim dataModuleService As TALMEBEX.ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService = Me.WorkItem.Services.Get(Of TALMEBEX.ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService)()
        ' Cleared before either branch below so the new family or search starts without data from
        ' an earlier family.
        dataModuleService.ClearBenefitFamilyDataset()

        ' FamilyID is removed once read, so a later LoadCS opens the search screens instead of
        ' reopening the same family. EUID is read but left in the root items.
        If (WorkItem.RootWorkItem.Items.Contains("FamilyID")) Then ' If press back button from CS Alert

            ' CType unboxes, so a non-Guid value stored under "FamilyID" throws here.
            Dim fid As Guid = CType(WorkItem.RootWorkItem.Items("FamilyID"), Guid)
            WorkItem.RootWorkItem.Items.Remove(WorkItem.RootWorkItem.Items("FamilyID"))

            If WorkItem.RootWorkItem.Items.Contains("EUID") Then

                Dim euid As Long = CType(WorkItem.RootWorkItem.Items("EUID"), Long)
                ' With an EUID present the family goes to the audit trail instead of the ordinary
                ' family load.
                RaiseEvent LoadFamilyToAuditTrail(Me, New EventArgs(Of Guid, Long)(fid, euid))

            Else
                RaiseEvent LoadFamily(Me, New EventArgs(Of Guid, Integer)(fid, 0))
            End If

        Else

            ' No stored family: open the simple search, select its node and bring system messages
            ' forward, in that order.
            RaiseEvent LoadSearchSimple(Me, New EventArgs())
            RaiseEvent SelectSearchNode(Me, New EventArgs())
            RaiseEvent BringSystemMessages(Me, New EventArgs())

        End If

        ' Called last, after the family or search events have been raised.
        _csView.ShowBusinessAreaMessage()

    End Sub

    ''' <summary>
    ''' Access for CSView is re-evaluated on every clinic change, whatever e.Data holds. The
    ''' navigation view is only touched when e.Data is exactly "CS" (case-sensitive) and the view
    ''' has already been built.
    ''' </summary>
    <EventSubscription("ClinicChanged", Thread:=ThreadOption.UserInterface)>
    Public Sub OnClinicChanged(ByVal sender As Object, ByVal e As EventArgs(Of String))

        ' The cast throws InvalidCastException if LeftWorkspace is not an OutlookBarWorkspace.
        Dim outlookBarWorkspace As SCSFContrib.CompositeUI.WinForms.Workspaces.OutlookBarWorkspace = CType(WorkItem.Workspaces("LeftWorkspace"), SCSFContrib.CompositeUI.WinForms.Workspaces.OutlookBarWorkspace)

        Dim hasAccess As Boolean = _csView.GetAccess()
        outlookBarWorkspace.EnableSmartPart(_csView, hasAccess)
        If e.Data IsNot Nothing AndAlso e.Data.Equals("CS") AndAlso _navigationView IsNot Nothing Then

            If hasAccess Then ' Have access

                ' Security is reset before SetNavigation and DisableMenu so that menus are rebuilt
                ' for the new clinic.
                _navigationView.ResetSecurity()
                _navigationView.SetNavigation()
                _navigationView.DisableMenu()

                ' clear dataset after clinic changed
                Me.WorkItem.Services.Get(Of TALMEBEX.ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService)().ClearBenefitFamilyDataset()

                RaiseEvent LoadSearchSimple(Me, New EventArgs())
                RaiseEvent SelectSearchNode(Me, New EventArgs())

                RaiseEvent BringSystemMessages(Me, New EventArgs())

            Else ' no access to module

                ' The args object is shared with the other subscribers, so they see Data as
                ' Nothing.
                e.Data = Nothing ' Terminate the subsequent validation

                ' Closing, disposing and clearing the field together make the next LoadCS build a
                ' fresh view.
                outlookBarWorkspace.Close(_navigationView)
                _navigationView.Dispose()
                _navigationView = Nothing

            End If


        End If

    End Sub

    ''' <summary>
    ''' Works as a request and reply through mutable event args: when the area code in First matches
    ''' "CS", this handler fills in Second and Third. For other codes the args are left unchanged
    ''' for another subscriber to answer.
    ''' </summary>
    <EventSubscription("BOForUnappliedData", Thread:=ThreadOption.UserInterface)>
    Public Sub OnRequestToCreateBOForUnappliedData(ByVal sender As Object, ByVal e As EventArgs(Of String, Boolean, TALMEBEX.Infrastructure.Interface.BusinessEntities.IHandleErrorAndDeltaInterface))

        If e.First.IsEqual("CS") Then

            e.Second = True
            ' The handler receives this controller's WorkItem, so the error handling it performs
            ' runs in this module's context.
            e.Third = New Services.HandleCSError(WorkItem)

        End If

    End Sub

End Class
