' Handles the presenter's print commands, status-bar updates, signature-pad prompt lookups, user
' confirmations and the shared system-message list. Each print command handler reads the benefit
' family and current participant from IClinicServicesDataModuleService, may ask for confirmation,
' and picks a numeric output type from the family's language code. It then hands off to one of
' three PrintRequest methods. Those methods lock the mouse, gate on CheckAndSaveForUIOutputPrompt,
' post "Printing..." and call IUIOutputService. They always post "Ready" and unlock afterwards.
' The error-display methods rebuild or extend _errorMessages and push the whole list on through
' SendSystemMessages.
Imports TALMEBEX.CSViewModule.Enumerations
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports Microsoft.Practices.CompositeUI
Imports Microsoft.Practices.CompositeUI.Commands
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports Microsoft.Practices.EnterpriseLibrary.Validation
Imports TALMEBEX.SignaturePadPromptController.Interface.Services
Imports TALMEBEX.SignaturePadPromptController.Interface
Imports System.Drawing
Imports System.Windows.Forms
Imports TALMEBEX.SignatureCaptureController.Interface
Imports TALMEBEX.SignatureCaptureController.Interface.Services
Imports TALMEBEX.SignatureCaptureController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.SystemParameterController.Interface.BusinessEntities
Partial Public MustInherit Class ClinicServicePresenter(Of TView)
    Inherits Presenter(Of TView)
#Region " Event/Handler "

#End Region

#Region " Private Fields "

#End Region

#Region " General Functions "

    ''' <summary>
    ''' Needs both a benefit family and a current participant, because PrintRequestBoth sends both
    ''' IDs. The do-not-mail confirmation is asked before the participant check, so a user can
    ''' confirm and then still get message 10433 with nothing printed.
    ''' </summary>
    <CommandHandler("NoticeOfTerminationPrintout")> _
    Protected Sub OnNoticeOfTerminationPrintout(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim clinicDataModuleService = Me.WorkItem.Services.Get(Of IClinicServicesDataModuleService)()

        ' With no benefit family loaded the command does nothing and shows no message.
        If clinicDataModuleService.BenefitFamily Is Nothing Then Return
        Dim errorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)

        ' DoNotMailIn is nullable; only an explicit True asks for confirmation, while Nothing or
        ' False go straight on to printing.
        If clinicDataModuleService.BenefitFamily.DoNotMailIn.HasValue AndAlso clinicDataModuleService.BenefitFamily.DoNotMailIn.Value Then
            Dim errormsg = errorMessageService.GetErrorMessage(9042)
            ' Message 9042 holds a format placeholder that receives the document name; any answer
            ' other than Yes cancels the print.
            errormsg.PublicErrorDc = String.Format(errormsg.PublicErrorDc, "Notice of Termination")
            If MessageBox.Show(errormsg.PublicErrorDc, "Print Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                Return
            End If
        End If

        ' A blank or missing language code counts as English. The code is trimmed and upper-cased
        ' first, so " span " becomes "SPAN" and selects type 25. Any other code matches neither
        ' branch and prints nothing without telling the user.
        If String.IsNullOrWhiteSpace(clinicDataModuleService.BenefitFamily.OutputLanguageCd) OrElse clinicDataModuleService.BenefitFamily.OutputLanguageCd.Trim.ToUpper = "ENGL" Then
            If clinicDataModuleService.CurrentParticipant Is Nothing Then
                MessageBox.Show(errorMessageService.GetErrorMessage(10433).PublicErrorDc, "UI Output Print", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                PrintRequestBoth(clinicDataModuleService.BenefitFamily.ID, clinicDataModuleService.CurrentParticipant.ID, 24)
            End If

        ElseIf clinicDataModuleService.BenefitFamily.OutputLanguageCd.Trim.ToUpper = "SPAN" Then
            If clinicDataModuleService.CurrentParticipant Is Nothing Then
                MessageBox.Show(errorMessageService.GetErrorMessage(10433).PublicErrorDc, "UI Output Print", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                PrintRequestBoth(clinicDataModuleService.BenefitFamily.ID, clinicDataModuleService.CurrentParticipant.ID, 25)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Prints from the benefit family alone, so unlike the termination notice no current
    ''' participant is required.
    ''' </summary>
    <CommandHandler("NoticeOfWaitingListPrintout")> _
    Protected Sub OnNoticeOfWaitingListPrintout(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim clinicDataModuleService = Me.WorkItem.Services.Get(Of IClinicServicesDataModuleService)()
        If clinicDataModuleService.BenefitFamily Is Nothing Then Return

        ' Same do-not-mail check and message 9042 as the termination notice, shown under a
        ' different dialog caption.
        If clinicDataModuleService.BenefitFamily.DoNotMailIn.HasValue AndAlso clinicDataModuleService.BenefitFamily.DoNotMailIn.Value Then
            Dim errormsg = Me.WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(9042)
            errormsg.PublicErrorDc = String.Format(errormsg.PublicErrorDc, "Notice of Waiting List")
            If MessageBox.Show(errormsg.PublicErrorDc, "Do Not Mail Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question) <> DialogResult.Yes Then
                Return
            End If
        End If

        ' Blank or "ENGL" selects type 2 and "SPAN" selects type 3; any other language code prints
        ' nothing.
        If String.IsNullOrWhiteSpace(clinicDataModuleService.BenefitFamily.OutputLanguageCd) OrElse clinicDataModuleService.BenefitFamily.OutputLanguageCd.Trim.ToUpper = "ENGL" Then
            PrintRequestBF(clinicDataModuleService.BenefitFamily.ID, 2)
        ElseIf clinicDataModuleService.BenefitFamily.OutputLanguageCd.Trim.ToUpper = "SPAN" Then
            PrintRequestBF(clinicDataModuleService.BenefitFamily.ID, 3)
        End If
    End Sub

    ''' <summary>
    ''' Depends only on the current participant and ignores the benefit family and its language
    ''' code; with no participant it shows message 10433 instead of printing.
    ''' </summary>
    <CommandHandler("ReleaseOfInformationPrintout")> _
    Protected Sub OnReleaseOfInformationPrintout(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim clinicDataModuleService = WorkItem.Services.Get(Of IClinicServicesDataModuleService)()

        If clinicDataModuleService.CurrentParticipant Is Nothing Then
            Dim errorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)
            MessageBox.Show(errorMessageService.GetErrorMessage(10433).PublicErrorDc, "UI Output Print", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Else
            PrintRequestParticipant(clinicDataModuleService.CurrentParticipant.ID, 27)
        End If
    End Sub

    ''' <summary>
    ''' Unlike the notice handlers, there is no do-not-mail confirmation; language picks type 22
    ''' (blank or English) or 23 (Spanish).
    ''' </summary>
    <CommandHandler("RightsAndResponsibilitiesPrintout")> _
    Protected Sub OnRightsAndResponsibilitiesPrintout(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim svc = WorkItem.Services.Get(Of IClinicServicesDataModuleService)()
        If svc.BenefitFamily Is Nothing Then Return
        If String.IsNullOrWhiteSpace(svc.BenefitFamily.OutputLanguageCd) OrElse svc.BenefitFamily.OutputLanguageCd.Trim.ToUpper = "ENGL" Then
            PrintRequestBF(svc.BenefitFamily.ID, 22)
        ElseIf svc.BenefitFamily.OutputLanguageCd.Trim.ToUpper = "SPAN" Then
            PrintRequestBF(svc.BenefitFamily.ID, 23)
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the rights handler, with type 6 for blank or English and type 7 for Spanish.
    ''' </summary>
    <CommandHandler("SignedStatementPrintout")> _
    Protected Sub OnSignedStatementPrintout(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim svc = WorkItem.Services.Get(Of IClinicServicesDataModuleService)()
        If svc.BenefitFamily Is Nothing Then Return
        If String.IsNullOrWhiteSpace(svc.BenefitFamily.OutputLanguageCd) OrElse svc.BenefitFamily.OutputLanguageCd.Trim.ToUpper = "ENGL" Then
            PrintRequestBF(svc.BenefitFamily.ID, 6)
        ElseIf svc.BenefitFamily.OutputLanguageCd.Trim.ToUpper = "SPAN" Then
            PrintRequestBF(svc.BenefitFamily.ID, 7)
        End If
    End Sub

    ''' <summary>
    ''' Both branches send type 26 with the benefit family ID. The language code therefore never
    ''' changes the request, and unlike the other family handlers an unrecognised code still prints.
    ''' </summary>
    <CommandHandler("VerificationOfCertificationPrintout")> _
    Protected Sub OnVerificationOfCertificationPrintout(ByVal sender As Object, ByVal e As System.EventArgs)
        Dim svc = WorkItem.Services.Get(Of IClinicServicesDataModuleService)()
        If svc.BenefitFamily Is Nothing Then Return
        If String.IsNullOrWhiteSpace(svc.BenefitFamily.OutputLanguageCd) OrElse svc.BenefitFamily.OutputLanguageCd.Trim.ToUpper = "ENGL" Then
            PrintRequestParticipant(svc.BenefitFamily.ID, 26)
        Else
            PrintRequestParticipant(svc.BenefitFamily.ID, 26)
        End If
    End Sub


    ''' <summary>
    ''' Prints a family-level output. The mouse is locked and the parent form repainted before the
    ''' save prompt, so the user cannot click while it runs. The Finally block restores "Ready" and
    ''' unlocks the mouse whether the prompt declines, printing succeeds or an exception is
    ''' rethrown.
    ''' </summary>
    Public Sub PrintRequestBF(ByVal benefitfamilyid As System.Guid, ByVal type As Integer)
        Try
            LockMouse()
            ViewForm.ParentForm.Refresh()
            ' Printing happens only when this returns True; on False the method falls through to
            ' Finally and no output is requested.
            If CheckAndSaveForUIOutputPrompt() Then


                WorkItem.RootWorkItem.EventTopics("StatusUpdate").Fire(Me, New EventArgs(Of String)("Printing..."), Nothing, PublicationScope.Global)
                ' Lets the message loop process the status update, so "Printing..." can appear
                ' before the blocking print call.
                Application.DoEvents()
                Dim uiOutputService = WorkItem.Services.Get(Of TALMEBEX.UIOutPutController.Interface.Services.IUIOutputService)(True)
                Dim outputParameters As New Dictionary(Of Object, Object)
                ' The family ID goes to the output service as a string under the
                ' "@BenefitFamilyID" key, unlike the "@B" key used by the other two print methods.
                outputParameters.Add("@BenefitFamilyID", benefitfamilyid.ToString)
                ' The Integer output type is narrowed to Byte for the service; every code passed
                ' in this file lies between 2 and 27.
                uiOutputService.PrintUIOutput(CType(type, Byte), outputParameters)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' The status is fired on the root WorkItem with global scope, so any status subscriber
            ' in the application receives "Ready".
            WorkItem.RootWorkItem.EventTopics("StatusUpdate").Fire(Me, New EventArgs(Of String)("Ready"), Nothing, PublicationScope.Global)
            UnLockMouse()
        End Try
    End Sub

    Public Sub PrintRequestParticipant(ByVal value As System.Guid, ByVal type As Integer)
        ' The service is fetched before the Try, so a failure here happens before the mouse is
        ' locked and skips the Finally block.
        Dim uiOutputService = WorkItem.Services.Get(Of TALMEBEX.UIOutPutController.Interface.Services.IUIOutputService)(True)
        Try
            LockMouse()
            ViewForm.ParentForm.Refresh()
            If CheckAndSaveForUIOutputPrompt() Then
                WorkItem.RootWorkItem.EventTopics("StatusUpdate").Fire(Me, New EventArgs(Of String)("Printing..."), Nothing, PublicationScope.Global)
                Dim outputParameters As New Dictionary(Of Object, Object)
                outputParameters.Add("@B", value.ToString)
                uiOutputService.PrintUIOutput(CType(type, Byte), outputParameters)

            End If

        Catch ex As Exception
            ' A bare Throw rethrows the caught exception unchanged after Finally has run.
            Throw
        Finally
            WorkItem.RootWorkItem.EventTopics("StatusUpdate").Fire(Me, New EventArgs(Of String)("Ready"), Nothing, PublicationScope.Global)
            UnLockMouse()
        End Try
    End Sub


    Public Sub PrintRequestBoth(ByVal benefitfamilyid As System.Guid, ByVal ParticipantID As System.Guid, ByVal type As Integer)

        Try
            LockMouse()
            ViewForm.ParentForm.Refresh()
            If CheckAndSaveForUIOutputPrompt() Then
                WorkItem.RootWorkItem.EventTopics("StatusUpdate").Fire(Me, New EventArgs(Of String)("Printing..."), Nothing, PublicationScope.Global)
                Dim uiOutputService = WorkItem.Services.Get(Of TALMEBEX.UIOutPutController.Interface.Services.IUIOutputService)(True)
                Dim outputParameters As New Dictionary(Of Object, Object)
                outputParameters.Add("@B", benefitfamilyid.ToString)
                outputParameters.Add("@P", ParticipantID.ToString)
                uiOutputService.PrintUIOutput(CType(type, Byte), outputParameters)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            WorkItem.RootWorkItem.EventTopics("StatusUpdate").Fire(Me, New EventArgs(Of String)("Ready"), Nothing, PublicationScope.Global)
            UnLockMouse()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the system parameter on every access, with no caching, and is True only when its
    ''' character value matches "YES" under IsEqual.
    ''' </summary>
    Public ReadOnly Property IsBreastfeedingPanelActive() As Boolean
        Get
            Dim sParam As cSystemParameter = Me.WorkItem.Services.Get(Of Global.TALMEBEX.SystemParameterController.Interface.Services.ISystemParameterService)(True).GetSystemParameter("ClinicServices.BreastfeedingPanel")
            Return sParam.CharacterValue.IsEqual("YES")
        End Get
    End Property

    ''' <summary>
    ''' Unlike the print methods, this fires StatusUpdate on this presenter's own WorkItem rather
    ''' than the root. It then pumps the message loop so the text shows before any following
    ''' long-running work.
    ''' </summary>
    Public Sub DisplayStatus(ByVal statusMessage As String)

        Me.WorkItem.EventTopics("StatusUpdate").Fire(Me, New EventArgs(Of String)(statusMessage), Nothing, PublicationScope.Global)
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Returns between zero and two display texts for the "RTS" prompt, English before Spanish. A
    ''' missing prompt is skipped, so if only the Spanish prompt exists its text is at index 0.
    ''' </summary>
    Public Function GetSignatureFromPadByDisplayText() As List(Of String)
        Dim promptTexts As New List(Of String)
        Dim prompt = _signaturePadPromtService.GetSignaturePadPrompt("RTS", "ENGL")
        If Not prompt Is Nothing Then promptTexts.Add(prompt.DisplayText)
        prompt = _signaturePadPromtService.GetSignaturePadPrompt("RTS", "SPAN")
        If Not prompt Is Nothing Then promptTexts.Add(prompt.DisplayText)
        Return promptTexts
    End Function

    ''' <summary>
    ''' Same lookups as GetSignatureFromPadByDisplayText but collects prompt IDs; the two lists line
    ''' up entry for entry because both skip the same missing prompts.
    ''' </summary>
    Public Function GetSignatureFromPadByType() As List(Of Guid)
        Dim promptIds As New List(Of Guid)
        Dim prompt = _signaturePadPromtService.GetSignaturePadPrompt("RTS", "ENGL")
        If Not prompt Is Nothing Then promptIds.Add(prompt.ID)
        prompt = _signaturePadPromtService.GetSignaturePadPrompt("RTS", "SPAN")
        If Not prompt Is Nothing Then promptIds.Add(prompt.ID)
        Return promptIds
    End Function

    ''' <summary>
    ''' The result is a boxed Boolean, True when the family has at least one participant in the list
    ''' chosen by ShowingOverAgeAndDeceased.
    ''' </summary>
    Public Function AddEnabledForParticipantHeader() As Object
        Dim hasParticipants As Boolean

        Dim svc = Me.WorkItem.Services.Get(Of IClinicServicesDataModuleService)()

        If svc.BenefitFamily IsNot Nothing Then
            ' When deceased and over-age participants are being shown, they count towards
            ' enabling; otherwise only the current participants count.
            If svc.ShowingOverAgeAndDeceased Then
                hasParticipants = (svc.BenefitFamily.CurrentParticipantsIncludingDeceasedAndOveraged.Count > 0)
            Else
                hasParticipants = (svc.BenefitFamily.CurrentParticipants.Count > 0)
            End If

        End If

        ' Stays False when no benefit family is loaded.
        Return hasParticipants
    End Function

    ''' <summary>
    ''' Wraps the update data in EventArgs and raises OnUpdateFamilyAlerts synchronously to its
    ''' subscribers.
    ''' </summary>
    Public Sub UpdateFamilyAlerts(ByVal familyAlertUpdateData As FamilyAlertUpdateData)
        RaiseEvent OnUpdateFamilyAlerts(Me, New EventArgs(Of FamilyAlertUpdateData)(familyAlertUpdateData))
    End Sub

    ''' <summary>
    ''' Empty hook; derived presenters override it to refresh family data.
    ''' </summary>
    Protected Overridable Sub OnRefreshFamily()

    End Sub

#End Region

#Region " System Messages "

    ''' <summary>
    ''' Empties the shared list and raises SendMessages directly with it, so listeners receive an
    ''' empty collection.
    ''' </summary>
    Public Sub ClearSystemMessages()
        _errorMessages.Clear()
        RaiseEvent SendMessages(Me, New EventArgs(Of ClientList(Of cErrorMessage))(_errorMessages))
    End Sub

#Region " View Processing / Updating "

    ''' <summary>
    ''' The parameterless entry point adds menu items and loads messages, through the chain (True)
    ''' then (True, True).
    ''' </summary>
    Public Overrides Sub OnViewReady()
        OnViewReady(True)
    End Sub

    Public Overloads Sub OnViewReady(ByVal addMenuItems As Boolean)
        ' Popup mode is recorded only by this overload; calling the two-argument overload directly
        ' leaves _inPopupMode unchanged.
        _inPopupMode = Not addMenuItems
        OnViewReady(addMenuItems, True)
    End Sub

    ''' <summary>
    ''' The base OnViewReady always runs first; menu items, and message loading through
    ''' AddMenuItems, happen only when addMenuItems is True.
    ''' </summary>
    Public Overloads Sub OnViewReady(ByVal addMenuItems As Boolean, ByVal loadMessages As Boolean)
        MyBase.OnViewReady()

        If Not addMenuItems Then Return
        Me.AddMenuItems(loadMessages)
    End Sub
#End Region

#Region " User Confirmation "

    ''' <summary>
    ''' The error code arrives as a string and is converted with CInt, so a non-numeric code throws
    ''' before any dialog shows. Only a Yes answer returns True.
    ''' </summary>
    Public Function GetConfirmation(ByVal errorcode As String, ByVal displayValue As String) As Boolean
        Dim errorMsg As cErrorMessage = Me.WorkItem.Services.Get(Of IErrorMessageService)(True).GetErrorMessage(CInt(errorcode))
        errorMsg.PublicErrorDc = String.Format(errorMsg.PublicErrorDc, displayValue)
        Return MessageBox.Show(errorMsg.PublicErrorDc, "Information", MessageBoxButtons.YesNo, MessageBoxIcon.Question).Equals(DialogResult.Yes)
    End Function

    Public Function ConfirmDeletion(ByVal displayValue As String) As Boolean
        ' Message 9040 is formatted with the item's display value into its placeholder before the
        ' Yes/No dialog.
        Dim errorMsg As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)().GetErrorMessage(9040)
        errorMsg.PublicErrorDc = String.Format(errorMsg.PublicErrorDc, displayValue)
        Return MessageBox.Show(errorMsg.PublicErrorDc, "Delete Confirmation", MessageBoxButtons.YesNo, MessageBoxIcon.Question).Equals(DialogResult.Yes)
    End Function

    ''' <summary>
    ''' Passes Nothing as the argument array, so the message text is shown without String.Format
    ''' being applied.
    ''' </summary>
    Public Function PopupWarningMessage(ByVal errorNumber As Integer) As Boolean
        Return PopupWarningMessage(errorNumber, Nothing)
    End Function

    Public Function PopupWarningMessage(ByVal errorNumber As Integer, ByVal ParamArray args As String()) As Boolean
        Dim errorMsg As cErrorMessage = WorkItem.Services.Get(Of IErrorMessageService)().GetErrorMessage(errorNumber)
        ' Formatting is skipped when no arguments are given, so literal braces in such a message
        ' are shown as written.
        If args IsNot Nothing Then
            errorMsg.PublicErrorDc = String.Format(errorMsg.PublicErrorDc, args)
        End If

        Return MessageBox.Show(errorMsg.PublicErrorDc, "Warning", MessageBoxButtons.YesNo, MessageBoxIcon.Question).Equals(DialogResult.Yes)
    End Function

#End Region

#Region " Error Handling / Display "

    ''' <summary>
    ''' Returns an empty list when the results are valid.
    ''' </summary>
    Protected Function TransformValidationResultsToErrorList(ByVal results As ValidationResults) As ClientList(Of cErrorMessage)
        Dim utilityErrorList As New ClientList(Of cErrorMessage)

        If Not results.IsValid Then
            Dim errorMessageService As IErrorMessageService = Me.WorkItem.Services.Get(Of IErrorMessageService)(True)

            ' Each entry is cast to WICValidationResult as it is enumerated, and its Message is
            ' expected to hold an error number.
            For Each errorResult As WICValidationResult In results
                Dim errorNumber As Integer
                ' Entries whose message is not an integer are dropped silently, so the output can
                ' be shorter than the input.
                If Integer.TryParse(errorResult.Message, errorNumber) Then
                    Dim errorMessage As cErrorMessage = errorMessageService.GetErrorMessage(errorNumber)

                    If errorMessage IsNot Nothing Then
                        If errorResult.Parameters IsNot Nothing Then
                            errorMessage.PublicErrorDc = String.Format(errorMessage.PublicErrorDc, errorResult.Parameters)
                        End If
                    Else
                        ' A number with no stored message still produces an entry, with code 0 and
                        ' empty text, so the count of numeric results is kept.
                        errorMessage = New cErrorMessage()
                        errorMessage.PublicErrorCd = 0
                        errorMessage.PublicErrorDc = String.Empty
                    End If

                    utilityErrorList.Add(errorMessage)
                End If
            Next
        End If

        Return (utilityErrorList)
    End Function

    ''' <summary>
    ''' Flattens several result sets in order. For example, sets giving 2 and 1 messages yield 3;
    ''' the list itself must not be Nothing.
    ''' </summary>
    Protected Function TransformValidationResultsToErrorList(ByVal results As ClientList(Of ValidationResults)) As ClientList(Of cErrorMessage)
        Dim utilityErrorList As New ClientList(Of cErrorMessage)

        For Each result As ValidationResults In results
            utilityErrorList.AddRange(TransformValidationResultsToErrorList(result))
        Next

        Return (utilityErrorList)
    End Function

    ''' <summary>
    ''' Passes the request straight to the signature service and returns its response unchanged.
    ''' </summary>
    Public Function GetRRSignatureFromPad(ByVal request As SignatureRequest) As SignatureResponse
        Return _signatureservice.GetSignature(request)
    End Function

    ''' <summary>
    ''' Replaces, rather than adds to, the current messages; Nothing results clear the list and
    ''' still send it, which empties the display.
    ''' </summary>
    Protected Sub DisplayErrorMessages(ByVal results As ValidationResults)
        _errorMessages.Clear()
        If results IsNot Nothing Then _errorMessages.AddRange(TransformValidationResultsToErrorList(results))
        SendSystemMessages(_errorMessages)
    End Sub

    ''' <summary>
    ''' Display all new SystemMessages
    ''' </summary>
    ''' <param name="results">All Microsoft ValidationResults messages</param>
    Protected Sub DisplayErrorMessages(ByVal results As ClientList(Of ValidationResults))
        ' Replaces the list with the flattened messages from every result set before sending.
        _errorMessages.Clear()
        _errorMessages.AddRange(TransformValidationResultsToErrorList(results))
        SendSystemMessages(_errorMessages)
    End Sub

    ''' <summary>
    ''' Copies the given messages into the shared list after clearing it, so the caller's list is
    ''' not the one sent.
    ''' </summary>
    Protected Sub DisplayErrorMessages(ByVal systemMessages As ClientList(Of cErrorMessage))
        _errorMessages.Clear()
        _errorMessages.AddRange(systemMessages)
        SendSystemMessages(_errorMessages)
    End Sub

    ''' <summary>
    ''' Keeps the existing messages and resends the whole combined list, not just the new entries.
    ''' </summary>
    Protected Sub AppendErrorMessages(ByVal systemMessages As ClientList(Of cErrorMessage))
        _errorMessages.AddRange(systemMessages)
        SendSystemMessages(_errorMessages)
    End Sub

#End Region

#End Region

    ''' <summary>
    ''' This method is overridden in classes inheriting from ClinicServicePresenter
    ''' to assign values to business object properties with values collected by the view
    ''' </summary>
    Protected Overridable Sub UpdateViewData()

    End Sub
    ''' <summary>
    ''' This method shall be overridden in classes inheriting from ClinicServicePresenter
    ''' to implement additional tasks to prepare for data save operations
    ''' </summary>
    Protected Overridable Sub PrepareToSave()

    End Sub

    ''' <summary>
    ''' This method shall be overridden in classes inheriting from ClinicServicePresenter
    ''' to implement additional cleanup activities before view closes
    ''' </summary>
    Protected Overridable Sub ProcessPreClose()

    End Sub

    ''' <summary>
    ''' Runs the base close preparation first, then lets a participant-header navigator form prepare
    ''' its binding source; other form types skip that step.
    ''' </summary>
    Protected Overrides Sub PrepareToClose()
        MyBase.PrepareToClose()
        If TypeOf Me.ViewForm Is BaseClass_ParticipantHeader_Navigator_Form Then
            DirectCast(Me.ViewForm, BaseClass_ParticipantHeader_Navigator_Form).PrepareToCloseBindingSource()
        End If
    End Sub

End Class
