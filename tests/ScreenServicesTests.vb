Imports System.IO
Imports System.Xml.Linq
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.EnterpriseLibrary.Validation
Imports TALMEBEX.CSViewModule
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.Infrastructure.Interface.Constants
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.SecurityController.Interface.Services

''' <summary>
''' A Clinic Services screen as other modules build one: it calls the base's protected members and
''' reads back the printout menu, messages and HIE data the module publishes.
''' </summary>
Public Class ScreenPresenter
    Inherits ClinicServicePresenter(Of Form)
    ''' <summary>
    ''' Mirrors the printout menu the module publishes: filled by PrintMenuUpdate and emptied by
    ''' PrintoutMenuClear, so after a family change it holds only that family's items.
    ''' </summary>
    Public ReadOnly PrintMenu As New List(Of ToolStripMenuItem)
    ''' <summary>
    ''' Holds the last list published on ShowMessages and is replaced, not merged, on each publish.
    ''' </summary>
    Public Messages As ClientList(Of cErrorMessage)
    ''' <summary>
    ''' Counts the Show HIE Data publishes.
    ''' </summary>
    Public HIEShown As Integer

    <EventSubscription("PrintMenuUpdate")>
    Public Sub OnPrintMenu(ByVal sender As Object, ByVal e As EventArgs(Of ToolStripMenuItem))
        PrintMenu.Add(e.Data)
    End Sub

    <EventSubscription("PrintoutMenuClear")>
    Public Sub OnPrintMenuClear(ByVal sender As Object, ByVal e As System.EventArgs)
        PrintMenu.Clear()
    End Sub

    <EventSubscription("ShowMessages")>
    Public Sub OnMessages(ByVal sender As Object, ByVal e As EventArgs(Of ClientList(Of cErrorMessage)))
        Messages = e.Data
    End Sub

    <EventSubscription("Show HIE Data")>
    Public Sub OnHIE(ByVal sender As Object, ByVal e As System.EventArgs)
        HIEShown += 1
    End Sub

    ''' <summary>
    ''' Single throws unless exactly one item has this exact text; the default No declines any
    ''' confirmation, and the return is the text of the box shown, if any.
    ''' </summary>
    Public Function Print(ByVal text As String, Optional ByVal answer As DialogResult = DialogResult.No) As String
        Return ShellHarness.AnswerMessageBox(answer, Sub() PrintMenu.Single(Function(m) m.Text = text).PerformClick())
    End Function

    Public Sub Capture()
        ' Calls the base's protected handler directly, as a signature pad would.
        OnRRSignatureCapture(Me, System.EventArgs.Empty)
    End Sub

    Public Function CertifyWithPrompt(ByVal participant As cParticipant, ByVal theDate As Date) As Boolean
        ' True asks the user; the test passes the participant and the date unchanged.
        Return DetermineCertificationFor11MonthOld(theDate, True, False, participant)
    End Function

    ''' <summary>
    ''' Prints the FMNP receipt from its menu item, as a printer takes it, onto a page-size bitmap;
    ''' the number of pages printed (at most 10).
    ''' </summary>
    Public Function PrintReceiptPages() As Integer
        ' Clicking the first item, the FMNP receipt, with OK dismisses the no-printer message and
        ' leaves the print document set up on the base.
        ShellHarness.AnswerMessageBox(DialogResult.OK, Sub() PrintMenu(0).PerformClick())
        Dim flags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance
        ' Reads the non-public _printDocument member declared on the base type through reflection,
        ' since the screen has no other way to reach it.
        Dim document = GetType(ClinicServicePresenter(Of Form)).GetProperty("_printDocument", flags).GetValue(Me)
        ' Invokes PrintDocument's protected OnBeginPrint and OnPrintPage so that the base's print
        ' handlers run without a printer.
        Dim raise = Sub(name As String, e As System.EventArgs) GetType(Printing.PrintDocument).GetMethod(name, flags).Invoke(document, {e})
        raise("OnBeginPrint", New Printing.PrintEventArgs())
        Dim pages As Integer
        ' An 850 by 1100 bitmap stands for the page; the margin rectangle lies inside it.
        Using page As New Bitmap(850, 1100), graphic As Graphics = Graphics.FromImage(page)
            Dim e As Printing.PrintPageEventArgs
            ' A new PrintPageEventArgs for each page, repeated while the handler sets
            ' HasMorePages, stopping at 10 so that a handler that never finishes cannot loop
            ' forever.
            Do
                e = New Printing.PrintPageEventArgs(graphic, New Rectangle(65, 75, 725, 950), New Rectangle(0, 0, 850, 1100), Nothing)
                raise("OnPrintPage", e)
                pages += 1
            Loop While e.HasMorePages AndAlso pages < 10
        End Using
        Return pages
    End Function

    Public Function Certify(ByVal age As Integer, ParamArray interviews As InterviewEvaluation()) As Boolean
        ' Uses today's date without prompting, so the result depends only on age and interviews.
        Return DetermineCertificationFor11MonthOld(Date.Today, False, False, Child(age, interviews))
    End Function

    Public Function InterviewType(ByVal age As Integer, ByVal answer As DialogResult, ParamArray interviews As InterviewEvaluation()) As String
        Dim type As Byte
        ' The box text is empty when no box appears; the result reads as the type number, a space,
        ' and that text.
        Dim text = ShellHarness.AnswerMessageBox(answer, Sub() type = DetermineInterviewType11MonthOld(Date.Today, Child(age, interviews)))
        Return type & " " & text
    End Function

    Public Function Child(ByVal age As Integer, ByVal interviews As InterviewEvaluation()) As cParticipant
        ' Age is in months: the birth date is that many months before today, and the category is
        ' always Infant.
        Dim p As New cParticipant With {.BirthDtDate = Date.Today.AddMonths(-age), .Category = "Infant"}
        ' Interviews are sorted by type into the infant and child lists; others are dropped.
        p.InfantInterviews.AddRange(interviews.OfType(Of cInterviewInfant))
        p.ChildInterviews.AddRange(interviews.OfType(Of cInterviewChild))
        Return p
    End Function

    Public Sub ShowResults(ByVal results As ValidationResults)
        DisplayErrorMessages(results)
    End Sub
End Class

Partial Public Class ShellHarness
    ''' <summary>
    ''' Starts the shell with the screen services' messages and templates and opens a screen on a family.
    ''' </summary>
    Public Function OpenScreen(ByVal family As Guid?) As ScreenPresenter
        ' Each {0} is filled by the caller's argument; only 9100 sets a MessageBoxType.
        Dim messages =
            <Messages>
                <ErrorMessage PublicErrorCd="9040" PublicErrorDc="Delete {0}?"/>
                <ErrorMessage PublicErrorCd="9042" PublicErrorDc="This family is marked Do Not Mail. Print the {0} anyway?"/>
                <ErrorMessage PublicErrorCd="9100" PublicErrorDc="{0} needs a birth date." MessageBoxType="16"/>
                <ErrorMessage PublicErrorCd="10433" PublicErrorDc="Select a participant first."/>
                <ErrorMessage PublicErrorCd="4405" PublicErrorDc="Is the infant breastfeeding? ({0})"/>
                <ErrorMessage PublicErrorCd="4406" PublicErrorDc="Is this {0} a child certification?"/>
            </Messages>
        ' The files are written into DataPath before Start so that the shell loads them on
        ' startup.
        messages.Save(Path.Combine(DataPath, "messages.xml"))
        ' Templates are listed by language code; the expected menus show which ones appear for
        ' each family.
        Dim templates =
            <Templates>
                <Template Name="Notice of Termination" CSListingCd="ENGL"/><Template Name="Notice of Termination" CSListingCd="SPAN"/>
                <Template Name="Notice of Ineligibility" CSListingCd="ENGL"/><Template Name="Notice of Waiting List" CSListingCd="SPAN"/>
                <Template Name="Release of Information" CSListingCd="BOTH"/><Template Name="Rights and Responsibilities" CSListingCd="BOTH"/>
                <Template Name="Farmers' Market Nutrition Program Receipt" CSListingCd="ENGL"/>
                <Template Name="Appointment Letter" CSListingCd="ENGL"/><Template Name="Signed Statement" CSListingCd="FREN"/>
            </Templates>
        templates.Save(Path.Combine(DataPath, "templates.xml"))
        Start()
        ' Nothing opens the screen without a family loaded.
        If family.HasValue Then DataModule.GetBenefitFamily(family.Value)
        ' AddNew builds the presenter through the work item, which wires its event subscriptions
        ' before any menu is published.
        Dim screen = Shell.RootWorkItem.Items.AddNew(Of ScreenPresenter)()
        screen.View = New Form With {.Name = "FamilyView"}
        Shell.MainWorkspace.Show(screen.View)
        ' OnViewReady runs only after the view is shown in the main workspace.
        screen.OnViewReady()
        Return screen
    End Function

    ''' <summary>
    ''' The print requests recorded so far: "template key=value …".
    ''' </summary>
    Public Function Printed() As String()
        Dim root = Shell.Data.Root("printed.xml")
        ' Returns an empty array when nothing has been printed yet.
        If root Is Nothing Then Return New String() {}
        ' Each request becomes its TemplateID followed by " key=value" for each child element, so
        ' keys appear as stored, for example "@BenefitFamilyID".
        Return root.Elements().Select(Function(r) r.@TemplateID & String.Concat(r.Elements().Select(Function(v) " " & v.@Key & "=" & v.@Value))).ToArray()
    End Function

    Public Sub SetCurrentParticipant(ByVal name As String)
        ' Casts to the concrete service because the interface does not set the current
        ' participant; a name with no match, or no family, clears it to Nothing.
        CType(DataModule, ShellServices.ClinicServicesDataModuleService).CurrentParticipant = DataModule.BenefitFamily?.AllParticipants.FirstOrDefault(Function(p) p.FullNameFirstNameFirst = name)
    End Sub
End Class

''' <summary>
''' The screen base's printouts, FMNP receipt, R&amp;R signature capture, income
''' guideline, permissions, certification, HIE and messages.
''' </summary>
Public Class ScreenServicesTests
    ''' <summary>
    ''' The participant ID expected on participant printouts and on the captured signature.
    ''' </summary>
    Private Shared ReadOnly Maria As String = "b0000000-0000-0000-0000-000000000001"

    <Fact>
    Public Sub PrintoutMenuListsTheFamilysTemplatesAndSendsEachRequest()
        Using h As New ShellHarness()
            Dim screen = h.OpenScreen(ShellHarness.NorthFamily)
            ' The menu is sorted by text; the family's language adds a suffix to some names, and
            ' Release of Information has none.
            Assert.Equal({"Farmers' Market Nutrition Program Receipt - English", "Notice of Ineligibility - English", "Notice of Termination - English", "Release of Information",
                          "Rights and Responsibilities - English"}, screen.PrintMenu.Select(Function(m) m.Text))
            screen.Print("Notice of Ineligibility - English")
            screen.Print("Notice of Termination - English")
            screen.Print("Release of Information")
            Dim north = ShellHarness.NorthFamily.ToString()
            ' Requests are recorded in click order: a family-only template, one with both family
            ' and participant, and a participant-only one.
            Assert.Equal({"4 @BenefitFamilyID=" & north, "24 @B=" & north & " @P=" & Maria, "27 @B=" & Maria}, h.Printed())
        End Using
    End Sub

    <Fact>
    Public Sub PrintoutTemplatesFollowTheFamilysLanguageTheirNamesAndFarmersMarket()
        Using h As New ShellHarness()
            ' Turning farmers' market off must remove the receipt from River family's menu.
            h.SetParameter("ClinicServices.UseFarmersMarket", "NO")
            Dim screen = h.OpenScreen(ShellHarness.RiverFamily)
            Assert.Equal({"Notice of Termination - Spanish", "Notice of Waiting List - Spanish", "Release of Information", "Rights and Responsibilities - English"},
                         screen.PrintMenu.Select(Function(m) m.Text))
            ' Loading another family on the same screen rebuilds the menu in that family's
            ' language.
            h.DataModule.GetBenefitFamily(ShellHarness.NorthFamily)
            Assert.Equal({"Notice of Ineligibility - English", "Notice of Termination - English", "Release of Information", "Rights and Responsibilities - English"},
                         screen.PrintMenu.Select(Function(m) m.Text))
        End Using
    End Sub

    <Fact>
    Public Sub DoNotMailFamiliesAreAskedFirstAndParticipantPrintoutsNeedAParticipant()
        Using h As New ShellHarness()
            Dim screen = h.OpenScreen(ShellHarness.RiverFamily)
            ' River family is marked Do Not Mail, so the first print asks and the default No
            ' records nothing.
            Assert.Equal("This family is marked Do Not Mail. Print the Notice of Waiting List anyway?", screen.Print("Notice of Waiting List - Spanish"))
            screen.Print("Notice of Waiting List - Spanish", DialogResult.Yes)
            Assert.Equal({"3 @BenefitFamilyID=" & ShellHarness.RiverFamily.ToString()}, h.Printed())
            ' Clearing the participant makes participant printouts stop with 10433.
            h.SetCurrentParticipant(Nothing)
            Assert.Equal("Select a participant first.", screen.Print("Release of Information"))
            ' Clearing Do Not Mail lets the termination notice reach the participant check instead
            ' of the mailing question.
            h.DataModule.BenefitFamily.DoNotMailIn = Nothing
            Assert.Equal("Select a participant first.", screen.Print("Notice of Termination - Spanish"))
            ' Only the accepted waiting-list notice was recorded.
            Assert.Single(h.Printed())
        End Using
    End Sub

    <Fact>
    Public Sub FMNPReceiptLoadsItsImagesAndSaysUnableToPrintWithoutAPrinter()
        Using h As New ShellHarness()
            Dim screen = h.OpenScreen(ShellHarness.NorthFamily)
            ' Without a printer the receipt shows "Unable to print." but still loads its header
            ' and footer images.
            Assert.Equal("Unable to print.", ShellHarness.AnswerMessageBox(DialogResult.OK, Sub() screen.PrintMenu(0).PerformClick()))
            Assert.Equal(New Size(75, 75), screen.HeaderImage.Size)
            Assert.Equal(New Size(200, 50), screen.FooterImage.Size)
            ' Builds the given number of participants, each with one checkbook inserted on the
            ' given date.
            Dim rows = Function(count As Integer, inserted As Date) New ClientList(Of cParticipant)(Enumerable.Range(0, count).Select(
                Function(i) New cParticipant With {.FullNameFirstNameFirst = "Child " & i, .cFMCheckBookList = New ClientList(Of FMCheckBook) From {New FMCheckBook With {.FirstCheckNr = 1, .LastCheckNr = 5, .InsertDt = inserted}}}))
            ' Worked pages: 0 rows gives 1, 32 gives 1, 33 gives 2, and 40 rows inserted yesterday
            ' give 1, so only today's checkbooks take space.
            Assert.Equal({1, 1, 2, 1}, {rows(0, Date.Today), rows(32, Date.Today), rows(33, Date.Today), rows(40, Date.Today.AddDays(-1))}.Select(Function(r) CInt(screen.GetTotalPages(r))))
            ' Rows that overflow a page go on the next one, and the receipt prints without its images too.
            h.DataModule.BenefitFamily.AllParticipants.AddRange(rows(40, Date.Today))
            ' Forty extra rows spill onto a second page; the upper bound stays under the loop cap
            ' of 10.
            Assert.InRange(screen.PrintReceiptPages(), 2, 9)
            ' Emptying the image file makes the second print run without header and footer images.
            h.Edit("outputimages.xml", Sub(root) root.RemoveNodes())
            Assert.InRange(screen.PrintReceiptPages(), 2, 9)
        End Using
    End Sub

    <Fact>
    Public Sub RRSignatureCaptureLinksTheSignatureToTheCertificationsAndSavesTheFamily()
        Using h As New ShellHarness()
            Dim screen = h.OpenScreen(ShellHarness.NorthFamily)
            Dim family = h.DataModule.BenefitFamily
            screen.Capture()
            ' The newly captured signature is the last one in the family's list.
            Dim signature = family.cSignatureImageList.Last()
            Assert.Equal("I have read and understand my rights and responsibilities. Signed for: Maria Lopez, Leo Lopez", signature.UserText)
            ' One existing signature stays and one is moved to the deleted list, so the family
            ' ends with the old one plus the new one.
            Assert.Equal({"51000000-0000-0000-0000-000000000001", signature.ID.ToString()}, family.cSignatureImageList.Select(Function(s) s.ID.ToString()))
            Assert.Equal("51000000-0000-0000-0000-000000000002", family.cSignatureImageDeletedList.Single().ID.ToString())
            Assert.Equal(New Guid(Maria), signature.FMem_ID)
            ' The signature is filed under the head of household with the logged-in staff ID.
            Assert.Equal(screen.HeadOfHouseHoldLabel, signature.PersonType)
            Assert.Equal(h.Shell.Login.GetStfpID(), signature.InsertStfpId)
            ' Reloading from storage proves the family was saved, with every participant's latest
            ' certification pointing to the new signature.
            h.DataModule.GetBenefitFamily(ShellHarness.NorthFamily)
            Assert.All(h.DataModule.BenefitFamily.AllParticipants, Sub(p) Assert.Equal(signature.ID, p.LatestCertification.SI_ID))
        End Using
        ' A pad text that no known prompt begins with names no participant, and the signature is still saved.
        Using h As New ShellHarness()
            ' Adds a French RTS prompt so that the family's output language picks a pad text from
            ' the prompts file.
            h.Edit("prompts.xml", Sub(root) root.Add(<Prompt ID="5e000000-0000-0000-0000-000000000003" SignatureType="RTS" LanguageCd="FREN" DisplayText="Lu et compris. Signe pour : {0}"/>))
            Dim screen = h.OpenScreen(ShellHarness.NorthFamily)
            h.DataModule.BenefitFamily.OutputLanguageCd = "FREN"
            screen.Capture()
            h.DataModule.GetBenefitFamily(ShellHarness.NorthFamily)
            Assert.Contains("Lu et compris. Signe pour : Maria Lopez, Leo Lopez", h.DataModule.BenefitFamily.cSignatureImageList.Select(Function(s) s.UserText))
        End Using
    End Sub

    <Fact>
    Public Sub AFailedCaptureRestoresTheSignaturesSetAside()
        Using h As New ShellHarness()
            Dim screen = h.OpenScreen(ShellHarness.RiverFamily)
            Dim family = h.DataModule.BenefitFamily
            screen.Capture()
            ' The capture for River family fails, and both signatures come back to the list in
            ' their order.
            Assert.Equal({"51000000-0000-0000-0000-000000000003", "51000000-0000-0000-0000-000000000004"}, family.cSignatureImageList.Select(Function(s) s.ID.ToString()))
            ' Nothing stays set aside in the deleted list.
            Assert.Empty(family.cSignatureImageDeletedList)
        End Using
    End Sub

    <Fact>
    Public Sub CheckIncomeGuidelinesAnswersTheLimitInForceForThePeriodCode()
        Using h As New ShellHarness()
            ' Household size 4 from 400 days ago, today and tomorrow; size 2 from a month ago.
            Dim line = Function(size As Integer, days As Integer, a As Integer) <IncomeGuideline FamilySizeQt=<%= size %> EffectiveDt=<%= Date.Today.AddDays(days).ToString("yyyy-MM-dd") %>
                           AnnualAmt=<%= a %> MonthlyAmt=<%= a \ 12 %> TwiceMonthlyAmt=<%= a \ 24 %> BiWeeklyAmt=<%= a \ 26 %> WeeklyAmt=<%= a \ 52 %>/>
            ' Size 4 has a superseded row, the row in force today and a future row.
            Dim root = <IncomeGuidelines><%= line(4, -400, 52000) %><%= line(4, 0, 62400) %><%= line(4, 1, 99999) %><%= line(2, -30, 31200) %></IncomeGuidelines>
            root.Save(Path.Combine(h.DataPath, "incomeguidelines.xml"))
            Dim screen = h.OpenScreen(Nothing)
            ' The household size and period code go in, and the handler writes the limit into the
            ' third value.
            Dim e As New EventArgs(Of Integer, String, Decimal)(4, "M", 0)
            h.Publish("CheckIncomeGuidelines", e)
            ' 5200 is today's 62400 divided by 12, so tomorrow's row is not yet in force and the
            ' old row is superseded.
            Assert.Equal(5200D, e.Third)
            ' Codes A, M, S, B and W pick the annual, monthly, twice-monthly, biweekly and weekly
            ' amounts; a blank or Nothing code falls back to annual, and an unknown code gives 0.
            Assert.Equal({62400D, 5200D, 2600D, 2400D, 1200D, 62400D, 62400D, 0D}, {"A", "M", "S", "B", "W", " ", Nothing, "X"}.Select(Function(c) screen.GetUSDAInc(4, c)))
            Assert.Equal(31200D, screen.GetUSDAInc(2, "A"))
            ' A household size with no row gives 0.
            Assert.Equal(0D, screen.GetUSDAInc(3, "A"))
        End Using
    End Sub

    <Fact>
    Public Sub PermissionHelpersAnswerFromTheUsersUnitPermissions()
        Using h As New ShellHarness()
            ' Adds a unit that took effect a week ago, so that dated access can be checked against
            ' its effective date.
            h.Edit("security.xml", Sub(root) root.Add(<Unit Unit="CT Termination" ClinicId="c1000000-0000-0000-0000-000000000001" CanEdit="true" EffectiveDt=<%= Date.Today.AddDays(-7).ToString("yyyy-MM-dd") %>/>))
            Dim screen = h.OpenScreen(ShellHarness.NorthFamily)
            Assert.True(screen.GetAccess("IN Family").CanEdit)
            Assert.True(screen.GetUnitPermission("MN Document Scan").CanView)
            ' The extra arguments must match: 10 and 1 pass, 20 and 3 fail.
            Assert.True(screen.GetAccess("IN Family", 10S, 1).CanAccess)
            Assert.False(screen.GetAccess("IN Family", 20S, 3).CanAccess)
            Assert.True(screen.GetAccess("CT Termination", Date.Today).CanAccess)
            ' A date eight days ago is before the effective date, so access is refused.
            Assert.False(screen.GetAccess("CT Termination", Date.Today.AddDays(-8)).CanAccess)
            Assert.Equal({Level.UpdatePhi, Level.UpdatePhi, Level.UpdatePhi}, {screen.GetUpdatePermissionLevel("IN Family"), screen.GetViewPermissionLevel("IN Family"), screen.GetExecutePermissionLevel("SR Waiting List Search")})
            Assert.True(screen.UserCanAccessTransferFamily(10, 1))
            Assert.False(screen.UserCanAccessTransferFamily(20, 3))
            ' Nothing as the first value refuses access.
            Assert.False(screen.UserCanAccessTransferFamily(Nothing, 1))
        End Using
    End Sub

    <Fact>
    Public Sub FamilyInvestigatorsNeedTheirLevelAndThePrimaryCode()
        Using h As New ShellHarness()
            Dim screen = h.OpenScreen(Nothing)
            ' Replaces the investigator unit with the given execute level and resets the security
            ' service, whose answers would otherwise not reflect the edit.
            Dim access = Function(level As String, code As String)
                             h.Edit("security.xml", Sub(root)
                                                        root.Elements().Where(Function(e) e.@Unit = "IN - Family Investigator").Remove()
                                                        root.Add(<Unit Unit="IN - Family Investigator" CanExecute="true" ExecuteLevel=<%= level %>/>)
                                                    End Sub)
                             h.Shell.RootWorkItem.Services.Get(Of ISecurityService)().ResetSecurity()
                             ' The family ID is Guid.Empty; only the level and the primary code
                             ' vary.
                             Return screen.UserCanAccessFamily(Guid.Empty, 10, 1, code)
                         End Function
            ' Expected: UpdatePhi passes with the padded lowercase local code but not with OTH;
            ' NoPhi passes with OTH; None fails with LCL and passes with an empty code.
            Assert.Equal({True, False, True, False, True}, {access("UpdatePhi", " lcl "), access("UpdatePhi", "OTH"), access("NoPhi", "OTH"), access("None", "LCL"), access("None", "")})
            ' The same 20 and 3 values refused elsewhere are refused here too.
            Assert.False(screen.UserCanAccessFamily(Guid.Empty, 20, 3, ""))
            Assert.False(screen.UserCanAccessFamily(Guid.Empty, Nothing, 1, ""))
        End Using
    End Sub

    <Fact>
    Public Sub AnElevenMonthOldIsAskedOnceWhetherItIsAChildCertification()
        Using h As New ShellHarness()
            Dim screen = h.OpenScreen(Nothing)
            ' An 11-month-old whose last infant interview recorded breastfeeding three days ago.
            Dim infant = screen.Child(11, {New cInterviewInfant With {.BFActionCd = "BRST", .RecordedDt = Date.Today.AddDays(-3)}})
            Dim result As Boolean
            ' Yes returns True and marks the participant as a child certification.
            Assert.Equal("Is this Interview a child certification?", ShellHarness.AnswerMessageBox(DialogResult.Yes, Sub() result = screen.CertifyWithPrompt(infant, Date.Today)))
            Assert.True(result)
            Assert.True(infant.ChildCertificationIn)
            ' On the same date the stored answer is reused, so no box appears and the result stays
            ' True.
            Assert.Equal("", ShellHarness.AnswerMessageBox(DialogResult.No, Sub() result = screen.CertifyWithPrompt(infant, Date.Today)))
            Assert.True(result)
            ' A different date asks again, and No gives False.
            Assert.Equal("Is this Interview a child certification?", ShellHarness.AnswerMessageBox(DialogResult.No, Sub() result = screen.CertifyWithPrompt(infant, Date.Today.AddDays(1))))
            Assert.False(result)
        End Using
    End Sub

    <Fact>
    Public Sub ElevenMonthRulesForCertificationAndInterviewType()
        Using h As New ShellHarness()
            Dim screen = h.OpenScreen(Nothing)
            Dim term As New cInterviewInfant With {.BFActionCd = "TERM", .RecordedDt = Date.Today}
            Dim child As New cInterviewChild With {.RecordedDt = Date.Today}
            ' Expected: 10 months with a child interview is False, 12 months is True, 11 months
            ' with a child interview is True, and 11 months with no interview or an empty infant
            ' interview is False.
            Assert.Equal({False, True, True, False, False}, {screen.Certify(10, child), screen.Certify(12), screen.Certify(11, child), screen.Certify(11), screen.Certify(11, New cInterviewInfant())})
            Assert.Equal("2 ", screen.InterviewType(12, DialogResult.No))
            Assert.Equal("1 ", screen.InterviewType(10, DialogResult.No, term))
            Assert.Equal("2 ", screen.InterviewType(10, DialogResult.No, child))
            ' Type 0 comes only with Yes to the breastfeeding question, for an infant under 11
            ' months without interviews.
            Assert.Equal("0 Is the infant breastfeeding? (Interview)", screen.InterviewType(10, DialogResult.Yes))
            Assert.Equal("1 Is this Interview a child certification?", screen.InterviewType(11, DialogResult.No, term))
            ' For an 11-month-old with a termination interview the child-certification answer
            ' chooses the type: No gives 1, Yes gives 2.
            Assert.Equal("2 Is this Interview a child certification?", screen.InterviewType(11, DialogResult.Yes, term))
        End Using
    End Sub

    <Fact>
    Public Sub HIEDataComesFromTheServerForTheCurrentParticipantAndIsShown()
        Using h As New ShellHarness()
            Dim screen = h.OpenScreen(ShellHarness.NorthFamily)
            ' Returns the server's data for the current participant as XML text.
            Assert.Contains("<Observation Type=""Weight"" Date=""2026-11-20"" Value=""152 lb"" />", screen.GetParticipantHIEData())
            Dim data = Tuple.Create(New DataTable(), New DataTable(), New DataTable())
            screen.DisplayHIEData(GlobalConstants.HIEType.Anthro, data)
            Dim items = h.Shell.RootWorkItem.Items
            ' DisplayHIEData stores the type as a Byte, the data as given and a pair of dates on
            ' the root work item, and publishes Show HIE Data once.
            Assert.Equal(Of Object)(CByte(GlobalConstants.HIEType.Anthro), items("HIEType"))
            Assert.Same(data, items("HIEData"))
            Assert.Equal(Tuple.Create(#2026-11-20#, #2026-10-30#), items("HIEDate"))
            Assert.Equal(1, screen.HIEShown)
        End Using
        Using h As New ShellHarness()
            h.Edit("login.xml", Sub(root) root.SetAttributeValue("IsDisconnectedLogin", "true"))
            ' With a disconnected login no server data is fetched and the text is empty.
            Assert.Equal("", h.OpenScreen(ShellHarness.NorthFamily).GetParticipantHIEData())
        End Using
    End Sub

    <Fact>
    Public Sub HIEDatesFollowTheDataType()
        Using h As New ShellHarness()
            Dim screen = h.OpenScreen(ShellHarness.NorthFamily)
            ' Returns the first date stored for a data type; the data itself does not matter.
            Dim hieDate = Function(type As Byte) As Date
                              screen.DisplayHIEData(type, New DataTable())
                              Return CDate(h.Shell.RootWorkItem.Items("HIEDate"))
                          End Function
            ' Date.MinValue means the type has no date for this participant.
            Assert.Equal({#2027-01-20#, Date.MinValue}, {hieDate(8), hieDate(5)})
            h.SetCurrentParticipant("Leo Lopez")
            ' Changing the current participant changes which type has a date.
            Assert.Equal({#2025-06-20#, Date.MinValue}, {hieDate(6), hieDate(8)})
            h.DataModule.CurrentParticipant.BirthAnthro.WeightLBS = Nothing
            screen.DisplayHIEData(GlobalConstants.HIEType.Bloodwork, Tuple.Create(New DataTable(), New DataTable(), New DataTable()))
            ' Without a birth weight the first table of the bloodwork data is replaced with
            ' Nothing.
            Assert.Null(CType(h.Shell.RootWorkItem.Items("HIEData"), Tuple(Of DataTable, DataTable, DataTable)).Item1)
            Assert.Equal(Tuple.Create(#2026-11-28#, #2026-09-02#), h.Shell.RootWorkItem.Items("HIEDate"))
        End Using
    End Sub

    <Fact>
    Public Sub ValidationResultsBecomeTheScreensMessages()
        Using h As New ShellHarness()
            Dim screen = h.OpenScreen(Nothing)
            Dim results As New ValidationResults()
            results.AddResult(New WICValidationResult(9100, "Leo Lopez"))
            results.AddResult(New WICValidationResult(1))
            screen.ShowResults(results)
            ' Code 9100 is formatted with the name; code 1 is not in the file and gives empty
            ' text.
            Assert.Equal({"Leo Lopez needs a birth date.", ""}, screen.Messages.Select(Function(m) m.PublicErrorDc))
            ' The indexer returns the unformatted text for a code.
            Assert.Equal("{0} needs a birth date.", screen(9100))
            Dim confirmed As Boolean
            ' GetConfirmation takes the code as a string, formats it with the argument and returns
            ' True for Yes.
            Assert.Equal("Delete the note?", ShellHarness.AnswerMessageBox(DialogResult.Yes, Sub() confirmed = screen.GetConfirmation("9040", "the note")))
            Assert.True(confirmed)
            ' Clearing publishes an empty list, so Messages is empty instead of Nothing.
            screen.ClearSystemMessages()
            Assert.Empty(screen.Messages)
        End Using
    End Sub
End Class
