Imports System.IO
Imports TALMEBEX.Infrastructure.Interface
''' <summary>
''' The View/Upload Unapplied Deltas screen asks the module for its handler, then shows
''' stored errors and deltas and uploads edited XML.
''' </summary>
Public Class UnappliedDeltaTests

    <Fact>
    Public Sub TheModuleHandsItsHandlerForClinicServicesOnly()
        Using harness As New ShellHarness()
            harness.Start()
            ' An area other than "CS" must leave the screen without a form, so the handler is
            ' picked per area rather than always shown.
            Assert.Null(harness.OpenDeltas("XX").Form)
            harness.OpenClinicServices()
            harness.FileItem("View/Upload Unapplied Deltas").PerformClick()
            ' Only the Clinic Services menu item is clicked here, so this ties the "CS" route to
            ' HandleCSError; no other area's handler is checked.
            Assert.IsType(Of TALMEBEX.CSViewModule.Services.HandleCSError)(harness.Deltas.Handler)
            Assert.True(harness.Deltas.Form.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub AStoredErrorShowsAsIndentedXml()
        Using harness As New ShellHarness()
            harness.Start()
            Dim screen = harness.OpenDeltas("CS")
            screen.GroupId.Text = "7002"
            ' The stored error for group 7002 is expected to hold family 1002 and to come back
            ' with two-space indentation on its own line, not as one flat string.
            screen.GetError()
            Assert.Contains(Environment.NewLine & "  <FFFamilyID>1002</FFFamilyID>", screen.Result.Text)
        End Using
    End Sub

    <Fact>
    Public Sub AStoredDeltaShowsAsXml()
        Using harness As New ShellHarness()
            harness.Start()
            Dim screen = harness.OpenDeltas("CS")
            screen.Deltas.Text = "delta-1002.gz"
            screen.ViewDelta()
            ' The delta as read back is disconnected; the upload test below checks that saving
            ' flips this.
            Assert.Contains("<Disconnected>true</Disconnected>", screen.Result.Text)
        End Using
    End Sub

    <Fact>
    Public Sub UploadingEditedXmlSavesItConnectedAndShowsTheServersMessages()
        Using harness As New ShellHarness()
            harness.Start()
            Dim screen = harness.OpenDeltas("CS")
            screen.Deltas.Text = "delta-1002.gz"
            screen.ViewDelta()
            ' Editing the family ID element from 1002 to 1003 shows the upload parses the edited
            ' text box, not the stored delta.
            screen.Result.Text = screen.Result.Text.Replace(">1002<", ">1003<")
            screen.Upload()
            ' Exactly three lines: the save summary, then the EBT and farmers' market flags.
            Assert.Equal({"Saved family 1003 (f0000000-0000-0000-0000-000000000002), connected.", "EBT: no", "Farmers' market: yes"}, screen.Result.Lines)
            ' The delta was shown with Disconnected true, yet the saved entity is connected.
            Assert.False(harness.Saved.Single().Disconnected)
        End Using
    End Sub

    <Fact>
    Public Sub UnknownGroupsAndUnreadableDeltasShowMessages()
        Using harness As New ShellHarness()
            ' Three bytes are not a valid gzip stream. The file is written before Start so it
            ' exists in the data folder when the screen starts.
            File.WriteAllBytes(Path.Combine(harness.DataPath, "broken.gz"), {1, 2, 3})
            harness.Start()
            Dim screen = harness.OpenDeltas("CS")
            screen.GroupId.Text = "7999"
            screen.GetError()
            Dim causes = screen.Result.Text.Split(";"c)
            Assert.Equal("The event with Group ID 7999 is not found for one or more of the following reasons", causes(0))
            ' The message is the heading plus six reasons, separated by semicolons, giving seven
            ' parts.
            Assert.Equal(7, causes.Length)
            screen.Deltas.Text = "broken.gz"
            screen.ViewDelta()
            Assert.Equal("Unable to deserialize the data in delta and display", screen.Result.Text)
        End Using
    End Sub

    <Fact>
    Public Sub UploadTakesEbtAndFarmersMarketFromParametersAndRejectsBadXml()
        Using harness As New ShellHarness()
            ' Parameters are set before Start so the handler sees them when the shell starts.
            harness.SetParameter("System.FoodBenefitDeliveryMethod", "EBT")
            harness.SetParameter("ClinicServices.UseFarmersMarket", "NO")
            harness.Start()
            Dim screen = harness.OpenDeltas("CS")
            screen.GroupId.Text = "7001"
            screen.GetError()
            screen.Upload()
            ' Skip(1) drops the save summary line, whose family and ID depend on group 7001's
            ' data.
            Assert.Equal({"EBT: yes", "Farmers' market: no"}, screen.Result.Lines.Skip(1))
            screen.Result.Text = "<Family />"
            ' XML the handler cannot use throws instead of showing a message.
            Assert.ThrowsAny(Of Exception)(Sub() screen.Upload())
        End Using
    End Sub

End Class

Partial Public Class ShellHarness
    Public ReadOnly Property Deltas As UnappliedDeltasScreen
        Get
            Return CType(Shell.RootWorkItem.Items("UnappliedDeltas"), UnappliedDeltasScreen)
        End Get
    End Property

    ''' <summary>
    ''' Publishes the topic of an area's View/Upload Unapplied Deltas menu item and returns the screen.
    ''' </summary>
    Public Function OpenDeltas(ByVal area As String) As UnappliedDeltasScreen
        Publish("ViewUploadDataFromErrorAndUnappliedDelta", New EventArgs(Of String)(area))
        Return Deltas
    End Function

    Public ReadOnly Property Saved As List(Of TALMEBEX.Services.ClinicServices.BusinessObjects.BenefitFamilyDatasetEntity)
        Get
            ' CType fails with an InvalidCastException if a proxy other than the harness's own is
            ' registered.
            Return CType(Shell.RootWorkItem.Services.Get(Of TALMEBEX.ClinicProxyService.IClinicProxyService)(), ShellServices.ClinicProxyService).Saved
        End Get
    End Property
End Class
