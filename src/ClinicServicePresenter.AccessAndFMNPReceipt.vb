' Presenter logic for the clinic services screens: moving to a family picked from a recent-family
' menu item or to the simple search screen, raising food benefit alert events, looking up
' permissions through the security service, picking the current income guideline amount, and
' printing the Farmers' Market Nutrition Program check receipt. Printing runs through the
' _printDocument handlers in a fixed order: BeginPrint resets _curr, _printedRows and NewPage,
' QueryPageSettings sets the margins, and PrintPage runs once per page while it sets HasMorePages.
' PrintPage and GetTotalPages count receipt rows by nearly the same participant filter. The header
' and footer images appear only after GetUIOutputImages has filled _headerImage and _footerImage.
Imports Microsoft.VisualBasic
Imports System
Imports System.Windows.Forms
Imports Microsoft.Practices.CompositeUI

Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.IncomeGuidelineController.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.UIOutputImageController.Interface
Imports TALMEBEX.UIOutputImageController.Interface.BusinessEntities
Imports System.Drawing
Partial Public MustInherit Class ClinicServicePresenter(Of TView)
    Inherits Infrastructure.Interface.Presenter(Of TView)

#Region " Events "
#End Region

#Region " Methods "
    ''' <summary>
    ''' The sender must be a ToolStripItem. Its Text starts with the numeric family id before a "-",
    ''' and its Tag holds three comma-separated GUIDs: benefit family, local agency and clinic.
    ''' Access is checked first at the family's own agency and clinic. If that fails, the user's
    ''' update level at their login agency and clinic decides whether a transfer can be offered.
    ''' </summary>
    Protected Sub RecentFamily(ByVal sender As Object)
        ' Check to see if we can change the area.
        Dim eCancel As New Infrastructure.Interface.EventArgs(Of String, Boolean)("nodeClinicServicesNewFamily", True)
        ' Handlers can veto the move by setting Second to False. Starting it at True means the
        ' move goes ahead unless a handler vetoes it.
        OnChangingCSUIArea(Me, eCancel)
        ' If not then just leave.
        If Not eCancel.Second Then
            Return
        End If
        Dim toolStripItem As ToolStripItem = DirectCast(sender, ToolStripItem)
        ' Example: the Text "12345 - Smith" splits to "12345 " and " Smith", and the trimmed first
        ' part parses to 12345. A blank or non-numeric first part leaves ffFamilyId at 0.
        Dim parts() As String = toolStripItem.Text.Split(New Char() {"-"c})
        Dim ffFamilyId As Integer = 0
        If (parts IsNot Nothing) AndAlso (parts.GetLength(0) > 0) AndAlso (Not String.IsNullOrWhiteSpace(parts(0))) AndAlso (Not Integer.TryParse(parts(0).Trim(), ffFamilyId)) Then
            ffFamilyId = 0
        End If
        'send benefit family id and local agency and clinic id
        parts = toolStripItem.Tag.ToString.Split(New Char() {","c})
        ' New Guid throws if a Tag part is not a GUID. A Tag with fewer than three parts throws
        ' when it is indexed.
        Dim benefitFamilyId As Guid = New Guid(parts(0))
        Dim localAgencyId As Guid = New Guid(parts(1))
        Dim clinicId As Guid = New Guid(parts(2))
        Dim unitAccess As IUnitAccess = Me.GetAccess("IN Family", localAgencyId, clinicId)
        If unitAccess IsNot Nothing AndAlso unitAccess.CanAccess Then
            ' The current menu items are removed before the event so that the view loaded next can
            ' add its own.
            Me.RemoveMenuItems()
            RaiseEvent SendSearchResultID(Me, New Infrastructure.Interface.EventArgs(Of Guid, Integer)(benefitFamilyId, ffFamilyId))
            Me.OnCloseView(False)
        Else
            Dim loginService As LoginController.Interface.Services.ILoginService = Me.WorkItem.Services.Get(Of LoginController.Interface.Services.ILoginService)(True)
            Dim transferOffered = False
            If loginService IsNot Nothing Then
                Dim loginAgencyId As Guid = loginService.GetUserApplicationSetting().LAID
                Dim loginClinicId As Guid = loginService.GetUserApplicationSetting().ClinicID
                ' This second check uses the logged-in user's own agency and clinic, not the
                ' family's. Any update level other than None there allows a transfer prompt.
                unitAccess = Me.GetAccess("IN Family", loginAgencyId, loginClinicId)
                If unitAccess IsNot Nothing AndAlso unitAccess.UpdateLevel <> Infrastructure.Interface.Level.None Then
                    transferOffered = True
                    ' If the user answers No, the view stays open. Because transferOffered is
                    ' already True, no second message follows.
                    Dim result = MessageBox.Show("You do not have an update permission to this family, would you like to perform a transfer?", "Question", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

                    If result.Equals(System.Windows.Forms.DialogResult.Yes) Then
                        Me.RemoveMenuItems()
                        RaiseEvent SetTransferFamily(Me, New Infrastructure.Interface.EventArgs(Of Guid)(benefitFamilyId))
                        Me.OnCloseView(False)
                    End If
                End If
            End If
            ' The general denial is shown only when no transfer prompt was shown.
            If Not transferOffered Then
                MessageBox.Show("You do not have permissions to this Benefit Family")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Nothing happens when ViewForm is Nothing or is already the simple search form.
    ''' </summary>
    Protected Sub Find()
        ' Are we on the simple search screen already?
        If ViewForm IsNot Nothing AndAlso ViewForm.Name <> "SimpleSearch" Then
            ' Check to see if we can change the area.
            Dim eCancel As New Infrastructure.Interface.EventArgs(Of String, Boolean)("nodeClinicServicesSearchSimple", True)
            OnChangingCSUIArea(Me, eCancel)
            ' If not then just leave.
            If Not eCancel.Second Then
                Return
            End If
            ' Order matters: the old menu items are cleared, the search menu is loaded, the tree
            ' node is selected, and only then is this view closed.
            Me.RemoveMenuItems()
            ' Load menu items for the simple search.
            RaiseEvent LoadSearchSimple(Me, New System.EventArgs())

            ' Need to select the node that shows we're on the simple search form.
            RaiseEvent SelectSearchNode(Me, New System.EventArgs())

            OnCloseView(False)
        End If
    End Sub
    ''' <summary>
    ''' Only raises the event. Whoever handles it decides whether the toolbar is already visible.
    ''' </summary>
    Public Sub AddFoodBenefitsAlerts()
        ' Display Food Benefits Alert toolbar if it's not already visible.
        RaiseEvent LoadFoodBenefitsAlerts(Me, New System.EventArgs())
    End Sub
    Public Sub ShowFoodBenefitsAlerts(ByVal alerts As ClientList(Of ClinicServicesDataModule.Interface.BusinessEntities.Custom.Alert))
        RaiseEvent SendFoodBenefitsAlerts(Me, New Infrastructure.Interface.EventArgs(Of ClientList(Of ClinicServicesDataModule.Interface.BusinessEntities.Custom.Alert))(alerts))
    End Sub
    ''' <summary>
    ''' Sends an empty list, so the toolbar stays but shows no alerts. HideFoodBenefitAlerts removes
    ''' the toolbar instead.
    ''' </summary>
    Public Sub ClearFoodBenefitsAlerts()
        ' Clear any existing Food Benefits Alerts from the toolbar.
        Dim noAlerts As New ClientList(Of ClinicServicesDataModule.Interface.BusinessEntities.Custom.Alert)()
        ShowFoodBenefitsAlerts(noAlerts)
    End Sub
    Public Sub HideFoodBenefitAlerts()
        RaiseEvent RemoveFoodBenefitsAlerts(Me, New System.EventArgs)
    End Sub
    ''' <summary>
    ''' This method and the two that follow each query the security service under the "CS"
    ''' application code for the named unit.
    ''' </summary>
    Public Function GetUpdatePermissionLevel(ByVal unitName As String) As Infrastructure.Interface.Level
        Dim securityService As SecurityController.Interface.Services.ISecurityService = Me.WorkItem.Services.Get(Of SecurityController.Interface.Services.ISecurityService)(True)
        Return securityService.GetUpdatePermissionLevel("CS", unitName)
    End Function
    Public Function GetViewPermissionLevel(ByVal unitName As String) As Infrastructure.Interface.Level
        Dim securityService As SecurityController.Interface.Services.ISecurityService = Me.WorkItem.Services.Get(Of SecurityController.Interface.Services.ISecurityService)(True)
        Return securityService.GetViewPermissionLevel("CS", unitName)
    End Function
    Public Function GetExecutePermissionLevel(ByVal unitName As String) As Infrastructure.Interface.Level
        Dim securityService As SecurityController.Interface.Services.ISecurityService = Me.WorkItem.Services.Get(Of SecurityController.Interface.Services.ISecurityService)(True)
        Return securityService.GetExecutePermissionLevel("CS", unitName)
    End Function
    ''' <summary>
    ''' Queries the execute permission level. UserCanAccessFamily uses this value to decide the
    ''' investigator rule.
    ''' </summary>
    Public Function GetSecurityLevel(ByVal unitName As String) As Infrastructure.Interface.Level
        Dim securityService As SecurityController.Interface.Services.ISecurityService = Me.WorkItem.Services.Get(Of SecurityController.Interface.Services.ISecurityService)(True)
        Return securityService.GetExecutePermissionLevel("CS", unitName)
    End Function
    ''' <summary>
    ''' Uses the agency and clinic of the benefit family currently loaded in the data module. A
    ''' family must be loaded before this is called.
    ''' </summary>
    Public Function GetAccess(ByVal unitName As String) As Infrastructure.Interface.IUnitAccess
        Dim dataModule As ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService = Me.WorkItem.Services.Get(Of ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService)()
        Return GetAccess(unitName, dataModule.BenefitFamily.LocalAgencyId, dataModule.BenefitFamily.ClinicId)
    End Function
    ''' <summary>
    ''' Overload for the numeric agency (Short) and clinic (Integer) ids. UserCanAccessFamily and
    ''' UserCanAccessTransferFamily reach the security service through this one.
    ''' </summary>
    Public Function GetAccess(ByVal unitName As String, ByVal FFLocalAgencyId As Nullable(Of Short), ByVal FFClinicId As Nullable(Of Integer)) As Infrastructure.Interface.IUnitAccess
        Dim securityService As SecurityController.Interface.Services.ISecurityService = Me.WorkItem.Services.Get(Of SecurityController.Interface.Services.ISecurityService)(True)
        Return securityService.GetUnitPermission("CS", unitName, FFLocalAgencyId, FFClinicId)
    End Function
    Public Function GetAccess(ByVal unitName As String, ByVal localAgencyId As Guid, ByVal clinicId As Guid) As Infrastructure.Interface.IUnitAccess
        Dim securityService As SecurityController.Interface.Services.ISecurityService = Me.WorkItem.Services.Get(Of SecurityController.Interface.Services.ISecurityService)(True)
        Return securityService.GetUnitPermission("CS", unitName, localAgencyId, clinicId)
    End Function
    ''' <summary>
    ''' Passes dataDate to a GetUnitPermission signature that takes a date and no "CS" code, so the
    ''' permission is evaluated for that date.
    ''' </summary>
    Public Function GetAccess(ByVal unitName As String, ByVal localAgencyId As Nullable(Of Guid), ByVal clinicId As Nullable(Of Guid), ByVal dataDate As DateTime) As Infrastructure.Interface.IUnitAccess
        Dim securityService As SecurityController.Interface.Services.ISecurityService = Me.WorkItem.Services.Get(Of SecurityController.Interface.Services.ISecurityService)(True)
        Return securityService.GetUnitPermission(unitName, dataDate, localAgencyId, clinicId)
    End Function
    Public Function GetAccess(ByVal unitName As String, ByVal localAgencyId As Nullable(Of Guid), ByVal clinicId As Nullable(Of Guid)) As Infrastructure.Interface.IUnitAccess
        Dim securityService As SecurityController.Interface.Services.ISecurityService = Me.WorkItem.Services.Get(Of SecurityController.Interface.Services.ISecurityService)(True)
        Return securityService.GetUnitPermission("CS", unitName, localAgencyId, clinicId)
    End Function
    ''' <summary>
    ''' Combines the date-based check with the loaded family's agency and clinic.
    ''' </summary>
    Public Function GetAccess(ByVal unitName As String, ByVal dataDate As DateTime) As Infrastructure.Interface.IUnitAccess
        Dim securityService As SecurityController.Interface.Services.ISecurityService = Me.WorkItem.Services.Get(Of SecurityController.Interface.Services.ISecurityService)(True)
        Dim dataModule As ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService = Me.WorkItem.Services.Get(Of ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService)()
        Return securityService.GetUnitPermission(unitName, dataDate, dataModule.BenefitFamily.LocalAgencyId, dataModule.BenefitFamily.ClinicId)
    End Function
    ''' <summary>
    ''' Makes the same security call as GetAccess(unitName), using the loaded family's agency and
    ''' clinic.
    ''' </summary>
    Public Function GetUnitPermission(ByVal unitName As String) As Infrastructure.Interface.IUnitAccess
        Dim securityService As SecurityController.Interface.Services.ISecurityService = Me.WorkItem.Services.Get(Of SecurityController.Interface.Services.ISecurityService)(True)
        Dim dataModule As ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService = Me.WorkItem.Services.Get(Of ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService)()
        Return securityService.GetUnitPermission("CS", unitName, dataModule.BenefitFamily.LocalAgencyId, dataModule.BenefitFamily.ClinicId)
    End Function
    ''' <summary>
    ''' Returns False unless both numeric ids are present and the "IN Family" unit grants access.
    ''' With access and no investigator code, the result is True. With a code, a NoPhi level allows
    ''' access. An UpdatePhi level allows it only for "LCL", and every other level denies it.
    ''' </summary>
    Public Function UserCanAccessFamily(ByVal benefitFamilyId As Guid, ByVal FFLocalAgencyId As Nullable(Of Integer), ByVal FFClinicId As Nullable(Of Integer), ByVal investigatorCode As String) As Boolean
        Dim unitAccess As Infrastructure.Interface.IUnitAccess = Nothing
        If (FFClinicId.HasValue AndAlso FFLocalAgencyId.HasValue) Then
            ' CShort throws an OverflowException when the agency id is outside the Short range.
            unitAccess = GetAccess("IN Family", New Nullable(Of Short)(CShort(FFLocalAgencyId.Value)), New Nullable(Of Integer)(FFClinicId.Value))
        End If
        If unitAccess IsNot Nothing AndAlso unitAccess.CanAccess Then
            If Not String.IsNullOrWhiteSpace(investigatorCode) Then
                Dim result = GetSecurityLevel("IN - Family Investigator")
                Select Case result
                    Case Level.UpdatePhi
                        ' Update PHI.  You must be a primary investigator.
                        If investigatorCode.Trim().ToUpper() = "LCL" Then
                            Return True
                        End If
                    Case Level.NoPhi
                        Return True
                End Select
            Else
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Returns False when either id is missing; otherwise it returns whether "AC Transfer Family"
    ''' grants access.
    ''' </summary>
    Public Function UserCanAccessTransferFamily(ByVal FFLocalAgencyId As Nullable(Of Integer), ByVal FFClinicId As Nullable(Of Integer)) As Boolean
        Dim unitAccess As Infrastructure.Interface.IUnitAccess = Nothing
        Dim bStatus As Boolean = False
        If (FFClinicId.HasValue) AndAlso (FFLocalAgencyId.HasValue) Then
            unitAccess = GetAccess("AC Transfer Family", New Nullable(Of Short)(CShort(FFLocalAgencyId.Value)), New Nullable(Of Integer)(FFClinicId.Value))
            bStatus = unitAccess IsNot Nothing AndAlso unitAccess.CanAccess
        End If
        Return bStatus
    End Function
    ''' <summary>
    ''' Keeps only the guidelines for this household size whose effective date is today or earlier,
    ''' then returns the amount from the one with the latest effective date. Period codes map as
    ''' follows: A annual, M monthly, S twice monthly, B biweekly and W weekly. A null or empty code
    ''' gives the annual amount. An unknown code, or no matching guideline, returns 0.
    ''' </summary>
    Public Function GetUSDAInc(ByVal housesizenr As Integer, ByVal determPeriodCd As String) As Decimal
        Dim allUSDAIncome As New ClientList(Of IncomeGuidelineController.Interface.BusinessEntities.cIncomeGuidelineRO)()
        Dim FinalUSDAIncome As New ClientList(Of IncomeGuidelineController.Interface.BusinessEntities.cIncomeGuidelineRO)()
        Dim USDAAmount As Decimal
        Dim activeUSDAIncome As New IncomeGuidelineController.Interface.BusinessEntities.cIncomeGuidelineRO()
        ' Trimming lets " M " match "M". The comparisons are case-sensitive, so "m" returns 0.
        If (Not String.IsNullOrEmpty(determPeriodCd)) Then determPeriodCd = determPeriodCd.Trim()
        allUSDAIncome = GetUSDAincomeguideline()
        For Each incomeGuideLine As IncomeGuidelineController.Interface.BusinessEntities.cIncomeGuidelineRO In allUSDAIncome
            If incomeGuideLine.FamilySizeQt = housesizenr Then
                ' Guidelines dated in the future are left out, so an upcoming change has no effect
                ' until its effective date.
                If incomeGuideLine.EffectiveDt.Date <= DateTime.Now.Date Then
                    FinalUSDAIncome.Add(incomeGuideLine)
                End If
            End If
        Next
        If (FinalUSDAIncome.Count > 0) Then
            ' The first match sets the starting amount. The loop below replaces it only when a
            ' later effective date is found, so on a tie the earlier entry in the list wins.
            activeUSDAIncome = FinalUSDAIncome(0)
            If (Not String.IsNullOrEmpty(determPeriodCd)) Then
                If (determPeriodCd = "A") Then USDAAmount = activeUSDAIncome.AnnualAmt
                If (determPeriodCd = "M") Then USDAAmount = activeUSDAIncome.MonthlyAmt
                If (determPeriodCd = "S") Then USDAAmount = activeUSDAIncome.TwiceMonthlyAmt
                If (determPeriodCd = "B") Then USDAAmount = activeUSDAIncome.BiWeeklyAmt
                If (determPeriodCd = "W") Then USDAAmount = activeUSDAIncome.WeeklyAmt
            Else
                USDAAmount = activeUSDAIncome.AnnualAmt
            End If
            Dim effectivedate As Date = activeUSDAIncome.EffectiveDt.DateTime
            For Each incomeGuideLine As IncomeGuidelineController.Interface.BusinessEntities.cIncomeGuidelineRO In FinalUSDAIncome
                ' Example: two size-4 entries, an older one and a newer one, both already in
                ' effect. The newer one has the later date, so its amount for the requested period
                ' is returned.
                If incomeGuideLine.EffectiveDt.Date > effectivedate Then
                    effectivedate = incomeGuideLine.EffectiveDt.DateTime
                    If (Not String.IsNullOrEmpty(determPeriodCd)) Then
                        If (determPeriodCd = "A") Then USDAAmount = incomeGuideLine.AnnualAmt
                        If (determPeriodCd = "M") Then USDAAmount = incomeGuideLine.MonthlyAmt
                        If (determPeriodCd = "S") Then USDAAmount = incomeGuideLine.TwiceMonthlyAmt
                        If (determPeriodCd = "B") Then USDAAmount = incomeGuideLine.BiWeeklyAmt
                        If (determPeriodCd = "W") Then USDAAmount = incomeGuideLine.WeeklyAmt
                    Else
                        USDAAmount = incomeGuideLine.AnnualAmt
                    End If
                End If
            Next
        End If
        Return USDAAmount
    End Function
    Public Function GetUSDAincomeguideline() As ClientList(Of IncomeGuidelineController.Interface.BusinessEntities.cIncomeGuidelineRO)
        ' Fetches the full guideline list again on every call. GetUSDAInc filters it each time.
        Return _incomeGuideline.GetIncomeGuidelines()
    End Function

    ''' <summary>
    ''' Draws one receipt page in inches. The printer calls this again for each page while
    ''' HasMorePages is True. Row progress carries over between calls in _printedRows, and the page
    ''' number carries over in _pageIndex.
    ''' </summary>
    Private Sub PrintDocument_PrintPage(ByVal sender As Object, _
       ByVal e As System.Drawing.Printing.PrintPageEventArgs) _
       Handles _printDocument.PrintPage

        Dim graphic As Graphics = e.Graphics

        ' (Re)set Text Unit to Inches
        graphic.PageUnit = GraphicsUnit.Inch

        Dim font As New System.Drawing.Font("Arial", 10, FontStyle.Regular)
        Dim fontBold11 As New System.Drawing.Font("Arial", 11, FontStyle.Bold)
        Dim headerFont As New System.Drawing.Font("Arial", 12, FontStyle.Bold)
        ' MarginBounds is in hundredths of an inch. Example: with the 65 left and 75 top margins
        ' set in QueryPageSettings, marginX is 0.65 in and marginY is 0.75 in.
        Dim marginY As Single = e.MarginBounds.Top / 100
        Dim marginX As Single = e.MarginBounds.Left / 100
        Dim imageHeight As Single = 0.75
        Dim imageWidth As Single = 0.75
        Dim headerFooterHeight As Single = 0.5
        Dim headerFooterwidth As Single = 2
        Dim topY As Single = 1
        Dim y As Single = 1
        ' This puts the page number half an inch below the bottom margin. For example, a
        ' MarginBounds height of 950 gives 9.5 + 0.5 = 10.0 in. The footer image sits 0.5 in
        ' higher, at footerImageY.
        Dim footerY As Single = (e.MarginBounds.Height / 100) + 0.5
        Dim footerX As Single = 3
        Dim footerImageY As Single = footerY - 0.5
        Dim result As New ClientList(Of ClinicServicesDataModule.Interface.BusinessEntities.cParticipant)

        If Not HeaderImage Is Nothing Then
            ' Pixel sizes are divided by 100 and treated as inches. Example: a 150 x 100 image is
            ' drawn 1.5 in wide and 1.0 in tall. Without an image, the 0.75 in defaults still
            ' offset the title.
            imageHeight = HeaderImage.Height / 100
            imageWidth = HeaderImage.Width / 100
        End If
        ' Both branches draw the same header and title, so every page carries them.
        If _pageIndex.Equals(0) Then
            y = topY
            If Not HeaderImage Is Nothing Then graphic.DrawImage(HeaderImage, marginX, marginY, imageWidth, imageHeight)
            graphic.DrawString("WIC Program-Farmers’ Market Nutrition Program Receipt", headerFont, Brushes.Black, CSng(marginX + imageWidth + 0.75), CSng(marginY + 0.3))
            y += 0.5

        Else
            y = topY
            If Not HeaderImage Is Nothing Then graphic.DrawImage(HeaderImage, marginX, marginY, imageWidth, imageHeight)
            graphic.DrawString("WIC Program-Farmers’ Market Nutrition Program Receipt", headerFont, Brushes.Black, CSng(marginX + imageWidth + 0.75), CSng(marginY + 0.3))
            y += 0.5
        End If

        Dim dataModule As ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService = Me.WorkItem.Services.Get(Of ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService)()
        ' BeginPrint resets _curr to 0. The family details, rows and signature block are drawn
        ' only while it is 0.
        If _curr.Equals(0) Then

            graphic.DrawString(dataModule.BenefitFamily.LAName & ", " & _
                                dataModule.BenefitFamily.ClinicName, fontBold11,
                                Brushes.Black, marginX + imageWidth + 0.4, y)
            y += fontBold11.GetHeight(e.Graphics)
            y += 0.5
            graphic.DrawString("Checks Issued:  " & System.DateTime.Now.ToShortDateString(), fontBold11,
                                Brushes.Black, marginX + imageWidth + 1.7, y)
            y += font.GetHeight(e.Graphics)
            y += font.GetHeight(e.Graphics)

            graphic.DrawString("Endorser: " & dataModule.BenefitFamily.EndorserFirstMiddleAndLastName,
                                headerFont, Brushes.Black, marginX, y)
            y += font.GetHeight(e.Graphics)

            graphic.DrawString("Family ID#  " & dataModule.BenefitFamily.FFFamilyID,
                                headerFont, Brushes.Black, marginX, y)


            y += font.GetHeight(e.Graphics)
            y += font.GetHeight(e.Graphics)

            ' The line is drawn in points, so inch positions are multiplied by 72. Example:
            ' marginX 0.65 gives 46.8 pt, and the line ends at 540 pt, which is 7.5 in.
            graphic.PageUnit = GraphicsUnit.Point
            graphic.DrawLine(Pens.Black, CType(marginX * 72.0, Single), CType(y * 72.0, Single), 540, CType(y * 72.0, Single))
            graphic.PageUnit = GraphicsUnit.Inch

            y += font.GetHeight(e.Graphics)
            ' The same participant list is later passed to GetTotalPages for the "Page x of y"
            ' label.
            result = dataModule.BenefitFamily.CurrentParticipants
            If (result.Count > 0) Then

                Dim row As Integer = 0
                For Each participant As ClinicServicesDataModule.Interface.BusinessEntities.cParticipant In result
                    ' A participant gets a row only if the current check book has both first and
                    ' last check numbers, was inserted today, and the check book list is not
                    ' empty.
                    If Not participant.CurrentFMCheckBook Is Nothing Then
                        If Not participant.CurrentFMCheckBook.FirstCheckNr Is Nothing Then
                            If Not participant.CurrentFMCheckBook.LastCheckNr Is Nothing Then
                                If participant.CurrentFMCheckBook.InsertDt.Date = System.DateTime.Now.Date Then
                                    If participant.CurrentFMCheckBook.FirstCheckNr IsNot Nothing And participant.CurrentFMCheckBook.LastCheckNr IsNot Nothing Then
                                        If participant.cFMCheckBookList.Count > 0 Then
                                            ' Rows printed on an earlier page are skipped.
                                            row += 1
                                            ' row counts qualifying participants from the top on
                                            ' every call, while _printedRows counts rows already
                                            ' drawn. Example: if page one drew 20 rows, the next
                                            ' call skips rows 1 to 20 and starts at row 21.
                                            If row <= _printedRows Then Continue For
                                            ' Each row advances y by two font line heights.
                                            y += font.GetHeight(e.Graphics)
                                            y += font.GetHeight(e.Graphics)
                                            ' y is in inches from the top of the page. Once the
                                            ' next row would pass this limit, the page is closed
                                            ' with its header, footer image and page number, and
                                            ' the method returns. Returning skips the
                                            ' certification and signature block, and
                                            ' HasMorePages makes the printer call PrintPage
                                            ' again for the rows still to print.
                                            If y > 9.02718 Then
                                                NewPage = True
                                                e.HasMorePages = True
                                                nPageNo += 1
                                                If NewPage Then
                                                    ' The page number is drawn before _pageIndex is
                                                    ' incremented, so the first page reads "Page 1".
                                                    graphic.DrawString("Page " & (_pageIndex + 1).ToString & " of " & GetTotalPages(result), font, Brushes.Black, CSng(marginX + 5.5), CSng(footerY))
                                                    If Not HeaderImage Is Nothing Then graphic.DrawImage(HeaderImage, marginX, marginY, imageWidth, imageHeight)
                                                    If Not FooterImage Is Nothing Then graphic.DrawImage(FooterImage, footerX, footerImageY, headerFooterwidth, headerFooterHeight)
                                                    _pageIndex += 1
                                                    Return
                                                End If
                                            Else
                                                ' When a row fits, HasMorePages is set back to
                                                ' False, so the job ends after this page unless a
                                                ' later row overflows.
                                                NewPage = False
                                                e.HasMorePages = False
                                            End If
                                            graphic.DrawString(participant.FullNameFirstNameFirst.ToString, font, Brushes.Black, marginX, y)
                                            ' The check range prints 2.5 in right of the name as
                                            ' "first-last", for example "101-110".
                                            graphic.DrawString(participant.CurrentFMCheckBook.FirstCheckNr.Value.ToString & "-" & participant.CurrentFMCheckBook.LastCheckNr.Value.ToString, font, Brushes.Black, marginX + 2.5, y)
                                            _printedRows += 1
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next
            End If

            ' The certification and signature block is reached only on the page where the
            ' remaining rows all fit.
            y += font.GetHeight(e.Graphics)
            y += font.GetHeight(e.Graphics)
            graphic.DrawString("I certify that the above FMNP checks were received.",
                                font, Brushes.Black, marginX, y)
            y += font.GetHeight(e.Graphics)
            y += font.GetHeight(e.Graphics)
            y += font.GetHeight(e.Graphics)
            y += font.GetHeight(e.Graphics)
            graphic.PageUnit = GraphicsUnit.Point
            ' The signature line runs from the left margin to 300 pt, about 4.17 in. The date line
            ' runs from marginX + 5.5 in (6.15 in, or 442.8 pt, when marginX is 0.65) to 540 pt.
            graphic.DrawLine(Pens.Black, CType(marginX * 72.0, Single), CType(y * 72.0, Single), 300, CType(y * 72.0, Single))
            graphic.PageUnit = GraphicsUnit.Inch
            graphic.DrawString("Signature of Participant/Endorser",
                                 font, Brushes.Black, marginX, y)
            graphic.PageUnit = GraphicsUnit.Point
            Dim dateLineX As Single = CSng(marginX + 5.5)
            graphic.DrawLine(Pens.Black, CType(dateLineX * 72.0, Single), CType(y * 72.0, Single), 540, CType(y * 72.0, Single))
            graphic.PageUnit = GraphicsUnit.Inch
            graphic.DrawString("Date",
                                 font, Brushes.Black, CSng(marginX + 5.5), y)

        End If
        ' This footer and page number close the final page. A page that breaks early draws its own
        ' footer before returning.
        If Not FooterImage Is Nothing Then graphic.DrawImage(FooterImage, footerX, footerImageY, headerFooterwidth, headerFooterHeight)
        graphic.DrawString("Page " & (_pageIndex + 1).ToString & " of " & GetTotalPages(result), font, Brushes.Black, CSng(marginX + 5.5), CSng(footerY))
        graphic = Nothing
    End Sub
    ''' <summary>
    ''' Counts receipt rows using the same check book tests as PrintPage and divides by 32 rows per
    ''' page, with a minimum of one page. Example: 40 rows give Ceiling(40 / 32) = 2, and 0 rows
    ''' count as 1, giving 1. No return type is declared, so the result is an Object that callers
    ''' join into text.
    ''' </summary>
    Function GetTotalPages(ByVal result As ClientList(Of ClinicServicesDataModule.Interface.BusinessEntities.cParticipant))
        'calculate the total number of pages.
        Dim rowCount As Integer = 0
        For Each participant As ClinicServicesDataModule.Interface.BusinessEntities.cParticipant In result
            If participant.cFMCheckBookList.Count > 0 Then
                If Not participant.CurrentFMCheckBook.FirstCheckNr Is Nothing Then
                    If Not participant.CurrentFMCheckBook.LastCheckNr Is Nothing Then
                        If participant.CurrentFMCheckBook.InsertDt.Date = System.DateTime.Now.Date Then
                            rowCount = rowCount + 1
                        End If
                    End If
                End If
            End If
        Next
        If rowCount.Equals(0) Then
            rowCount = 1
        End If
        Return CInt(Math.Ceiling(rowCount / 32.0))
    End Function

    ''' <summary>
    ''' Finds the first current participant with a non-empty check book list and returns the
    ''' recorded date of the last entry in that list as text. Returns an empty string when no
    ''' participant has check books.
    ''' </summary>
    Public Function Getchecksissued(ByVal dataModule As ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService) As String
        Dim strCheckIssued As String = String.Empty
        For Each participant As ClinicServicesDataModule.Interface.BusinessEntities.cParticipant In dataModule.BenefitFamily.CurrentParticipants
            If participant.cFMCheckBookList.Count > 0 Then
                strCheckIssued = participant.cFMCheckBookList(participant.cFMCheckBookList.Count - 1).RecordedDt.DateTime.ToString
                Exit For
            End If
        Next
        Return strCheckIssued
    End Function
    ''' <summary>
    ''' Resets the row and position state at the start of each print job, so a reprint starts again
    ''' from the first row.
    ''' </summary>
    Private Sub PrintDocument_BeginPrint(ByVal sender As Object, ByVal e As System.Drawing.Printing.PrintEventArgs) Handles _printDocument.BeginPrint
        _curr = 0
        _printedRows = 0
        NewPage = True
    End Sub
    ''' <summary>
    ''' Margins are in hundredths of an inch: 0.75 in top and bottom, 0.6 in right and 0.65 in left.
    ''' PrintPage reads them back through MarginBounds.
    ''' </summary>
    Private Sub PrintDocument_QueryPageSettings(sender As Object, e As System.Drawing.Printing.QueryPageSettingsEventArgs) Handles _printDocument.QueryPageSettings
        With e.PageSettings
            Dim margins As System.Drawing.Printing.Margins = .Margins
            margins.Top = 75
            margins.Bottom = 75
            margins.Right = 60
            margins.Left = 65
        End With
    End Sub
    ''' <summary>
    ''' Loads all output images. The first with type code "CLNS" becomes the header and the first
    ''' with "BRST" becomes the footer. Any exception is swallowed, so the earlier images, or none,
    ''' remain.
    ''' </summary>
    Public Sub GetUIOutputImages()

        Try
            Dim images As ClientList(Of cUIOutputImage)
            Dim service = Me.WorkItem.Services.[Get](Of UIOutputImageController.Interface.Services.IUIOutputImageService)(True)

            images = service.GetUIOutputImages()

            Dim criteria As New Hashtable()
            criteria.Add("ImageTypeCd", "CLNS")

            _headerImage = DirectCast(images.FindFirstInTheList(criteria), cUIOutputImage)
            criteria.Clear()
            criteria.Add("ImageTypeCd", "BRST")
            _footerImage = DirectCast(images.FindFirstInTheList(criteria), cUIOutputImage)
        Catch ex As Exception

        End Try

    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property HeadOfHouseHoldLabel() As String
        Get
            Dim systemParameterService As SystemParameterController.Interface.Services.ISystemParameterService = Me.WorkItem.Services.Get(Of SystemParameterController.Interface.Services.ISystemParameterService)()
            ' Returns the character value of the system parameter that holds the head-of-household
            ' label text.
            Return systemParameterService.GetSystemParameter("ClinicServices.HeadofHouseholdLabelToUse").CharacterValue
        End Get
    End Property
    Public ReadOnly Property HeaderImage() As Image
        Get
            If Not _headerImage Is Nothing Then
                ' Builds a new Image from the stored bytes on every read, so each use in PrintPage
                ' decodes it again. Returns Nothing until GetUIOutputImages has found a header.
                Return System.Drawing.Image.FromStream(New System.IO.MemoryStream(_headerImage.OutputImage))
            Else
                Return Nothing
            End If
        End Get
    End Property
    Public ReadOnly Property FooterImage() As Image
        Get
            If Not _footerImage Is Nothing Then
                ' Decoded fresh on each read, like HeaderImage. It stays Nothing when no "BRST"
                ' image was found, and PrintPage then skips the footer image.
                Return System.Drawing.Image.FromStream(New System.IO.MemoryStream(_footerImage.OutputImage))
            Else
                Return Nothing
            End If
        End Get
    End Property
#End Region
End Class
