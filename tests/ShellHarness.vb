Imports System.IO
Imports System.Reflection
Imports System.Xml.Linq
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.CSViewModule
Imports TALMEBEX.Infrastructure.Control
Imports TALMEBEX.Infrastructure.Interface

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the stand-in shell, as its Main does, on a copy of its data folder that a test may edit,
''' and reads back what the window shows.
''' </summary>
Partial Public Class ShellHarness
    Implements IDisposable

    ''' <summary>
    ''' The GUID gives each harness its own folder, so edits never leak between tests. Dispose
    ''' deletes the folder.
    ''' </summary>
    Public ReadOnly DataPath As String = Path.Combine(Path.GetTempPath(), "cs-tests-" & Guid.NewGuid().ToString("N"))
    Public Shell As ShellForm
    ''' <summary>
    ''' Filled by the EventSubscription handlers in the order the topics are published.
    ''' </summary>
    Public ReadOnly Topics As New List(Of String)

    Public Shared ReadOnly NorthFamily As New Guid("f0000000-0000-0000-0000-000000000001")
    Public Shared ReadOnly RiverFamily As New Guid("f0000000-0000-0000-0000-000000000002")

    ''' <summary>
    ''' Publishes a topic as another part of the program does.
    ''' </summary>
    Public Sub Publish(ByVal topic As String, ByVal e As System.EventArgs)
        ' Fires with the harness as sender, no work item, and global scope. DoEvents then runs the
        ' UI work the subscribers posted.
        Shell.RootWorkItem.EventTopics(topic).Fire(Me, e, Nothing, PublicationScope.Global)
        Application.DoEvents()
    End Sub

    Public ReadOnly Property DataModule As TALMEBEX.ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService
        Get
            ' The service is looked up on each call, so Start must have set Shell first.
            Return Shell.RootWorkItem.Services.Get(Of TALMEBEX.ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService)()
        End Get
    End Property

    Public Function Clinic(ByVal name As String) As ShellServices.Clinic
        ' Single throws unless exactly one clinic in clinics.xml has this name.
        Return Shell.Data.Read(Of ShellServices.Clinic)("clinics.xml", "Clinic").Single(Function(c) c.Name = name)
    End Function

    Public Sub New()
        Directory.CreateDirectory(DataPath)
        ' Copies every file from the output data folder. Overwrite is off, which is fine because
        ' the folder was just created.
        For Each file As String In Directory.GetFiles(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data"))
            System.IO.File.Copy(file, Path.Combine(DataPath, Path.GetFileName(file)))
        Next
    End Sub

    ''' <summary>
    ''' Sets a system parameter in the data folder.
    ''' </summary>
    Public Sub SetParameter(ByVal name As String, ByVal value As String)
        ' CStr of a missing Name attribute gives Nothing, so elements without one are skipped.
        ' First throws when no parameter has the name.
        Edit("parameters.xml", Sub(root) root.Elements().First(Function(e) CStr(e.Attribute("Name")) = name).SetAttributeValue("CharacterValue", value))
    End Sub

    Public Sub Edit(ByVal file As String, ByVal change As Action(Of XElement))
        ' Each call reloads and rewrites the whole file, so successive edits stack in the order
        ' they are made.
        Dim doc As XDocument = XDocument.Load(Path.Combine(DataPath, file))
        change(doc.Root)
        doc.Save(Path.Combine(DataPath, file))
    End Sub

    ''' <summary>
    ''' Starts the shell, shows its window and records the topics the module publishes.
    ''' </summary>
    Public Function Start() As ShellForm
        ' The module reads its catalogs from the program's folder, which under the test host is the host's.
        For Each catalog As String In {"CSCatalog.xml", "CSEBTCatalog.xml", "CSFICatalog.xml"}
            ' Overwrite is on because every test copies the same catalogs into the same startup
            ' folder.
            System.IO.File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, catalog), Path.Combine(Application.StartupPath, catalog), True)
        Next
        Shell = ShellForm.Start(DataPath)
        ' Adding the harness to the root work item is what wires its EventSubscription methods to
        ' the event broker.
        Shell.RootWorkItem.Items.Add(Me)
        Shell.Show()
        Application.DoEvents()
        Return Shell
    End Function

    ''' <summary>
    ''' Clicks the Clinic Services group, as a person does, and returns the navigation tree.
    ''' </summary>
    Public Function OpenClinicServices() As TreeView
        ' DoEvents lets the navigation view appear before Tree is read.
        Shell.LeftWorkspace.ClickGroup("Clinic Services")
        Application.DoEvents()
        Return Tree
    End Function

    Public ReadOnly Property Navigation As NavigationView
        Get
            Return Shell.LeftWorkspace.SmartParts.OfType(Of NavigationView)().FirstOrDefault()
        End Get
    End Property

    Public ReadOnly Property Tree As TreeView
        Get
            ' Returns Nothing while no navigation view is shown. First throws if the view holds no
            ' TreeView.
            Return Navigation?.Controls.OfType(Of TreeView)().First()
        End Get
    End Property

    Public Function Node(ByVal name As String) As TreeNode
        ' Find searches every level of the tree by node name and returns Nothing when no node
        ' matches.
        Return Tree.Nodes.Find(name, True).FirstOrDefault()
    End Function

    Private ReadOnly Property Extender As WICExtender
        Get
            ' Reads the non-public extCSMenu property by reflection, so renaming that property
            ' breaks NoAccess and Disabled.
            Return CType(GetType(NavigationView).GetProperty("extCSMenu", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Navigation), WICExtender)
        End Get
    End Property

    Public Function NoAccess(ByVal name As String) As Boolean
        Return Extender.GetNoAccess(Node(name))
    End Function

    Public Function Disabled(ByVal name As String) As Boolean
        Return Extender.GetDisabled(Node(name))
    End Function

    ''' <summary>
    ''' Clicks a node of the tree; True when the tree took the selection.
    ''' </summary>
    Public Function Click(ByVal name As String) As Boolean
        ' A handler may move the selection back, in which case the comparison below returns False.
        Tree.SelectedNode = Node(name)
        Application.DoEvents()
        Return Tree.SelectedNode Is Node(name)
    End Function

    ''' <summary>
    ''' Runs an action that opens message boxes, answers them in turn (the first with answer, the
    ''' next with more) and returns their texts, one line each.
    ''' </summary>
    Public Shared Function AnswerMessageBox(ByVal answer As DialogResult, ByVal action As Action, ParamArray more As DialogResult()) As String
        ' The first answer comes out of the queue first, followed by the others in order.
        Dim answers As New Queue(Of DialogResult)({answer}.Concat(more))
        Dim texts As New List(Of String)
        ' The WinForms timer ticks on the UI thread, and it keeps ticking inside a modal box's
        ' message loop, which lets it answer boxes that action opens.
        Dim timer As New Timer() With {.Interval = 100}
        AddHandler timer.Tick, Sub()
                                   Dim box As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(f) f.Modal)
                                   ' Ticks with no modal form, or with no answers left, do
                                   ' nothing. An extra box with no answer left stays open and
                                   ' blocks action.
                                   If box Is Nothing OrElse answers.Count = 0 Then Return
                                   ' The text comes from the private msgbox_text field. When the
                                   ' box type has no such field, Nothing is recorded.
                                   Dim field As FieldInfo = box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance)
                                   texts.Add(CStr(field?.GetValue(box)))
                                   ' Setting DialogResult on a modal form closes it with that
                                   ' result.
                                   box.DialogResult = answers.Dequeue()
                               End Sub
        timer.Start()
        action()
        ' Answers left unused are dropped. The result is an empty string when no box opened.
        timer.Dispose()
        Return String.Join(vbLf, texts)
    End Function

    <EventSubscription("nodeClinicServicesSearchSimple")>
    Public Sub On0()
        Topics.Add("nodeClinicServicesSearchSimple")
    End Sub

    <EventSubscription("nodeClinicServicesFamilyIntakeFamily")>
    Public Sub On1()
        Topics.Add("nodeClinicServicesFamilyIntakeFamily")
    End Sub

    <EventSubscription("nodeClinicServicesFoodsEBTOnlyAuditTrail")>
    Public Sub On2()
        Topics.Add("nodeClinicServicesFoodsEBTOnlyAuditTrail")
    End Sub

    <EventSubscription("nodeClinicServicesActivityTransferFamily")>
    Public Sub On3()
        Topics.Add("nodeClinicServicesActivityTransferFamily")
    End Sub

    <EventSubscription("SelectSearchNode")>
    Public Sub On4()
        Topics.Add("SelectSearchNode")
    End Sub

    <EventSubscription("BringToFrontSystemMessages")>
    Public Sub On5()
        Topics.Add("BringToFrontSystemMessages")
    End Sub

    <EventSubscription("BringToFrontFamilyAlerts")>
    Public Sub On6()
        Topics.Add("BringToFrontFamilyAlerts")
    End Sub

    <EventSubscription("CloseYourCSView")>
    Public Sub On7()
        Topics.Add("CloseYourCSView")
    End Sub

    <EventSubscription("CloseYourView")>
    Public Sub On8()
        Topics.Add("CloseYourView")
    End Sub

    Public ReadOnly AreasAsked As New List(Of String)

    <EventSubscription("ChangingCSUIArea")>
    Public Sub OnChangingArea(ByVal sender As Object, ByVal e As EventArgs(Of String, Boolean))
        ' Records only the first value of the event data, in arrival order.
        AreasAsked.Add(e.First)
    End Sub

    <EventSubscription("Get Family Search ID")>
    Public Sub OnGetFamily()
        Topics.Add("Get Family Search ID")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closes the window and disposes the root work item before deleting the copied data folder
        ' and everything in it.
        Shell?.Close()
        Shell?.RootWorkItem.Dispose()
        Directory.Delete(DataPath, True)
    End Sub
End Class
