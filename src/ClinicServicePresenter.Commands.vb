' Handles menu and toolbar commands and broker events for the clinic services presenter, working
' on the BenefitFamily held by IClinicServicesDataModuleService. Most handlers hand off to
' presenter methods or raise a view event. The R&R signature path is longer: OnRRSignatureCapture
' moves some of the family's signature images into the deleted list, then calls CaptureSignature
' once for the whole family and once per unsigned participant. CaptureSignature sends a pad
' request and passes a good response to SaveRRSignature, which links the new image to
' certifications and saves. On a failed capture it puts the moved images back. The printing
' handlers use the shared _pageIndex and _printDocument fields, or send print requests by template
' number.
#Region " Namespaces "
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.BaseModule.ViewModule
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.SignatureCaptureController.Interface.BusinessEntities
Imports TALMEBEX.LoginController.Interface
Imports TALMEBEX.UIOutputTemplateController.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface
Imports TALMEBEX.LoginController.Interface.BusinessEntities
Imports TALMEBEX.LoginController.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports Microsoft.Practices.CompositeUI.Commands
Imports System.Windows.Forms
#End Region


Partial Public MustInherit Class ClinicServicePresenter(Of TView)
    Inherits TALMEBEX.Infrastructure.Interface.Presenter(Of TView)

#Region " Member Variables "

#End Region

#Region " Subroutines "
    <EventSubscription("CloseAdvancedSearchPopup", Thread:=ThreadOption.UserInterface)> _
    Public Sub CloseAdvancedSearchPopup(ByVal sender As Object, ByVal e As EventArgs)
        ' PrepareToSave runs before the view is closed, so it acts while the view is still open.
        Me.PrepareToSave()
        Me.OnCloseView(False)
    End Sub

    <EventSubscription("CheckIncomeGuidelines", Thread:=ThreadOption.UserInterface)> _
    Public Sub CheckIncomeGuidelines(ByVal sender As Object, ByVal e As Infrastructure.Interface.EventArgs(Of Integer, String, Decimal))
        ' The result is written back into the event args, so the code that fired the event reads
        ' e.Third once the event returns.
        e.Third = Me.GetUSDAInc(e.First, e.Second)
    End Sub

    <CommandHandler("Recent Family")> _
    Protected Sub OnRecentFamily(ByVal sender As Object, ByVal e As EventArgs)
        ' Only this command passes its sender through; the other navigation commands call their
        ' methods with no arguments.
        Me.RecentFamily(sender)
    End Sub

    <CommandHandler("Refresh")> _
    Protected Sub OnRefresh(ByVal sender As Object, ByVal e As EventArgs)
        Me.Refresh()
    End Sub

    <CommandHandler("New Family")> _
    Protected Sub OnNewFamily(ByVal sender As Object, ByVal e As EventArgs)
        Me.NewFamily()
    End Sub

    <CommandHandler("Find")> _
    Protected Sub OnFind(ByVal sender As Object, ByVal e As EventArgs)
        Me.Find()
    End Sub

    <CommandHandler("Document Scan")> _
    Protected Sub OnDocumentScan(ByVal sender As Object, ByVal e As EventArgs)
        ' The scan view opens only when CheckAndSaveForUIOutputPrompt returns True.
        If Me.CheckAndSaveForUIOutputPrompt Then
            RaiseEvent ShowDocumentScan(Me, New EventArgs)
        End If
    End Sub

    <CommandHandler("Signature History")> _
    Protected Sub OnSignatureHistory(ByVal sender As Object, ByVal e As EventArgs)
        Dim count As Integer = Me.WorkItem.Services.Get(Of TALMEBEX.ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService)().BenefitFamily.AllSignatureImages.Count
        ' A family with no signature images shows this message instead of opening the history
        ' view.
        If count <= 0 Then
            MessageBox.Show("There is no signature history available to display.", "Signature History", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            RaiseEvent ShowSignatureHistory(Me, New EventArgs)
        End If
    End Sub

    <CommandHandler("R&&R Signature Capture")> _
    Protected Sub OnRRSignatureCapture(ByVal sender As Object, ByVal e As EventArgs)

        Dim clinicDataModuleService As ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService = Me.WorkItem.Services.Get(Of ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService)()
        ' The pad prompt ids are read before the save prompt, so they are fetched even when the
        ' user cancels at the prompt.
        Dim padPromptIds As List(Of Guid) = Me.GetSignatureFromPadByType()
        If Me.CheckAndSaveForUIOutputPrompt Then
            If Not clinicDataModuleService.BenefitFamily Is Nothing Then
                For Each sig As ClinicServicesDataModule.Interface.BusinessEntities.cSignatureImage In clinicDataModuleService.BenefitFamily.cSignatureImageList
                    ' An image starts out kept. It goes to the deleted list only when its SPP_ID
                    ' is one of the pad prompt ids and no participant certification points to it
                    ' through SI_ID. Images from other pad prompts are never removed here.
                    ' SPP_ID.Value is read with no check, so each image is expected to carry an
                    ' SPP_ID.
                    Dim deleteSignature As Boolean = True
                    If padPromptIds.Contains(sig.SPP_ID.Value) Then
                        deleteSignature = False
                        'check if the SignatureImage belongs to any participant in the BenefitFamily.
                        For Each participant As cParticipant In clinicDataModuleService.BenefitFamily.AllParticipants
                            If participant.SortedCertificationList.Where(Function(cert)
                                                                             Return (cert IsNot Nothing AndAlso cert.SI_ID IsNot Nothing AndAlso (cert.SI_ID = sig.ID))
                                                                         End Function).FirstOrDefault IsNot Nothing Then
                                deleteSignature = True
                                Exit For
                            End If
                        Next
                    End If
                    If Not deleteSignature Then
                        clinicDataModuleService.BenefitFamily.cSignatureImageDeletedList.Add(sig)
                    End If
                Next
                ' Images are removed in a second loop because removing them from
                ' cSignatureImageList inside the For Each over that same list would break the
                ' enumeration.
                If clinicDataModuleService.BenefitFamily.cSignatureImageDeletedList.Count > 0 Then
                    For Each sig As ClinicServicesDataModule.Interface.BusinessEntities.cSignatureImage In clinicDataModuleService.BenefitFamily.cSignatureImageDeletedList
                        clinicDataModuleService.BenefitFamily.cSignatureImageList.Remove(sig)
                    Next
                End If

            End If
            ' Guid.Empty asks for one family-wide signature that names every active or pending
            ' participant with no signature record. The loop below then asks for one signature per
            ' participant from the True variant of that list.
            Me.CaptureSignature(Guid.Empty)
            For Each participant As cParticipant In clinicDataModuleService.BenefitFamily.GetActiveandPendingParticipantsWithNoSIRecord(True)
                Me.CaptureSignature(participant.ID)
            Next
        End If


    End Sub

    ''' <summary>
    ''' On success the response goes to SaveRRSignature. On an error or a null response, every image
    ''' in cSignatureImageDeletedList goes back into cSignatureImageList and the deleted list is
    ''' cleared, which undoes the removal done in OnRRSignatureCapture. Nothing happens when there
    ''' is no BenefitFamily.
    ''' </summary>
    Protected Sub CaptureSignature(ByVal participantId As Guid)
        Dim response As TALMEBEX.SignatureCaptureController.Interface.BusinessEntities.SignatureResponse
        Dim clinicDataModuleService As ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService = Me.WorkItem.Services.Get(Of ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService)()
        Dim activeParticipantsNotSigned As New ClientList(Of cParticipant)
        Dim request As New TALMEBEX.SignatureCaptureController.Interface.BusinessEntities.SignatureRequest
        Dim signeeNames As String = Nothing
        If Not clinicDataModuleService.BenefitFamily Is Nothing Then
            request.SignaturePadText = String.Empty
            ' The person-type list always starts with an empty entry and then the
            ' head-of-household label. "Proxy" is added only when the family has a proxy.
            If request.PersonType Is Nothing Then
                request.PersonType = New ClientList(Of String)
            Else
                request.PersonType.Clear()
            End If
            request.PersonType.Add(String.Empty)
            request.PersonType.Add(Me.HeadOfHouseHoldLabel)
            If clinicDataModuleService.BenefitFamily.Proxy IsNot Nothing Then
                request.PersonType.Add("Proxy")
            End If
            Dim SignatureLanguage As String
            ' A blank output language falls back to "ENGL"; any other code is passed to the pad as
            ' it is.
            If String.IsNullOrEmpty(clinicDataModuleService.BenefitFamily.OutputLanguageCd) Then
                'set SignatureLanguage to English
                SignatureLanguage = "ENGL"
            Else
                'set SignatureLanguage to OutPutLanguageCD
                SignatureLanguage = clinicDataModuleService.BenefitFamily.OutputLanguageCd
            End If
            request.LanguageCd = SignatureLanguage
            request.SignatureType = "RTS"
            request.Signees = clinicDataModuleService.BenefitFamily.GetSignees()


            Dim namesAndBirthDates As List(Of KeyValuePair(Of String, DateTime)) = New List(Of KeyValuePair(Of String, Date))
            If participantId.Equals(Guid.Empty) Then
                activeParticipantsNotSigned = clinicDataModuleService.BenefitFamily.GetActiveandPendingParticipantsWithNoSIRecord(False)
                If activeParticipantsNotSigned.Count >= 1 Then
                    For Each part As cParticipant In activeParticipantsNotSigned
                        ' The birth date goes through ToShortDateString and CDate, which drops the
                        ' time part. Two rows with the same name and calendar date then give equal
                        ' pairs, and the Contains check skips the second one.
                        Dim kv As New KeyValuePair(Of String, Date)(part.FullNameFirstNameFirst, CDate(part.BirthDtDate.Value.ToShortDateString()))
                        If Not namesAndBirthDates.Contains(kv) Then
                            namesAndBirthDates.Add(kv)
                        End If
                    Next
                End If

                If namesAndBirthDates.Count > 0 Then
                    ' Names are listed in order of birth date, oldest first. For example, Ann born
                    ' 2015-03-01 and Bob born 2012-07-09 give "Bob, Ann".
                    namesAndBirthDates.Sort(Function(kv1, kv2) kv1.Value.CompareTo(kv2.Value))
                End If
                For Each kv As KeyValuePair(Of String, Date) In namesAndBirthDates
                    If String.IsNullOrWhiteSpace(signeeNames) Then

                        signeeNames = kv.Key

                    Else
                        ' Names are joined with ", ". GetNameFromUserText later splits the pad
                        ' text on this separator, so the two must stay in step.
                        signeeNames = signeeNames + ", " + kv.Key
                    End If


                Next

                ' If no participant qualifies, signeeNames stays Nothing and the request carries
                ' no names.
                request.Variable = signeeNames

            Else
                ' The participant id must belong to the family; FirstOrDefault returning Nothing
                ' would make the next line throw.
                Dim individual As cParticipant = clinicDataModuleService.BenefitFamily.AllParticipants.FirstOrDefault(Function(per) per.ID = participantId)
                request.Variable = individual.FullNameFirstNameFirst

            End If
            response = Me.GetRRSignatureFromPad(request)
            If response IsNot Nothing AndAlso String.IsNullOrWhiteSpace(response.ErrorMessage) Then
                Me.SaveRRSignature(response, participantId)

            Else
                clinicDataModuleService.BenefitFamily.cSignatureImageList.AddRange(clinicDataModuleService.BenefitFamily.cSignatureImageDeletedList)
                clinicDataModuleService.BenefitFamily.cSignatureImageDeletedList.Clear()
            End If

        End If
    End Sub

    ''' <summary>
    ''' Builds one signature image from the pad response and adds it to the family's list. It then
    ''' sets SI_ID on the participants' latest and current certifications and saves the family. A
    ''' family-wide capture (Guid.Empty) finds its participants by reading names back out of the
    ''' pad's user text. A single capture uses the given id directly.
    ''' </summary>
    Public Sub SaveRRSignature(ByVal response As TALMEBEX.SignatureCaptureController.Interface.BusinessEntities.SignatureResponse, participantId As Guid)
        Dim clinicDataModuleService As ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService = Me.WorkItem.Services.Get(Of ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService)()
        Dim loginService As ILoginService = Me.WorkItem.Services.Get(Of ILoginService)(True)
        Dim sig As New cSignatureImage(clinicDataModuleService.BenefitFamily.ID)
        Dim padPromptTexts As List(Of String) = Me.GetSignatureFromPadByDisplayText()
        Dim stfpId As Guid = loginService.GetStfpID
        If Not response Is Nothing Then
            If Not response.ImageCapture Is Nothing Then
                sig.CapturedImage = response.ImageCapture
            End If
            ' CaptureDt is a local DateTimeOffset, while InsertDt is in UTC.
            sig.CaptureDt = DateTimeOffset.Now
            sig.InsertDt = DateTime.UtcNow
            sig.InsertStfpId = stfpId
            sig.NoSignatureReasonCd = response.ReasonCode
            sig.FMem_ID = response.FMemId
            sig.ProofofIdentityCd = response.ProofOfId
            ' With no family member id the image has no person type. Otherwise the type comes from
            ' GetSigneeType, using the same head-of-household label that was sent in the request.
            If response.FMemId.Equals(Nothing) OrElse response.FMemId.Equals(Guid.Empty) Then
                sig.PersonType = Nothing
            Else
                sig.PersonType = clinicDataModuleService.BenefitFamily.GetSigneeType(response.FMemId, Me.HeadOfHouseHoldLabel)
            End If


            sig.SPP_ID = response.SPP_ID
            sig.UserText = response.SignaturePadText
            clinicDataModuleService.BenefitFamily.cSignatureImageList.Add(sig)

            Dim activeParticipantList As New ClientList(Of cParticipant)
            If participantId.Equals(Guid.Empty) Then

                Dim activeParticipants As ClientList(Of cParticipant) = clinicDataModuleService.BenefitFamily.GetActiveandPendingParticipantsWithNoSIRecord(False)

                ' Only active or pending participants with no signature record whose full name
                ' appears exactly in the names parsed from the pad text are linked. A participant
                ' whose name was changed or cut off on the pad is not matched.
                Dim displayTextArray As String() = Me.GetNameFromUserText(sig.UserText, padPromptTexts)

                'Participant List From The UserText 
                activeParticipantList.AddRange(
                    activeParticipants.Where(Function(ap)
                                                 Return displayTextArray IsNot Nothing AndAlso displayTextArray.Contains(ap.FullNameFirstNameFirst)
                                             End Function
                    ).ToList()
                )
                For Each part In activeParticipantList
                    Dim latestCertification As cCertification = part.LatestCertification
                    If (Not latestCertification Is Nothing) Then
                        ' SI_ID is set only when it is empty, so a certification that already
                        ' points to another signature keeps that link.
                        If (latestCertification.SI_ID Is Nothing OrElse latestCertification.SI_ID.Equals(Guid.Empty)) Then
                            latestCertification.SI_ID = sig.ID
                        End If
                    End If
                    Dim currentCertification As cCertification = part.CurrentCertification
                    If (Not currentCertification Is Nothing) Then
                        If (currentCertification.SI_ID Is Nothing OrElse currentCertification.SI_ID.Equals(Guid.Empty)) Then
                            currentCertification.SI_ID = sig.ID
                        End If
                    End If
                Next
                ' The family was already read as non-null above, so this check always passes here.
                If Not clinicDataModuleService.BenefitFamily Is Nothing Then
                    Me.SaveBenefitFamily()
                End If
            Else
                ' As in CaptureSignature, the id must match a participant or the next line throws.
                Dim participant As cParticipant = clinicDataModuleService.BenefitFamily.AllParticipants.FirstOrDefault(Function(par) par.ID = participantId)

                Dim latestCertification As cCertification = participant.LatestCertification
                If (latestCertification IsNot Nothing) Then
                    If (latestCertification.SI_ID Is Nothing OrElse latestCertification.SI_ID.Equals(Guid.Empty)) Then
                        latestCertification.SI_ID = sig.ID
                    End If

                End If
                Dim currentCertification As cCertification = participant.CurrentCertification
                If (currentCertification IsNot Nothing) Then
                    If (currentCertification.SI_ID Is Nothing OrElse currentCertification.SI_ID.Equals(Guid.Empty)) Then
                        currentCertification.SI_ID = sig.ID
                    End If
                End If
                Me.SaveBenefitFamily()
            End If
        End If
    End Sub

    Public Function GetNameFromUserText(ByVal UserText As String, ByVal padPromptTexts As List(Of String)) As Object
        Dim participantNames As String() = Nothing
        Dim padPromptText As String = padPromptTexts.Find(Function(text) UserText.Contains(String.Format(text, "")))
        If Not String.IsNullOrWhiteSpace(padPromptText) Then
            participantNames = UserText.Trim.Substring(String.Format(padPromptText, "").Trim.Length, UserText.Trim.Length - (String.Format(padPromptText, "").Trim.Length)).Trim.Replace(", ", ",").Split(","c)
        End If

        Return participantNames
    End Function

    Protected Overrides Sub ViewUploadUnappliedData()
        ' The view event is raised with the argument "CS".
        RaiseEvent ViewUploadDataFromErrorAndUnAppliedDelta(Me, New EventArgs(Of String)("CS"))
    End Sub

    <CommandHandler("Change MICR Printer")> _
    Protected Sub OnChangeMICRPrinter(ByVal sender As Object, ByVal e As EventArgs)
        RaiseEvent ShowChangeMICRPrinter(Me, New EventArgs)
    End Sub

    <CommandHandler("ShowOverAgeAndDeceased")> _
    Protected Sub OnShowOverAgeAndDeceased(ByVal sender As Object, ByVal e As EventArgs)
        Dim errorMessages As ClientList(Of cErrorMessage) = Me.GetErrorMessages()
        ' When there are error messages, they are shown and the menu item's Checked state is
        ' flipped. The service flag and the views are left unchanged.
        If (errorMessages.Count > 0) Then
            System.Windows.Forms.MessageBox.Show(Me.GetErrorMessagesString(errorMessages), "Information", Windows.Forms.MessageBoxButtons.OK, Windows.Forms.MessageBoxIcon.Information)

            _menuItemShowOverAgeAndDeceased.Checked = Not _menuItemShowOverAgeAndDeceased.Checked
            Exit Sub
        End If
        Dim service As TALMEBEX.ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService = Me.WorkItem.Services.Get(Of TALMEBEX.ClinicServicesDataModule.Interface.Services.IClinicServicesDataModuleService)()
        '' set the over-age /deceased viewing state flag
        service.ShowingOverAgeAndDeceased = Not service.ShowingOverAgeAndDeceased
        If (service.BenefitFamily IsNot Nothing) Then
            ''Refresh the Tree view
            RaiseEvent UpdateNavigationTreeview(Me, New System.EventArgs)
            ' The header marks hidden entries only when over-age or deceased participants exist
            ' and the flag has just been set to hide them.
            UpdateFamilyHeader((service.BenefitFamily.OverAgeDeceasedExist AndAlso (Not service.ShowingOverAgeAndDeceased)), service.BenefitFamily.FosterParticipants)
        Else
            ' With no family loaded, the header is reset to no hidden entries and zero foster
            ' participants.
            UpdateFamilyHeader(False, 0)
        End If
        RaiseEvent ShowOverAgeAndDeceased(Me, New EventArgs)
    End Sub

#Region "Printing"
    <CommandHandler("FMNPReceiptPrintout")> _
    Protected Sub OnFMNPReceiptPrintout(ByVal sender As Object, ByVal e As EventArgs)

        ' Reset before the images are loaded, so each printout starts on its first page.
        _pageIndex = 0

        Me.GetUIOutputImages()
        Try
            ' Any print failure is caught and shows one generic message. The exception is not
            ' rethrown, so the command never fails outward.
            _printDocument.Print()

        Catch ex As Exception
            MessageBox.Show("Unable to print.", "Print Problem")
            ' Can handle the following types of exceptions here:
            ' Security SecurityException, UnauthorizedAccessException
            ' Argument ArgumentNullException, InvalidPrinterException
        End Try
    End Sub

    Private Function AskToRetryConnection(ByVal ex As Exception) As Microsoft.VisualBasic.MsgBoxResult
        ' MessageBox.Show returns a DialogResult, which is returned as a MsgBoxResult. The Retry
        ' and Cancel members have the same underlying values in both enums.
        Return MessageBox.Show("The workstation or application cannot communicate with the server." + vbCrLf + _
                                        "When the connectivity problem has been resolved, press Retry;" + vbCrLf + _
                                        "otherwise, press Cancel to close the application.", _
                                        "Connectivity Problem", MessageBoxButtons.RetryCancel, MessageBoxIcon.Question)
    End Function
    <CommandHandler("GeneralSignatureDocumentPrintout")> _
    Protected Sub OnGeneralSignatureDocumentPrintout(ByVal sender As Object, ByVal e As EventArgs)
        Dim clinicService As IClinicServicesDataModuleService = Me.WorkItem.Services.Get(Of IClinicServicesDataModuleService)()
        If clinicService.BenefitFamily IsNot Nothing Then
            ' Both branches request template 28, so the output language does not change this
            ' printout.
            If String.IsNullOrWhiteSpace(clinicService.BenefitFamily.OutputLanguageCd) OrElse clinicService.BenefitFamily.OutputLanguageCd.Trim.ToUpper = "ENGL" Then
                Me.PrintRequestParticipant(clinicService.BenefitFamily.ID, 28)
            Else
                Me.PrintRequestParticipant(clinicService.BenefitFamily.ID, 28)
            End If
        End If
    End Sub
    <CommandHandler("NoticeOfIneligibilityPrintout")> _
    Protected Sub OnNoticeOfIneligibilityPrintout(ByVal sender As Object, ByVal e As EventArgs)
        Dim service = Me.WorkItem.Services.Get(Of IClinicServicesDataModuleService)()
        If Not service.BenefitFamily Is Nothing Then
            Dim templateId As Integer
            ' The language code is trimmed and upper-cased first. Blank or "ENGL" prints template
            ' 4, "SPAN" prints template 5, and any other code prints nothing.
            If String.IsNullOrWhiteSpace(service.BenefitFamily.OutputLanguageCd) OrElse service.BenefitFamily.OutputLanguageCd.Trim.ToUpper = "ENGL" Then
                templateId = 4
                Me.PrintRequestBF(service.BenefitFamily.ID, templateId)
            ElseIf service.BenefitFamily.OutputLanguageCd.Trim.ToUpper = "SPAN" Then
                templateId = 5
                Me.PrintRequestBF(service.BenefitFamily.ID, templateId)
            End If
        End If

    End Sub
#End Region

#End Region

End Class
