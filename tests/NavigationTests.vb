Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.Infrastructure.Interface

''' <summary>
''' The navigation tree, its security, selection and the family topics it follows.
''' </summary>
Public Class NavigationTests

    ''' <summary>
    ''' Reads only the direct children, in tree order, so each assertion that uses it checks both
    ''' which menus exist and where they sit.
    ''' </summary>
    Private Shared Function Names(ByVal nodes As TreeNodeCollection) As String()
        Return nodes.Cast(Of TreeNode)().Select(Function(n) n.Text).ToArray()
    End Function

    ''' <summary>
    ''' Runs with the harness's default parameters, so it fixes the baseline tree that the parameter
    ''' tests below depart from.
    ''' </summary>
    <Fact>
    Public Sub BuildsTheTreeFromTheParameters()
        Using harness As New ShellHarness()
            harness.Start()
            Dim tree = harness.OpenClinicServices()
            ' The test expects eight top-level menus in this order.
            Assert.Equal(New String() {"Search", "New Family", "Family/Intake", "Assessment", "Certification/Termination", "Education and Care", "Foods", "Activity"}, Names(tree.Nodes))
            ' Node 0 is Search, so its six children are the search screens, with Simple first.
            Assert.Equal(New String() {"Simple", "Advanced", "BF PC Caseload", "BF PC Assignment", "Investigator Family", "Waiting List"}, Names(tree.Nodes(0).Nodes))
            Assert.Contains("Voter Registration", Names(harness.Node("nodeClinicServicesFamilyIntake").Nodes))
            ' With the default delivery method the foods menu is the PaperOnly node, and it
            ' carries FMNP but no Manual FIs.
            Assert.Equal(New String() {"Food Package", "Issuance Summary", "Returned Formula", "Food Benefits", "FI History", "FMNP"}, Names(harness.Node("nodeClinicServicesFoodsPaperOnly").Nodes))
        End Using
    End Sub

    ''' <summary>
    ''' Each Using block starts a fresh harness, and parameters are set before Start so the first
    ''' build of the tree already sees them.
    ''' </summary>
    <Fact>
    Public Sub ParametersChooseTheOptionalMenus()
        Using harness As New ShellHarness()
            harness.SetParameter("System.FoodBenefitDeliveryMethod", "EBT")
            harness.SetParameter("ClinicServices.UseVoterRegistration", "NO")
            ' An empty value, not only "NO", must leave out the farmers' market item, as the
            ' expected EBT foods list shows.
            harness.SetParameter("ClinicServices.UseFarmersMarket", "")
            harness.Start()
            Dim tree = harness.OpenClinicServices()
            ' With EBT on, index 2 is Benefits Available List, which pushes Family/Intake one
            ' place down from its default position.
            Assert.Equal("Benefits Available List", tree.Nodes(2).Text)
            Assert.DoesNotContain("Voter Registration", Names(harness.Node("nodeClinicServicesFamilyIntake").Nodes))
            ' EBT swaps the PaperOnly foods node for the EBTOnly one, which has Card Operations
            ' and Audit Trail and no FI History.
            Assert.Equal(New String() {"Food Package", "Issuance Summary", "Returned Formula", "Card Operations", "Food Benefits", "Audit Trail"}, Names(harness.Node("nodeClinicServicesFoodsEBTOnly").Nodes))
        End Using
        Using harness As New ShellHarness()
            harness.SetParameter("System.FoodBenefitDeliveryMethod", "EBT")
            harness.SetParameter("EBT.EBTDeliveryMethod", "online")
            harness.Start()
            ' Find with False searches only the top level; the online EBT delivery method must
            ' leave out Benefits Available List.
            Assert.Null(harness.OpenClinicServices().Nodes.Find("nodeClinicServicesBenefitsAvailableList", False).FirstOrDefault())
        End Using
        Using harness As New ShellHarness()
            ' A delivery method that is neither EBT nor the default still yields the PaperOnly
            ' foods node.
            harness.SetParameter("System.FoodBenefitDeliveryMethod", "other")
            harness.SetParameter("System.UseEmergencyPreparedness", "yes")
            harness.Start()
            harness.OpenClinicServices()
            ' Emergency preparedness appends Manual FIs as the last foods child.
            Assert.Equal("Manual FIs", harness.Node("nodeClinicServicesFoodsPaperOnly").LastNode.Text)
        End Using
    End Sub

    ''' <summary>
    ''' The security file is edited before Start so that the tree is marked from the reduced
    ''' permissions.
    ''' </summary>
    <Fact>
    Public Sub MarksNodesWithoutAccess()
        Using harness As New ShellHarness()
            harness.Edit("security.xml", Sub(root)
                                             ' Removes every unit whose name starts with "AS "
                                             ' together with the waiting-list search unit; Remove
                                             ' on the query detaches all the matched elements.
                                             root.Elements("Unit").Where(Function(u) u.Attribute("Unit").Value.StartsWith("AS ") OrElse u.Attribute("Unit").Value = "SR Waiting List Search").Remove()
                                             ' Only the edit right of IN Family is taken away,
                                             ' while its other rights stay as they were.
                                             root.Elements("Unit").First(Function(u) u.Attribute("Unit").Value = "IN Family").SetAttributeValue("CanEdit", "false")
                                         End Sub)
            harness.Start()
            harness.OpenClinicServices()
            ' With the AS units gone, the Assessment menu and its Risk child are both expected to
            ' be marked.
            Assert.True(harness.NoAccess("nodeClinicServicesAssessment"))
            Assert.True(harness.NoAccess("nodeClinicServicesAssessmentRisk"))
            ' Losing edit on IN Family leaves Family/Intake unmarked but marks New Family.
            Assert.False(harness.NoAccess("nodeClinicServicesFamilyIntake"))
            Assert.True(harness.NoAccess("nodeClinicServicesNewFamily"))
            ' Only the waiting-list search is marked; its sibling searches and the Activity
            ' transfer screen keep access.
            Assert.True(harness.NoAccess("nodeClinicServicesSearchWaitingList"))
            Assert.False(harness.NoAccess("nodeClinicServicesSearchInvestigatorFamily"))
            Assert.False(harness.NoAccess("nodeClinicServicesSearchAdvanced"))
            Assert.False(harness.NoAccess("nodeClinicServicesActivityTransferFamily"))
        End Using
    End Sub

    ''' <summary>
    ''' The node's topic is published only after the currently open screen has been consulted.
    ''' </summary>
    <Fact>
    Public Sub SelectingANodeAsksTheOpenScreenThenPublishesItsTopic()
        Using harness As New ShellHarness()
            harness.Start()
            harness.OpenClinicServices()
            ' Loads a family first so that family-dependent nodes can be selected; the trailing 0
            ' is the event's second value.
            harness.Publish("Set Family Search ID", New EventArgs(Of Guid, Integer)(ShellHarness.NorthFamily, 0))
            ' Clearing the topics makes the next assertion see only what the click publishes.
            harness.Topics.Clear()
            Assert.True(harness.Click("nodeClinicServicesActivityTransferFamily"))
            ' The open screen's area is the only one asked before the new node is accepted.
            Assert.Equal(New String() {"ClinicServices.BenefitFamily"}, harness.AreasAsked)
            ' The close request goes out before the node's own topic, which carries the node's
            ' name.
            Assert.Equal(New String() {"CloseYourCSView", "nodeClinicServicesActivityTransferFamily"}, harness.Topics)
            ' The selected node is marked by a light gray background.
            Assert.Equal(Color.LightGray, harness.Node("nodeClinicServicesActivityTransferFamily").BackColor)
        End Using
    End Sub

    <Fact>
    Public Sub RefusesNodesThatCannotBeSelected()
        Using harness As New ShellHarness()
            harness.Edit("security.xml", Sub(root) root.Elements("Unit").Where(Function(u) u.Attribute("Unit").Value = "SR Waiting List Search").Remove())
            harness.Start()
            harness.OpenClinicServices()
            ' Assessment is refused although its security units were not removed here.
            Assert.False(harness.Click("nodeClinicServicesAssessment"))
            Assert.False(harness.Click("nodeClinicServicesSearchWaitingList"))
            ' The family node is refused because no family has been loaded.
            Assert.False(harness.Click("nodeClinicServicesFamilyIntakeFamily"))
            ' Between BeforeProcess and AfterProcess every selection is refused, even one that is
            ' allowed otherwise.
            harness.Publish("BeforeProcess", System.EventArgs.Empty)
            Assert.False(harness.Click("nodeClinicServicesSearchAdvanced"))
            harness.Publish("AfterProcess", System.EventArgs.Empty)
            Assert.True(harness.Click("nodeClinicServicesSearchAdvanced"))
            ' A refused click publishes nothing, so the family node's topic never appears.
            Assert.DoesNotContain("nodeClinicServicesFamilyIntakeFamily", harness.Topics)
        End Using
    End Sub

    <Fact>
    Public Sub NewFamilyOpensANewFamilyUntilNoIDIsLeft()
        Using harness As New ShellHarness()
            ' Setting the last ID to 5001 leaves exactly one new family ID to hand out.
            harness.Edit("families.xml", Sub(root) root.SetAttributeValue("LastFFFamilyID", "5001"))
            harness.Start()
            harness.OpenClinicServices()
            Assert.True(harness.Click("nodeClinicServicesNewFamily"))
            Assert.True(harness.DataModule.BenefitFamily.isNew)
            Assert.Equal(5001, harness.DataModule.BenefitFamily.FFFamilyID)
            ' After New Family the tree keeps that node selected.
            Assert.Same(harness.Node("nodeClinicServicesNewFamily"), harness.Tree.SelectedNode)
            ' Moving the selection away first makes the second New Family click a real change of
            ' selection.
            harness.Click("nodeClinicServicesSearchSimple")
            harness.Topics.Clear()
            ' AnswerMessageBox clicks OK on the box and returns its text, so the test reads the
            ' message that the exhausted ID range raises.
            Assert.Equal("No Family IDs are available.", ShellHarness.AnswerMessageBox(DialogResult.OK, Sub() harness.Click("nodeClinicServicesNewFamily")))
            ' With no ID left, the search-ID request that the first click led to is not published.
            Assert.DoesNotContain("Get Family Search ID", harness.Topics)
        End Using
    End Sub

    <Fact>
    Public Sub FamilyAreasFollowTheLoadedFamily()
        Using harness As New ShellHarness()
            harness.Start()
            harness.OpenClinicServices()
            ' Family-dependent nodes start disabled while no family is loaded.
            Assert.True(harness.Disabled("nodeClinicServicesFamilyIntakeFamily"))
            harness.Publish("Set Family Search ID", New EventArgs(Of Guid, Integer)(ShellHarness.NorthFamily, 0))
            Assert.False(harness.Disabled("nodeClinicServicesFamilyIntakeFamily"))
            Assert.False(harness.Disabled("nodeClinicServicesAssessmentPregnancy"))
            Assert.False(harness.Disabled("nodeClinicServicesAssessmentBreastfeeding"))
            ' Loading River instead of North disables the family node again, so enablement is
            ' recomputed on every load.
            harness.Publish("Set Family Search ID", New EventArgs(Of Guid, Integer)(ShellHarness.RiverFamily, 0))
            Assert.True(harness.Disabled("nodeClinicServicesFamilyIntakeFamily"))
            ' Clearing the family data also disables the assessment nodes.
            harness.DataModule.ClearBenefitFamilyDataset()
            Assert.True(harness.Disabled("nodeClinicServicesAssessmentPregnancy"))
        End Using
    End Sub

    <Fact>
    Public Sub PregnancyAndBreastfeedingNodesNeedMatchingParticipants()
        Using harness As New ShellHarness()
            ' Blanks the Status of the first participant in the file before Start loads it.
            harness.Edit("families.xml", Sub(root) root.Descendants("Participant").First().SetAttributeValue("Status", ""))
            harness.Start()
            harness.OpenClinicServices()
            harness.Publish("Set Family Search ID", New EventArgs(Of Guid, Integer)(ShellHarness.NorthFamily, 0))
            ' Without a matching participant the pregnancy node and the breastfeeding equipment
            ' node stay disabled, while breastfeeding assessment and risk stay enabled.
            Assert.True(harness.Disabled("nodeClinicServicesAssessmentPregnancy"))
            Assert.True(harness.Disabled("nodeClinicServicesEducationAndCareBFEquipment"))
            Assert.False(harness.Disabled("nodeClinicServicesAssessmentBreastfeeding"))
            Assert.False(harness.Disabled("nodeClinicServicesAssessmentRisk"))
        End Using
    End Sub

    <Fact>
    Public Sub ShowingAFamilyClosesViewsLoadsItAndSelectsTheFamilyNode()
        Using harness As New ShellHarness()
            harness.Start()
            harness.OpenClinicServices()
            harness.Topics.Clear()
            harness.Publish("Set Family Search ID", New EventArgs(Of Guid, Integer)(ShellHarness.NorthFamily, 0))
            ' Loading a family publishes, in this order, the close request, the ID request and the
            ' alerts request.
            Assert.Equal(New String() {"CloseYourView", "Get Family Search ID", "BringToFrontFamilyAlerts"}, harness.Topics)
            ' North family's FFFamilyID is expected to be 1001.
            Assert.Equal(1001, harness.DataModule.BenefitFamily.FFFamilyID)
            Assert.Same(harness.Node("nodeClinicServicesFamilyIntakeFamily"), harness.Tree.SelectedNode)
        End Using
    End Sub

    <Fact>
    Public Sub PendingFamilyOfTheShellOpensInsteadOfTheSearch()
        Using harness As New ShellHarness()
            ' EBT is on so that the EBTOnly Audit Trail node exists to be opened.
            harness.SetParameter("System.FoodBenefitDeliveryMethod", "EBT")
            harness.Start()
            ' A family ID and a Long EUID left on the root work item make opening go to that
            ' family instead of the search.
            harness.Shell.RootWorkItem.Items.Add(ShellHarness.NorthFamily, "FamilyID")
            harness.Shell.RootWorkItem.Items.Add(7L, "EUID")
            harness.OpenClinicServices()
            Assert.Equal(New String() {"CloseYourView", "BringToFrontFamilyAlerts", "nodeClinicServicesFoodsEBTOnlyAuditTrail"}, harness.Topics)
            Assert.Same(harness.Node("nodeClinicServicesFoodsEBTOnlyAuditTrail"), harness.Tree.SelectedNode)
            ' The pending ID is consumed, so the next open shows Simple search again.
            Assert.False(harness.Shell.RootWorkItem.Items.Contains("FamilyID"))
            harness.Topics.Clear()
            harness.OpenClinicServices()
            Assert.Equal("nodeClinicServicesSearchSimple", harness.Topics.First())
        End Using
    End Sub

    <Fact>
    Public Sub TransferOpensTheTransferScreenOnlyForAFamilyFound()
        Using harness As New ShellHarness()
            harness.Start()
            harness.OpenClinicServices()
            ' An ID that matches no family must not open the transfer screen.
            harness.Publish("Set Transfer Family Search ID", New EventArgs(Of Guid)(Guid.NewGuid()))
            Assert.DoesNotContain("nodeClinicServicesActivityTransferFamily", harness.Topics)
            ' Another family loaded is not the one asked for.
            harness.DataModule.GetBenefitFamily(ShellHarness.NorthFamily)
            harness.Publish("Set Transfer Family Search ID", New EventArgs(Of Guid)(ShellHarness.RiverFamily))
            ' The transfer family is loaded with transfer-only access.
            Assert.True(harness.DataModule.HasAccessOnlyToTransferFamily)
            Assert.Contains("nodeClinicServicesActivityTransferFamily", harness.Topics)
            Assert.Same(harness.Node("nodeClinicServicesActivityTransferFamily"), harness.Tree.SelectedNode)
            ' The Activity menu is left unmarked so its transfer screen stays reachable.
            Assert.False(harness.NoAccess("nodeClinicServicesActivity"))
        End Using
    End Sub

    <Fact>
    Public Sub SelectsNodesOnRequest()
        Using harness As New ShellHarness()
            harness.Start()
            harness.OpenClinicServices()
            ' Each Select… topic moves the tree selection to its fixed node, whatever is selected
            ' at that moment.
            harness.Publish("SelectAddressNode", System.EventArgs.Empty)
            Assert.Same(harness.Node("nodeClinicServicesFamilyIntakeContactAddress"), harness.Tree.SelectedNode)
            harness.Publish("SelectFamilyNode", System.EventArgs.Empty)
            Assert.Same(harness.Node("nodeClinicServicesFamilyIntakeFamily"), harness.Tree.SelectedNode)
            harness.Publish("SelectSearchNode", System.EventArgs.Empty)
            Assert.Same(harness.Node("nodeClinicServicesSearchSimple"), harness.Tree.SelectedNode)
            ' SetCursor works through Application.UseWaitCursor, so the wait cursor is turned on
            ' and off for the whole application.
            harness.Navigation.SetCursor(Cursors.WaitCursor)
            Assert.True(Application.UseWaitCursor)
            harness.Navigation.SetCursor(Cursors.Default)
            Assert.False(Application.UseWaitCursor)
        End Using
    End Sub

    <Fact>
    Public Sub ReopeningAdjustsTheTreeToChangedParameters()
        Using harness As New ShellHarness()
            harness.Start()
            harness.OpenClinicServices()
            ' The parameters change after the first open, and opening again must rebuild the
            ' optional items from the new values.
            harness.SetParameter("ClinicServices.UseFarmersMarket", "NO")
            harness.SetParameter("System.UseEmergencyPreparedness", "YES")
            harness.SetParameter("ClinicServices.UseVoterRegistration", "NO")
            harness.OpenClinicServices()
            ' Farmers' market off removes FMNP, and emergency preparedness adds Manual FIs at the
            ' end.
            Assert.Equal(New String() {"Food Package", "Issuance Summary", "Returned Formula", "Food Benefits", "FI History", "Manual FIs"}, Names(harness.Node("nodeClinicServicesFoodsPaperOnly").Nodes))
            ' Node returns Nothing for a node that is no longer in the tree.
            Assert.Null(harness.Node("nodeClinicServicesFamilyIntakeVoterRegistration"))
            harness.SetParameter("ClinicServices.UseFarmersMarket", "YES")
            harness.SetParameter("ClinicServices.UseVoterRegistration", "YES")
            harness.OpenClinicServices()
            ' FMNP comes back in its usual place, before Manual FIs.
            Assert.Equal(New String() {"Food Package", "Issuance Summary", "Returned Formula", "Food Benefits", "FI History", "FMNP", "Manual FIs"}, Names(harness.Node("nodeClinicServicesFoodsPaperOnly").Nodes))
            ' Voter registration is reinserted at index 5 of Family/Intake, not appended at the
            ' end.
            Assert.Equal(5, harness.Node("nodeClinicServicesFamilyIntakeVoterRegistration").Index)
        End Using
    End Sub

    ''' <summary>
    ''' A screen that fails to open.
    ''' </summary>
    Public Class FailingScreen
        ''' <summary>
        ''' Subscribes to the Advanced search topic, so selecting that node runs Open and throws.
        ''' </summary>
        <EventSubscription("nodeClinicServicesSearchAdvanced")>
        Public Sub Open()
            Throw New InvalidOperationException("screen failed")
        End Sub
    End Class

    <Fact>
    Public Sub AFailingScreenLoadIsLoggedAndRethrown()
        Using harness As New ShellHarness()
            harness.Start()
            harness.OpenClinicServices()
            ' Adding the instance to the root work item is what registers its subscription with
            ' the event broker.
            harness.Shell.RootWorkItem.Items.Add(New FailingScreen())
            ' Going back one second allows for coarse file timestamps, so the log written during
            ' the click still counts as new.
            Dim started As DateTime = DateTime.Now.AddSeconds(-1)
            ' The event broker wraps the subscriber's exception in EventTopicException, and the
            ' test expects the click to let it through after logging.
            Dim thrown = Assert.Throws(Of EventTopicException)(Sub() harness.Click("nodeClinicServicesSearchAdvanced"))
            Assert.Equal("screen failed", thrown.Exceptions.Single().Message)
            ' Where "\" is no path separator the log lands beside the folder, named with the whole path.
            Dim log As String = IO.Directory.GetFiles(".").Concat(IO.Directory.GetFiles("c:\TALMEBEXLog")).Single(Function(f) f.Contains("TALMEBEXLog") AndAlso IO.File.GetLastWriteTime(f) >= started)
            Dim text As String = IO.File.ReadAllText(log)
            ' Deleting the log keeps a later run from matching two files.
            IO.File.Delete(log)
            ' The log opens with the outer exception at level 0 and lists the screen's own
            ' exception at level 1.
            Assert.StartsWith("Level 0 ", text)
            Assert.Contains("Level 1 screen failed", text)
        End Using
    End Sub

End Class
