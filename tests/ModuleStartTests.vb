Imports TALMEBEX.Infrastructure.Interface
''' <summary>
''' The module loads into the shell, opens Clinic Services and follows clinic changes.
''' </summary>
Public Class ModuleStartTests

    ''' <summary>
    ''' Each half starts its own harness, because the group's Enabled state is fixed when Start
    ''' loads the module. The first half keeps the default security.xml and expects exactly one
    ''' group, titled Clinic Services and enabled.
    ''' </summary>
    <Fact>
    Public Sub LoadingTheModuleAddsTheClinicServicesGroupEnabledByAreaAccess()
        Using harness As New ShellHarness()
            harness.Start()
            Dim group = harness.Shell.LeftWorkspace.Groups.Single()
            Assert.Equal("Clinic Services", group.Title)
            Assert.True(group.Enabled)
        End Using
        Using harness As New ShellHarness()
            ' The edit runs before Start, so the module loads with a security.xml that has no Area
            ' elements at all, and the single group must then come up disabled.
            harness.Edit("security.xml", Sub(root) root.Elements("Area").Remove())
            harness.Start()
            Assert.False(harness.Shell.LeftWorkspace.Groups.Single().Enabled)
        End Using
    End Sub

    <Fact>
    Public Sub OpeningClinicServicesShowsTheTreeAndOpensTheSimpleSearch()
        Using harness As New ShellHarness()
            harness.Start()
            Dim tree = harness.OpenClinicServices()
            Assert.Equal("Search", tree.Nodes(0).Text)
            Assert.True(tree.Nodes(0).IsExpanded)
            ' The order of this array matters: the simple search node's topic comes first, then
            ' SelectSearchNode, then BringToFrontSystemMessages.
            Assert.Equal(New String() {"nodeClinicServicesSearchSimple", "SelectSearchNode", "BringToFrontSystemMessages"}, harness.Topics)
            Assert.Same(harness.Node("nodeClinicServicesSearchSimple"), tree.SelectedNode)
            Assert.Equal("Clinic Services: remember to verify income.", harness.Shell.StatusLabel.Text)
        End Using
    End Sub

    <Fact>
    Public Sub ChangingClinicReappliesAccessOrClosesTheTree()
        Using harness As New ShellHarness()
            harness.Start()
            harness.OpenClinicServices()
            ' Loading the North family before the switch lets the Null check below show that
            ' changing clinic clears the data module's family. Clearing Topics then limits the
            ' comparison to what the change itself publishes.
            harness.Publish("Set Family Search ID", New EventArgs(Of Guid, Integer)(ShellHarness.NorthFamily, 0))
            harness.Topics.Clear()
            harness.Shell.ChangeClinic(harness.Clinic("South Clinic"))
            Assert.True(harness.Shell.LeftWorkspace.Groups.Single().Enabled)
            Assert.Null(harness.DataModule.BenefitFamily)
            Assert.Equal(New String() {"nodeClinicServicesSearchSimple", "SelectSearchNode", "BringToFrontSystemMessages"}, harness.Topics)
            Assert.True(harness.NoAccess("nodeClinicServicesNewFamily"))

            ' River Clinic is expected to lose access: the group turns disabled and the navigation
            ' tree is gone, not just hidden.
            harness.Shell.ChangeClinic(harness.Clinic("River Clinic"))
            Assert.False(harness.Shell.LeftWorkspace.Groups.Single().Enabled)
            Assert.Null(harness.Navigation)

            ' Back at North Clinic the tree has to be opened again, because the River switch
            ' closed it, before the NewFamily node can be checked.
            harness.Shell.ChangeClinic(harness.Clinic("North Clinic"))
            harness.OpenClinicServices()
            Assert.False(harness.NoAccess("nodeClinicServicesNewFamily"))
        End Using
    End Sub

    ''' <summary>
    ''' A module a catalog may list.
    ''' </summary>
    Public Class CatalogTestModule
        Inherits Microsoft.Practices.CompositeUI.ModuleInit
    End Class

    ''' <summary>
    ''' The parameter is set before Start, while both catalog files are written after it but before
    ''' the pane opens. One smart part in MainWorkspace is required. The result lists the loaded
    ''' assemblies' file names in load order.
    ''' </summary>
    Private Shared Function LoadedModules(ByVal harness As ShellHarness, ByVal parameter As String) As String()
        harness.SetParameter("System.FoodBenefitDeliveryMethod", parameter)
        harness.Start()
        IO.File.WriteAllText(IO.Path.Combine(Application.StartupPath, "CSEBTCatalog.xml"), "<Modules><Module AssemblyFile=""Tests.dll"" /></Modules>")
        IO.File.WriteAllText(IO.Path.Combine(Application.StartupPath, "CSFICatalog.xml"), "<Modules><Module AssemblyFile=""Screens.dll"" /></Modules>")
        harness.OpenClinicServices()
        Assert.Single(harness.Shell.MainWorkspace.SmartParts)
        Return harness.Shell.RootWorkItem.Services.Get(Of Microsoft.Practices.CompositeUI.Services.IModuleLoaderService)().LoadedModules.Select(Function(m) m.Assembly.ManifestModule.Name).ToArray()
    End Function

    <Fact>
    Public Sub TheDeliveryMethodChoosesTheSecondCatalog()
        Using harness As New ShellHarness()
            ' The padded, lower-case " ebt " must still select CSEBTCatalog.xml and so add
            ' Tests.dll. "FI" and the empty value must add nothing beyond Screens.dll.
            Assert.Equal(New String() {"TALMEBEXCSViewModule.dll", "Screens.dll", "Tests.dll"}, LoadedModules(harness, " ebt "))
        End Using
        Using harness As New ShellHarness()
            Assert.Equal(New String() {"TALMEBEXCSViewModule.dll", "Screens.dll"}, LoadedModules(harness, "FI"))
        End Using
        Using harness As New ShellHarness()
            Assert.Equal(New String() {"TALMEBEXCSViewModule.dll", "Screens.dll"}, LoadedModules(harness, ""))
        End Using
    End Sub

End Class
