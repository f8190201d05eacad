Imports System.Xml.Linq
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Screens
Imports TALMEBEX.CSViewModule
Imports TALMEBEX.Infrastructure.Interface

Partial Public Class ShellHarness
    Public Function Screen(Of T As Form)() As T
        Return Shell.MainWorkspace.SmartParts.OfType(Of T)().LastOrDefault()
    End Function

    ''' <summary>
    ''' Matches the exact Text, mnemonic ampersands included, so callers pass "&amp;Save" or
    ''' "R&amp;&amp;R Signature Capture" as the menu holds them. Separators and other non-menu items
    ''' are skipped, and Nothing comes back when no item matches.
    ''' </summary>
    Public Function FileItem(ByVal text As String) As ToolStripMenuItem
        Return Shell.FileMenu.DropDownItems.OfType(Of ToolStripMenuItem)().FirstOrDefault(Function(i) i.Text = text)
    End Function

    ''' <summary>
    ''' Every "&amp;" is stripped, so callers compare against plain captions such as "File".
    ''' </summary>
    Public Function MainMenus() As String()
        Return Shell.MainMenu.Items.Cast(Of ToolStripItem)().Select(Function(i) i.Text.Replace("&", "")).ToArray()
    End Function

    ''' <summary>
    ''' Looks the button up by tooltip rather than by text, returning the first match or Nothing.
    ''' </summary>
    Public Function Tool(ByVal toolTip As String) As ToolStripItem
        Return Shell.MainToolbar.Items.Cast(Of ToolStripItem)().FirstOrDefault(Function(i) i.ToolTipText = toolTip)
    End Function

    Public ReadOnly Property Header As String
        Get
            ' Only visible labels with non-blank text are joined, in toolbar order, with "|"
            ' between them. Hiding a label drops its segment, which is how
            ' ShowHiddenMembersTogglesTheDisplay sees "Hidden Member" disappear.
            Return String.Join("|", Shell.MainToolbar.Items.OfType(Of ToolStripLabel)().Where(Function(l) l.Visible AndAlso l.Text.Trim() <> "").Select(Function(l) l.Text))
        End Get
    End Property

    ''' <summary>
    ''' Opens Clinic Services and a family from the simple search, as a person does.
    ''' </summary>
    Public Function OpenFamily(ByVal ffFamilyID As Integer) As FamilyView
        ' Start must have run, since this clicks the navigation group and then reads the search
        ' screen that it shows.
        OpenClinicServices()
        Dim search As SimpleSearch = Screen(Of SimpleSearch)()
        ' First throws when the search list holds no family with this ID, so a wrong ID fails the
        ' test here rather than later.
        search.Families.SelectedItem = search.Families.Items.Cast(Of TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.BenefitFamily)().First(Function(f) f.FFFamilyID = ffFamilyID)
        search.Open()
        ' Pumps pending window messages so that the family screen is in the workspace before
        ' Screen looks for it.
        Application.DoEvents()
        Return Screen(Of FamilyView)()
    End Function

    Public Function SavedEndorser(ByVal ffFamilyID As Integer) As String
        ' Reads the stored family from the data module rather than the text box, so tests can tell
        ' whether a save really happened. The cast assumes the service registered in the shell is
        ' this concrete class.
        Return CType(DataModule, ShellServices.ClinicServicesDataModuleService).Families.First(Function(f) f.FFFamilyID = ffFamilyID).EndorserFullNameExcludingMnemonics
    End Function

    <EventSubscription("ShowDocumentScan")>
    Public Sub OnDocumentScan()
        ' These handlers fire only because Start adds the harness to the root work item. Each one
        ' records its topic in Topics for later assertions.
        Topics.Add("ShowDocumentScan")
    End Sub

    <EventSubscription("ShowChangeMICRPrinter")>
    Public Sub OnChangeMICRPrinter()
        Topics.Add("ShowChangeMICRPrinter")
    End Sub

    <EventSubscription("SignatureCaptureEnableDisable")>
    Public Sub OnSignatureCaptureEnabling(ByVal sender As Object, ByVal e As EventArgs(Of Boolean))
        ' Concatenating the Boolean gives "SignatureCapture=True" or "SignatureCapture=False", the
        ' strings the tests look for.
        Topics.Add("SignatureCapture=" & e.Data)
    End Sub

    <EventSubscription("DocumentScanEnableDisable")>
    Public Sub OnDocumentScanEnabling(ByVal sender As Object, ByVal e As EventArgs(Of Boolean))
        Topics.Add("DocumentScan=" & e.Data)
    End Sub
End Class

''' <summary>
''' The screen base's menus, toolbar, header, recent families and save flow, through the stand-in screens.
''' </summary>
Public Class ScreenTests

    <Fact>
    Public Sub AScreenAddsItsMenusAndToolbarAndClosingTakesThemAway()
        Using harness As New ShellHarness()
            harness.Start()
            harness.OpenClinicServices()
            Assert.NotNull(harness.Screen(Of SimpleSearch)())
            Assert.Equal(New String() {"File", "Edit", "View", "Printout"}, harness.MainMenus())
            For Each text As String In {"Recent Family", "Find", "New Family", "View/Upload Unapplied Deltas", "Change MICR Printer"}
                Assert.NotNull(harness.FileItem(text))
            Next
            ' Refresh and Save are absent while only the search screen is open and appear once a
            ' family screen adds them.
            Assert.Null(harness.FileItem("Refresh"))
            Assert.Null(harness.FileItem("&Save"))
            Assert.NotNull(harness.Tool("New Family"))

            Dim family As FamilyView = harness.OpenFamily(1001)
            ' Opening a family replaces the search screen instead of stacking on top of it.
            Assert.Null(harness.Screen(Of SimpleSearch)())
            For Each text As String In {"Refresh", "Signature History", "R&&R Signature Capture", "Document Scan", "&Save"}
                Assert.True(harness.FileItem(text).Enabled, text)
            Next
            Assert.NotNull(harness.Tool("Refresh"))
            ' Single fails if the family screen holds more than one combo box. The names are
            ' compared in the order the combo lists them.
            Assert.Equal({"Maria Lopez", "Leo Lopez"}, family.Controls.OfType(Of ComboBox)().Single().Items.Cast(Of TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.cParticipant)().Select(Function(p) p.FullNameFirstNameFirst))

            ' After the close topic, the shell must be back to a single File menu with one item
            ' and an empty toolbar. This shows that everything the screen added was taken away.
            harness.Publish("CloseYourView", New EventArgs(Of Boolean)(True))
            Assert.Null(harness.Screen(Of FamilyView)())
            Assert.Equal(New String() {"File"}, harness.MainMenus())
            Assert.Equal(1, harness.Shell.FileMenu.DropDownItems.Count)
            Assert.Equal(0, harness.Shell.MainToolbar.Items.Count)
        End Using
    End Sub

    <Fact>
    Public Sub TheHeaderShowsTheLoadedFamily()
        Using harness As New ShellHarness()
            ' Appends a deceased participant to the first family before Start, so the loaded
            ' family has a member that is hidden by default.
            harness.Edit("families.xml", Sub(root) root.Element("Family").Add(New XElement("Participant", New XAttribute("ID", Guid.NewGuid()), New XAttribute("FullNameFirstNameFirst", "Old Lopez"), New XAttribute("IsDeceased", "true"))))
            harness.Start()
            harness.OpenFamily(1001)
            ' The header is compared character for character, spacing included; a layout change to
            ' a label breaks this line.
            Assert.Equal("Family: |1001   Lopez, Maria            10/1 North Clinic|Hidden Member|Foster=1", harness.Header)
            harness.Screen(Of FamilyView)().EndorserName.Text = "Lopez, Mary"
            ' Saving through the menu must rebuild the header with the new endorser and publish
            ' both enable topics as True.
            harness.FileItem("&Save").PerformClick()
            Assert.Equal("Family: |1001   Lopez, Mary            10/1 North Clinic|Hidden Member|Foster=1", harness.Header)
            Assert.Contains("SignatureCapture=True", harness.Topics)
            Assert.Contains("DocumentScan=True", harness.Topics)
        End Using
    End Sub

    <Fact>
    Public Sub ShowHiddenMembersTogglesTheDisplay()
        Using harness As New ShellHarness()
            ' The two edits run in order on the copied file. Add appends the over-age participant
            ' last, so the second edit removes Category from the file's first participant, not
            ' from the new one.
            harness.Edit("families.xml", Sub(root) root.Element("Family").Add(New XElement("Participant", New XAttribute("ID", Guid.NewGuid()), New XAttribute("FullNameFirstNameFirst", "Ana Lopez"), New XAttribute("Category", "Breastfeeding"), New XAttribute("Status", "Active"), New XAttribute("IsOverAge", "true"))))
            harness.Edit("families.xml", Sub(root) root.Descendants("Participant").First().Attribute("Category").Remove())
            harness.Start()
            harness.OpenFamily(1001)
            Assert.True(harness.Disabled("nodeClinicServicesAssessmentPregnancy"))
            ' Single with a predicate throws unless exactly one View item has this caption.
            Dim item = CType(harness.Shell.MainMenu.Items("View"), ToolStripMenuItem).DropDownItems.Cast(Of ToolStripMenuItem)().Single(Function(i) i.Text = "Show Hidden Members")
            item.PerformClick()
            Assert.True(item.Checked)
            Assert.True(harness.DataModule.ShowingOverAgeAndDeceased)
            Assert.DoesNotContain("Hidden Member", harness.Header)
            ' With hidden members shown, the pregnancy node is enabled, the "Hidden Member" label
            ' is gone, and the service flag is set.
            Assert.False(harness.Disabled("nodeClinicServicesAssessmentPregnancy"))
        End Using
    End Sub

    <Fact>
    Public Sub ShowHiddenMembersRevertsWhileBlockingMessagesArePending()
        Using harness As New ShellHarness()
            harness.Start()
            Dim family = harness.OpenFamily(1001)
            ' A blank endorser is what produces the blocking message checked below.
            family.EndorserName.Text = ""
            ' Cancel on the save prompt leaves the family open, so the blocking message remains
            ' pending.
            ShellHarness.AnswerMessageBox(DialogResult.Cancel, Sub() harness.FileItem("Find").PerformClick())
            ' Single without a predicate also asserts that the View menu holds exactly one item.
            Dim item = CType(harness.Shell.MainMenu.Items("View"), ToolStripMenuItem).DropDownItems.Cast(Of ToolStripMenuItem)().Single()
            ' The message text ends with a newline. Only one box opens here, so no vbLf separator
            ' appears in the result.
            Assert.Equal("The endorser's name is required." & Environment.NewLine, ShellHarness.AnswerMessageBox(DialogResult.OK, Sub() item.PerformClick()))
            Assert.False(item.Checked)
            Assert.False(harness.DataModule.ShowingOverAgeAndDeceased)
        End Using
    End Sub

    <Fact>
    Public Sub LeavingWithUnsavedChangesAsksToSave()
        Using harness As New ShellHarness()
            harness.Start()
            harness.OpenFamily(1001).EndorserName.Text = "Lopez, Mary"
            Dim find = harness.FileItem("Find")
            ' The three answers cover the three outcomes. Cancel stays on the family, No leaves
            ' without saving, and Yes, given through a tree node, saves and clears the loaded
            ' family.
            Assert.Equal("Do you want to save the changes to this family?", ShellHarness.AnswerMessageBox(DialogResult.Cancel, Sub() find.PerformClick()))
            Assert.NotNull(harness.Screen(Of FamilyView)())
            ShellHarness.AnswerMessageBox(DialogResult.No, Sub() find.PerformClick())
            Assert.NotNull(harness.Screen(Of SimpleSearch)())
            Assert.Equal("Lopez, Maria", harness.SavedEndorser(1001))

            harness.OpenFamily(1001).EndorserName.Text = "Lopez, Mary"
            ShellHarness.AnswerMessageBox(DialogResult.Yes, Sub() harness.Click("nodeClinicServicesSearchAdvanced"))
            Assert.Equal("Lopez, Mary", harness.SavedEndorser(1001))
            Assert.Null(harness.DataModule.BenefitFamily)
        End Using
    End Sub

    <Fact>
    Public Sub BlockingMessagesStopTheSaveAndKeepTheUserOutOfTheFamilyArea()
        Using harness As New ShellHarness()
            harness.Start()
            harness.OpenFamily(1001).EndorserName.Text = ""
            ' Two boxes are answered: Yes to the save question, then OK to the blocking message.
            ' EndsWith checks only the last text because the save question comes first.
            Dim texts = ShellHarness.AnswerMessageBox(DialogResult.Yes, Sub() harness.Click("nodeClinicServicesSearchAdvanced"), DialogResult.OK)
            Assert.EndsWith("The endorser's name is required." & Environment.NewLine, texts)
            ' The shell's message list keeps the text without the trailing newline that the box
            ' shows.
            Assert.Equal(New String() {"The endorser's name is required."}, harness.Shell.Messages.Items.Cast(Of String)())
            Assert.NotNull(harness.Screen(Of FamilyView)())
            Assert.Equal("Lopez, Maria", harness.SavedEndorser(1001))
            ' Clicking another family-area node opens a box, answered OK, and the tree must refuse
            ' the selection, so Click returns False.
            ShellHarness.AnswerMessageBox(DialogResult.OK, Sub() Assert.False(harness.Click("nodeClinicServicesFamilyIntakeIdentity")))
        End Using
    End Sub

    <Fact>
    Public Sub RecentFamiliesReopenAFamilyOrOfferATransfer()
        Using harness As New ShellHarness()
            harness.Start()
            harness.OpenFamily(1002)
            harness.OpenFamily(1001)
            Dim recent = harness.FileItem("Recent Family").DropDownItems
            ' Recent entries list the most recently opened family first; 1001 was opened after
            ' 1002.
            Assert.Equal(New String() {"1001 - Lopez, Maria", "1002 - Smith, John"}, recent.Cast(Of ToolStripItem)().Select(Function(i) i.Text))
            harness.FileItem("Find").PerformClick()
            ' Find leaves the family first, so the recent entry reopens 1001 from the search
            ' screen.
            harness.FileItem("Recent Family").DropDownItems(0).PerformClick()
            Assert.Equal(1001, harness.DataModule.BenefitFamily.FFFamilyID)
            Assert.NotNull(harness.Screen(Of FamilyView)())

            ' With the data as copied, the second entry (1002) offers a transfer. Yes sets
            ' transfer-only access and moves the tree selection to the transfer node.
            Dim offer = ShellHarness.AnswerMessageBox(DialogResult.Yes, Sub() harness.FileItem("Recent Family").DropDownItems(1).PerformClick())
            Assert.Equal("You do not have an update permission to this family, would you like to perform a transfer?", offer)
            Assert.True(harness.DataModule.HasAccessOnlyToTransferFamily)
            Assert.Same(harness.Node("nodeClinicServicesActivityTransferFamily"), harness.Tree.SelectedNode)
        End Using
    End Sub

    <Fact>
    Public Sub RecentFamilyIsRefusedWithoutUpdateRightsAtTheLoginClinic()
        Using harness As New ShellHarness()
            ' Sets UpdateLevel to None on the "IN Family" unit before Start. Reopening 1002 is
            ' then refused outright, with no transfer offer or flag.
            harness.Edit("security.xml", Sub(root) root.Elements("Unit").First(Function(u) u.Attribute("Unit").Value = "IN Family").SetAttributeValue("UpdateLevel", "None"))
            harness.Start()
            harness.OpenFamily(1002)
            Dim refusal = ShellHarness.AnswerMessageBox(DialogResult.OK, Sub() harness.FileItem("Recent Family").DropDownItems(0).PerformClick())
            Assert.Equal("You do not have permissions to this Benefit Family", refusal)
            Assert.False(harness.DataModule.HasAccessOnlyToTransferFamily)
        End Using
    End Sub

    <Fact>
    Public Sub RefreshNewFamilyAndFindCommands()
        Using harness As New ShellHarness()
            harness.Start()
            harness.OpenFamily(1001)
            Dim loaded = harness.DataModule.BenefitFamily
            ' Changes only the object in memory. Refresh must load a new instance whose LAName
            ' comes back from the stored data.
            loaded.LAName = "changed"
            harness.Tool("Refresh").PerformClick()
            Assert.NotSame(loaded, harness.DataModule.BenefitFamily)
            Assert.Equal("North Agency", harness.DataModule.BenefitFamily.LAName)
            loaded = harness.DataModule.BenefitFamily
            ' The RefreshFamily topic must reload the same way the toolbar button does.
            harness.Publish("RefreshFamily", System.EventArgs.Empty)
            Assert.NotSame(loaded, harness.DataModule.BenefitFamily)

            harness.FileItem("New Family").PerformClick()
            Assert.True(harness.DataModule.BenefitFamily.isNew)
            ' The new family must take the next ID, 5001 with the data as copied. It must also
            ' replace the open screen, leaving one smart part in the workspace.
            Assert.Equal(5001, harness.DataModule.BenefitFamily.FFFamilyID)
            Assert.Equal(1, harness.Shell.MainWorkspace.SmartParts.Count)
            Assert.Same(harness.Node("nodeClinicServicesNewFamily"), harness.Tree.SelectedNode)

            harness.FileItem("Find").PerformClick()
            Assert.NotNull(harness.Screen(Of SimpleSearch)())
            Assert.Same(harness.Node("nodeClinicServicesSearchSimple"), harness.Tree.SelectedNode)
        End Using
    End Sub

    <Fact>
    Public Sub NewFamilyWithNoIDLeftKeepsTheScreen()
        Using harness As New ShellHarness()
            ' With LastFFFamilyID set to 0, New Family must show a message and leave the open
            ' family, its menus and its toolbar untouched.
            harness.Edit("families.xml", Sub(root) root.SetAttributeValue("LastFFFamilyID", "0"))
            harness.Start()
            harness.OpenFamily(1001)
            Assert.Equal("No Family IDs are available.", ShellHarness.AnswerMessageBox(DialogResult.OK, Sub() harness.FileItem("New Family").PerformClick()))
            Assert.Equal(New String() {"File", "Edit", "View", "Printout"}, harness.MainMenus())
            Assert.NotNull(harness.Tool("Refresh"))
            Assert.Equal(1001, harness.DataModule.BenefitFamily.FFFamilyID)
        End Using
    End Sub

    <Fact>
    Public Sub DocumentScanAndChangeMICRPrinterPublishTheirTopics()
        Using harness As New ShellHarness()
            harness.Start()
            harness.OpenFamily(1001).EndorserName.Text = "Lopez, Mary"
            ' Cleared so that only the topics raised by the commands below are counted.
            harness.Topics.Clear()
            ' The unsaved edit makes Document Scan ask to save first. Cancel publishes nothing and
            ' No publishes ShowDocumentScan. Change MICR Printer is clicked without an answer, so
            ' a box there would block the test.
            ShellHarness.AnswerMessageBox(DialogResult.Cancel, Sub() harness.FileItem("Document Scan").PerformClick())
            Assert.Empty(harness.Topics)
            ShellHarness.AnswerMessageBox(DialogResult.No, Sub() harness.FileItem("Document Scan").PerformClick())
            harness.FileItem("Change MICR Printer").PerformClick()
            Assert.Equal(New String() {"ShowDocumentScan", "ShowChangeMICRPrinter"}, harness.Topics)
        End Using
    End Sub

    <Fact>
    Public Sub EBTScreensOfferCardActivitiesByPermissionLevel()
        Using harness As New ShellHarness()
            ' The EBT parameter is set before Start. It must remove the MICR printer item and add
            ' a CardActivities menu.
            harness.SetParameter("System.FoodBenefitDeliveryMethod", "EBT")
            harness.Start()
            harness.OpenFamily(1001).EndorserName.Text = "Lopez, Mary"
            Assert.Null(harness.FileItem("Change MICR Printer"))
            Dim card = CType(harness.Shell.MainMenu.Items("CardActivities"), ToolStripMenuItem).DropDownItems
            ' Enabled flags are compared by position, and only the fourth of the five card items
            ' is disabled.
            Assert.Equal(New Boolean() {True, True, True, False, True}, card.Cast(Of ToolStripItem)().Select(Function(i) i.Enabled))
            ' No on the save prompt discards the edit, so the loaded family keeps "Lopez, Maria"
            ' while the card command runs.
            Assert.Equal("Do you want to save the changes to this family?", ShellHarness.AnswerMessageBox(DialogResult.No, Sub() card(0).PerformClick()))
            Assert.Equal("Card Balance", harness.Shell.StatusLabel.Text)
            Assert.Equal("Lopez, Maria", harness.DataModule.BenefitFamily.EndorserFullNameExcludingMnemonics)
            harness.Publish("CloseYourView", New EventArgs(Of Boolean)(True))
            Assert.Null(harness.Shell.MainMenu.Items("CardActivities"))
        End Using
    End Sub

    <Fact>
    Public Sub PermissionsAndUnsignedParticipantsEnableTheFamilyCommands()
        Using harness As New ShellHarness()
            harness.Edit("security.xml", Sub(root) root.Elements("Unit").Where(Function(u) u.Attribute("Unit").Value = "MN Document Scan" OrElse u.Attribute("Unit").Value = "MN View and Upload Deltas").Remove())
            ' Attributes on the element sequence gathers Status from every participant of the
            ' first family, and Remove deletes them all.
            harness.Edit("families.xml", Sub(root) root.Element("Family").Elements("Participant").Attributes("Status").Remove())
            harness.Start()
            harness.OpenFamily(1001)
            Assert.False(harness.FileItem("Document Scan").Enabled)
            Assert.False(harness.FileItem("R&&R Signature Capture").Enabled)
            Assert.False(harness.FileItem("View/Upload Unapplied Deltas").Enabled)
            ' Refresh must publish both enable topics again, now as False.
            harness.Tool("Refresh").PerformClick()
            Assert.Contains("SignatureCapture=False", harness.Topics)
            Assert.Contains("DocumentScan=False", harness.Topics)
        End Using
    End Sub

    ''' <summary>
    ''' A screen shown as a popup.
    ''' </summary>
    Public Class PopupPresenter
        Inherits ClinicServicePresenter(Of Form)
    End Class

    <Fact>
    Public Sub APopupScreenAddsNoMenus()
        Using harness As New ShellHarness()
            harness.Start()
            ' AddNew builds the presenter inside the root work item. View is assigned before
            ' OnViewReady, which is given False here.
            Dim popup = harness.Shell.RootWorkItem.Items.AddNew(Of PopupPresenter)()
            popup.View = New Form()
            popup.OnViewReady(False)
            popup.RemoveMenuItems()
            ' Both ready and removal must leave the shell at its single File menu and an empty
            ' toolbar.
            Assert.Equal(New String() {"File"}, harness.MainMenus())
            Assert.Equal(0, harness.Shell.MainToolbar.Items.Count)
        End Using
    End Sub

End Class
