#Region " Imports "
Imports System.Windows.Forms
Imports Microsoft.Practices.CompositeUI
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.Infrastructure.Interface.WICExtensions
Imports TALMEBEX.Infrastructure.Interface.Constants
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ErrorMessageController.Interface.Services
Imports TALMEBEX.ErrorMessageController.Interface.BusinessEntities
Imports TALMEBEX.HIEController.Interface.Services

#End Region

Partial Public MustInherit Class ClinicServicePresenter(Of TView)
    Inherits Presenter(Of TView)

#Region " Private Variables and Constants "
#End Region

#Region " Methods "
    ''' <summary>
    ''' Get the last day in a month.
    ''' </summary>
    ''' <param name="dCurrDate">Date of the month.</param>
    ''' <returns>The last day in a month.</returns>
    Public Function GetMonthLastDay(ByVal dCurrDate As Date) As Date
        ' DaysInMonth accounts for leap years: February gives day 29 in a leap year and day 28
        ' otherwise. Any time of day on the input is dropped.
        'Get the last day of this month
        Dim iDayCount As Integer = DateTime.DaysInMonth(dCurrDate.Year, dCurrDate.Month)
        'Function:  DateSerial(intYear, intMonth, intDate)
        '        Returns a date value that represents the specified year, month, and day.
        Return DateSerial(dCurrDate.Year, dCurrDate.Month, iDayCount)
    End Function

    ''' <summary>
    ''' prompt message for user say if the given date is or not for child certification.
    ''' </summary>
    ''' <returns>the user clicked button.</returns>
    ''' <remarks></remarks>
    Private Function AskIfIsItForChildCertification(ByVal needCancel As Boolean) As Byte
        ' True makes the lookup throw instead of returning Nothing when the service is not
        ' registered.
        Dim messageService As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)
        Dim errorMessage As cErrorMessage = messageService.GetErrorMessage(4406)
        ' The stored text holds a format placeholder that receives the word Interview. The
        ' change is made on the message object that the service returned.
        errorMessage.PublicErrorDC = String.Format(errorMessage.PublicErrorDC, "Interview")

        Dim choice As Windows.Forms.DialogResult

        If needCancel = True Then
            choice = Windows.Forms.MessageBox.Show(errorMessage.PublicErrorDC, "Information", MessageBoxButtons.YesNoCancel, MessageBoxIcon.Question)
        Else
            choice = Windows.Forms.MessageBox.Show(errorMessage.PublicErrorDC, "Information", MessageBoxButtons.YesNo, MessageBoxIcon.Question)
        End If


        ' A YesNoCancel box closed with its title-bar button returns Cancel, so that also maps
        ' to 0. A YesNo box cannot return Cancel, so only 1 or 2 comes back from it.
        If choice = DialogResult.Cancel Then
            Return 0
        ElseIf choice = DialogResult.No Then
            Return 1
        ElseIf choice = DialogResult.Yes Then
            Return 2
        End If
    End Function

    Private Function GetCurrentlyBreastfeeding() As Boolean
        Dim messageService As IErrorMessageService = WorkItem.Services.Get(Of IErrorMessageService)(True)
        Dim errorMessage As cErrorMessage = messageService.GetErrorMessage(4405)
        errorMessage.PublicErrorDC = String.Format(errorMessage.PublicErrorDC, "Interview")

        ' True only for Yes. The YesNo box offers no other way out.
        Return Windows.Forms.MessageBox.Show(errorMessage.PublicErrorDC, "Information", MessageBoxButtons.YesNo, MessageBoxIcon.Question).Equals(DialogResult.Yes)
    End Function

    ''' <summary>
    ''' Determine if the next interview is infant interview or child interview.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DetermineInfantInterview() As Byte

        Dim result As Byte = 0
        ' 0 means Yes to breastfeeding and 1 means No. The starting value is always
        ' overwritten.
        If GetCurrentlyBreastfeeding() Then 'User clicks Yes
            result = 0
        Else 'User clicks No
            'Breastfeeding state = "Never"
            result = 1
        End If

        Return result
    End Function

    ''' <summary>
    ''' Determine if the next interview is child or infant interview using the given interview information.
    ''' </summary>
    ''' <param name="interview"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function DetermineInfantInterview(ByVal interview As cInterviewInfant) As Byte
        ' Every branch below assigns result, so this starting value is never returned as is.
        Dim result As Byte = 1

        ' Codes match only as exact text. Any other value, including Nothing or empty, leads
        ' to the breastfeeding question.
        Select Case interview.BFActionCd 'Infant or Child Interview - Get this value from CIVT.BF_ACTN_CD
            Case "TERM", "NEVR" 'This is a Child Interview
                'Breastfeeding state = "Terminate" or "Never"
                result = 1
            Case Else
                result = DetermineInfantInterview()

        End Select

        Return result
    End Function

    ''' <summary>
    ''' Verify if the given date is or not for child certification
    ''' </summary>
    ''' <param name="theDate">Date to check</param>
    ''' <param name="withPrompt">indicates if it is with prompt or not.</param>
    ''' <param name="needCancel">indicates if it is with cancel button or not.</param>
    ''' <returns>True if it is, False if not.</returns>
    ''' <remarks></remarks>
    Protected Function IsItForChildCertification(ByVal theDate As Date, ByVal withPrompt As Boolean, ByVal needCancel As Boolean, ByVal participant As cParticipant) As Boolean

        Dim result As Boolean = False 'True if it is for child certification; False if not.

        'If you use the existing value, make sure that the value is for the particular interview. 
        'Don't use the existing value just because it has the value M-062265
        If participant.ChildCertificationIn.HasValue AndAlso participant.ChildCertificationDt.HasValue AndAlso participant.ChildCertificationDt.Value.Date = theDate.Date Then
            ' When both stored fields are set for theDate, the stored answer is returned for
            ' any withPrompt, and no question is asked. Cancel never fills them, so a
            ' cancelled question is asked again on the next call.
            Return participant.ChildCertificationIn.Value
        End If
        If withPrompt Then
            Dim choice As Byte = AskIfIsItForChildCertification(needCancel)

            ' Only No (1) and Yes (2) are recorded. Cancel (0) leaves result False and the
            ' participant unchanged.
            Select Case choice
                Case 1, 2
                    result = (choice = 2)
                    participant.ChildCertificationIn = result
                    ' Both fields are set together so that the early return above skips the
                    ' prompt next time. A DateTimeOffset built from a Date takes the local
                    ' offset unless the Date is UTC.
                    participant.ChildCertificationDt = New DateTimeOffset(theDate)
            End Select
        End If

        Return result
    End Function

    ''' <summary>
    ''' Determine if a child certification should be done on the given date for the given participant. 
    ''' </summary>
    ''' <param name="theDate">Date to check</param>
    ''' <param name="withPrompt">True if system has asked and user has selected on checkbox for this encounter. False, if not.</param>
    ''' <param name="needCancel">True indicates this command allowed to be canceled. False if not.</param>
    ''' <returns>Return True if it is, False if not.</returns>
    ''' <remarks></remarks>
    Protected Function DetermineCertificationFor11MonthOld(ByVal theDate As Date, ByVal withPrompt As Boolean, ByVal needCancel As Boolean, ByVal participant As cParticipant) As Boolean

        Dim result As Boolean = False 'Specifies if a child certification should be done on the given date for the given participant. 
        Dim participantAge As Integer = participant.AgeInMonths

        If participantAge < 11 Then
            result = False
            'Evaluate the conditions below if the participant's infant interview is the latest interview 
        ElseIf participantAge = 11 Then
            Dim latestInterview As InterviewEvaluation = participant.GetLatestInterviewForInfant(theDate)

            If latestInterview IsNot Nothing Then
                ' AndAlso makes the cast run only after the type test passes. An infant
                ' interview with a blank breastfeeding code, or no interview at all, leaves
                ' result False.
                If TypeOf latestInterview Is cInterviewInfant AndAlso Not String.IsNullOrWhiteSpace(CType(latestInterview, cInterviewInfant).BFActionCd) Then

                    result = IsItForChildCertification(theDate, withPrompt, needCancel, participant)

                ElseIf TypeOf latestInterview Is cInterviewChild Then
                    ' An existing child interview means certification is due without asking.
                    result = True
                End If
            End If
        Else
            ' Past 11 months certification is always due and no question is asked.
            result = True
        End If
        'Condition:  If the given date is a participant's 1,2,3,4,5,6,7,8,9,10-month birthday, then False 
        '   (it is not for child certification).

        Return result
    End Function

    ''' <summary>
    ''' Determine the type of next interview for a participant in 11 months birthday.
    ''' </summary>
    ''' <param name="theDate">Given date.</param>
    ''' <returns>The new interview type.</returns>
    ''' <remarks></remarks>
    Protected Function DetermineInterviewType11MonthOld(ByVal theDate As Date, ByVal participant As cParticipant) As Byte

        Dim result As Byte = 1
        Dim participantAgeInMonths As Integer = participant.AgeInMonths

        'Defect 19293
        If participantAgeInMonths < 11 Then
            Dim interview As InterviewEvaluation = participant.GetLatestInterviewForInfant(theDate)
            Select Case interview Is Nothing
                Case True
                    result = DetermineInfantInterview()
                Case False
                    If TypeOf interview Is cInterviewInfant Then
                        result = DetermineInfantInterview(CType(interview, cInterviewInfant))
                    Else
                        ' An interview that is not an infant interview gives 2 without a
                        ' prompt, even under 11 months.
                        result = 2
                    End If
            End Select

        ElseIf participantAgeInMonths = 11 Then
            'Defect 1830: change logic for selection of interview type for 11 month old.
            Dim interview As InterviewEvaluation = participant.GetLatestInterviewForInfant(theDate)
            Select Case interview Is Nothing
                Case True
                    result = DetermineInfantInterview()
                Case False
                    'Defect 19293
                    If TypeOf interview Is cInterviewInfant Then
                        If Not String.IsNullOrWhiteSpace(CType(interview, cInterviewInfant).BFActionCd) Then
                            ' Cancel is offered only while the breastfeeding panel is active.
                            ' Yes gives 2. No and Cancel both fall back to the breastfeeding
                            ' code, which may show a second question in the same call.
                            If Me.IsItForChildCertification(theDate, True, Me.IsBreastfeedingPanelActive, participant) Then
                                result = 2
                            Else
                                result = DetermineInfantInterview(CType(interview, cInterviewInfant))
                            End If
                        Else
                            ' A blank breastfeeding code never matches TERM or NEVR, so this
                            ' path always asks the breastfeeding question.
                            result = DetermineInfantInterview(CType(interview, cInterviewInfant))
                        End If
                    Else
                        result = 2
                    End If
            End Select
        Else
            ' Past 11 months the result is always 2 and no question is asked.
            result = 2
        End If
        'The prompt appears when adding a new Interview Only M-062265

        Return result
    End Function
    ''' <summary>
    ''' Function to get the participant's data from the HIE service.
    ''' </summary>
    ''' <returns>return successfully retrieved data status and error message to display.</returns>
    ''' <remarks></remarks>
    Public Function GetParticipantHIEData() As String

        Dim returnValue As String = String.Empty

        ' LockMouse sits inside Try, so UnLockMouse runs whether the lock, the input
        ' preparation or the service call throws.
        Try

            'lock 
            Me.LockMouse()
            DisplayStatus("Calling HIE Services ....")

            'Get ClinicServicesDataModule's service
            Dim clinicServiceDataModuleService As IClinicServicesDataModuleService _
                = WorkItem.Services.Get(Of IClinicServicesDataModuleService)()

            'Prepare and get WebMethod's thru UserInput parameter XML string.
            Dim userInput As String = _
                clinicServiceDataModuleService.PrepareParticipantDemograhicsForHIE()

            'Make sure client machine is online by checking the userInput value before calling HIE Service.
            If Not String.IsNullOrWhiteSpace(userInput) Then

                'call HIE service to return value
                returnValue = _hieService.GetParticipantData(userInput)

            End If

            ' Reached only when nothing above throws. After an exception the status line still
            ' reads Calling HIE Services.
            DisplayStatus("Ready")


            'Unlock to grab another request
        Finally
            Me.UnLockMouse()
        End Try

        ' Stays empty when the prepared input is blank, because no service call is made then.
        Return returnValue

    End Function

    ''' <summary>
    ''' Method to display HIE data result.
    ''' </summary>
    ''' <param name="type">Type of data.</param>
    ''' <param name="data">Result data.</param>
    Public Sub DisplayHIEData(ByVal type As Byte, ByVal data As Tuple(Of DataTable, DataTable, DataTable))
        Dim currentParticipant As cParticipant = WorkItem.Services.Get(Of IClinicServicesDataModuleService).CurrentParticipant

        If currentParticipant.IsChild OrElse currentParticipant.IsInfant Then
            If currentParticipant.BirthAnthro IsNot Nothing Then
                If currentParticipant.BirthAnthro.BirthMeasureUnknIn = False AndAlso
                    currentParticipant.BirthAnthro.WeightLBS Is Nothing Then
                    ' Tuple is immutable, so a copy with Item1 set to Nothing replaces the
                    ' parameter and the caller's tuple is unchanged. This happens only for an
                    ' infant or child whose birth measures are marked known but whose birth
                    ' weight is missing.
                    data = New Tuple(Of DataTable, DataTable, DataTable)(Nothing, data.Item2, data.Item3)
                End If
            End If
        End If

        ' MinValue is kept when no record is found, and the view then receives its date part.
        Dim anthroDate As New DateTimeOffset(DateTime.MinValue)
        Dim bloodworkDate As New DateTimeOffset(DateTime.MinValue)

        'The latest date between applicable record dates is required to be displayed
        Dim anthro As cAnthro = If(type = GlobalConstants.HIEType.Anthro,
                                   currentParticipant.GetCurrentAnthro(),
                                   currentParticipant.GetCurrentAnthro(True))

        ' The record for the requested type comes from the parameterless call and the other
        ' type from the call with True, so both dates are always filled when records exist. A
        ' returned record must carry CollectedDt, because .Value on an empty Nullable throws.
        If anthro IsNot Nothing Then
            anthroDate = anthro.CollectedDt.Value
        End If

        Dim bloodwork As cBloodWork = If(type = GlobalConstants.HIEType.Bloodwork,
                                         currentParticipant.GetCurrentBloodworkTaken(),
                                         currentParticipant.GetCurrentBloodworkTaken(True))

        If bloodwork IsNot Nothing Then
            bloodworkDate = bloodwork.CollectionDt.Value
        End If

        ' Items.Add refuses an ID already in use, so each key is removed before it is added
        ' again.
        If WorkItem.RootWorkItem.Items("HIEType") IsNot Nothing Then
            WorkItem.RootWorkItem.Items.Remove(WorkItem.RootWorkItem.Items("HIEType"))
        End If

        WorkItem.RootWorkItem.Items.Add(type, "HIEType")

        If WorkItem.RootWorkItem.Items("HIEData") IsNot Nothing Then
            WorkItem.RootWorkItem.Items.Remove(WorkItem.RootWorkItem.Items("HIEData"))
        End If

        WorkItem.RootWorkItem.Items.Add(data, "HIEData")

        If WorkItem.RootWorkItem.Items("HIEDate") IsNot Nothing Then
            WorkItem.RootWorkItem.Items.Remove(WorkItem.RootWorkItem.Items("HIEDate"))
        End If

        ' Only the date parts are kept: anthro date first, bloodwork date second.
        WorkItem.RootWorkItem.Items.Add(New Tuple(Of Date, Date)(anthroDate.Date, bloodworkDate.Date), "HIEDate")

        ' All three keys are replaced before the event is raised, so a handler reading
        ' HIEType, HIEData and HIEDate sees values from this one call.
        RaiseEvent ShowHIEData(Me, New EventArgs())
    End Sub

    ''' <summary>
    ''' Method to display HIE data result.
    ''' </summary>
    ''' <param name="type">Type of data.</param>
    ''' <param name="data">Result data.</param>
    Public Sub DisplayHIEData(ByVal type As Byte, ByVal data As DataTable)
        Dim currentParticipant As cParticipant = WorkItem.Services.Get(Of IClinicServicesDataModuleService).CurrentParticipant
        Dim encounterDate As New DateTimeOffset(DateTime.MinValue)

        Select Case type
            ' Any type other than 8, 5 or 6 publishes the MinValue date part.
            Case 8
                If currentParticipant.IsPregnant Then
                    Dim pregnancy As cPregnancy = currentParticipant.LatestPregnancyRecord

                    ' For the latest pregnancy the expected delivery date wins over the actual
                    ' one. For the next latest record below the order is reversed, and the
                    ' effective date is the last fallback.
                    If pregnancy.ExpectedDeliveryDt.HasValue Then
                        encounterDate = pregnancy.ExpectedDeliveryDt.GetDateOnly().Value
                    ElseIf pregnancy.ActualDeliveryDt.HasValue Then
                        encounterDate = pregnancy.ActualDeliveryDt.GetDateOnly().Value
                    Else
                        pregnancy = currentParticipant.NextLatestPregnancyRecord

                        If pregnancy Is Nothing Then
                            ' Leaving the Select keeps encounterDate at MinValue. The data and
                            ' keys are still published and the event is still raised.
                            Exit Select 'Exit Select Statement to prevent break on exceptions
                        End If

                        If pregnancy.ActualDeliveryDt.HasValue Then
                            encounterDate = pregnancy.ActualDeliveryDt.GetDateOnly().Value
                        ElseIf pregnancy.ExpectedDeliveryDt.HasValue Then
                            encounterDate = pregnancy.ExpectedDeliveryDt.GetDateOnly().Value
                        Else
                            encounterDate = pregnancy.EffectiveDtDate.Date
                        End If
                    End If
                End If
            Case 5, 6
                Dim interview As InterviewEvaluation = Nothing

                If currentParticipant.IsChild OrElse currentParticipant.IsInfant Then
                    If currentParticipant.IsInfant Then
                        ' An infant already marked for child certification is dated from the
                        ' next latest child interview. Otherwise the date comes from the next
                        ' latest infant interview.
                        If currentParticipant.ChildCertificationIn.HasValue AndAlso currentParticipant.ChildCertificationIn.Value Then
                            interview = currentParticipant.NextLatestChildInterview

                            If interview Is Nothing Then
                                Exit Select 'Exit Select Statement to prevent break on exceptions
                            End If

                            encounterDate = CType(interview, cInterviewChild).RecordedDt
                        Else
                            interview = currentParticipant.NextLatestInfantInterview

                            If interview IsNot Nothing Then
                                encounterDate = CType(interview, cInterviewInfant).RecordedDt
                            End If
                        End If
                    Else
                        interview = currentParticipant.NextLatestChildInterview

                        If interview IsNot Nothing Then
                            encounterDate = CType(interview, cInterviewChild).RecordedDt
                        End If
                    End If
                End If
        End Select

        If WorkItem.RootWorkItem.Items("HIEType") IsNot Nothing Then
            WorkItem.RootWorkItem.Items.Remove(WorkItem.RootWorkItem.Items("HIEType"))
        End If

        WorkItem.RootWorkItem.Items.Add(type, "HIEType")

        If WorkItem.RootWorkItem.Items("HIEData") IsNot Nothing Then
            WorkItem.RootWorkItem.Items.Remove(WorkItem.RootWorkItem.Items("HIEData"))
        End If

        WorkItem.RootWorkItem.Items.Add(data, "HIEData")

        If WorkItem.RootWorkItem.Items("HIEDate") IsNot Nothing Then
            WorkItem.RootWorkItem.Items.Remove(WorkItem.RootWorkItem.Items("HIEDate"))
        End If

        ' In this overload HIEDate is a single Date, while the tuple overload stores a
        ' Tuple(Of Date, Date). Code that reads the key must handle both shapes.
        WorkItem.RootWorkItem.Items.Add(encounterDate.Date, "HIEDate")

        RaiseEvent ShowHIEData(Me, New EventArgs())
    End Sub

#End Region


End Class
