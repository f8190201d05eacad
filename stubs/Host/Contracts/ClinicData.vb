' Stand-in for the clinic data module's contracts: its service, its form base and the family's business entities.
Imports TALMEBEX.Infrastructure.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

Namespace TALMEBEX.ClinicServicesDataModule.Interface.Services
    Public Interface IClinicServicesDataModuleService
        ''' <summary>
        ''' The loaded family, or Nothing.
        ''' </summary>
        ReadOnly Property BenefitFamily As BenefitFamily
        ReadOnly Property CurrentParticipant As cParticipant
        Property ShowingOverAgeAndDeceased As Boolean
        ReadOnly Property RecentlyReadFamilies As IEnumerable(Of RecentlyReadFamily)
        ReadOnly Property HasAccessOnlyToTransferFamily As Boolean
        Sub ClearBenefitFamilyDataset()
        Sub GetBenefitFamily(ByVal benefitFamilyId As Guid)
        Sub GetBenefitFamilyToTransfer(ByVal benefitFamilyId As Guid)
        Sub SaveBenefitFamily()
        Function PrepareParticipantDemograhicsForHIE() As String
    End Interface
End Namespace

Namespace TALMEBEX.ClinicServicesDataModule
    ''' <summary>
    ''' Base form of the screens with a participant header: a list of the family's current participants.
    ''' </summary>
    Public Class BaseClass_ParticipantHeader_Navigator_Form
        Inherits Form

        Protected ReadOnly ParticipantHeader As New ComboBox With {.Dock = DockStyle.Top, .DropDownStyle = ComboBoxStyle.DropDownList, .DisplayMember = "FullNameFirstNameFirst"}

        Public Sub New()
            Controls.Add(ParticipantHeader)
        End Sub

        <Microsoft.Practices.CompositeUI.ServiceDependency()>
        Public Property DataModule As [Interface].Services.IClinicServicesDataModuleService

        ''' <summary>
        ''' Fills the participant header with the loaded family's participants, all of them while
        ''' over-age and deceased ones are shown.
        ''' </summary>
        Public Sub BindParticipantData()
            Dim family As BenefitFamily = DataModule.BenefitFamily
            If family Is Nothing Then
                ParticipantHeader.DataSource = Nothing
            Else
                ParticipantHeader.DataSource = If(DataModule.ShowingOverAgeAndDeceased, family.AllParticipants, family.CurrentParticipants)
            End If
        End Sub

        ''' <summary>
        ''' Lets go of the bound participants before the form closes.
        ''' </summary>
        Public Sub PrepareToCloseBindingSource()
            ParticipantHeader.DataSource = Nothing
        End Sub
    End Class
End Namespace

Namespace TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities.Custom
    Public Class Alert
    End Class
End Namespace

Namespace TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities

    Public Class BenefitFamily
        Inherits cWICBusinessObject

        Public Property ID As Guid
        Public Property FFFamilyID As Integer
        Public Property LocalAgencyId As Guid
        Public Property ClinicId As Guid
        Public Property LAName As String
        Public Property ClinicName As String
        Public Property EndorserFirstMiddleAndLastName As String
        Public Property EndorserFullNameExcludingMnemonics As String
        Public Property LAClinicIdAndNameExcludingMnemonics As String
        ''' <summary>
        ''' ENGL, SPAN or blank (English).
        ''' </summary>
        Public Property OutputLanguageCd As String
        Public Property DoNotMailIn As Boolean?
        ''' <summary>
        ''' True once a value of the family was changed and not saved.
        ''' </summary>
        Public Property CheckIfSaveNeeded As Boolean
        Public Property Proxy As String
        Public Property AllParticipants As New ClientList(Of cParticipant)
        Public Property cSignatureImageList As New ClientList(Of cSignatureImage)
        Public ReadOnly Property cSignatureImageDeletedList As New ClientList(Of cSignatureImage)

        Public ReadOnly Property OverAgeDeceasedExist As Boolean
            Get
                Return AllParticipants.Any(Function(p) p.IsOverAge OrElse p.IsDeceased)
            End Get
        End Property

        Public ReadOnly Property FosterParticipants As Integer
            Get
                Return CurrentParticipants.Where(Function(p) p.IsFoster).Count()
            End Get
        End Property

        ''' <summary>
        ''' The participants that are neither over age nor deceased.
        ''' </summary>
        Public ReadOnly Property CurrentParticipants As ClientList(Of cParticipant)
            Get
                Return New ClientList(Of cParticipant)(AllParticipants.Where(Function(p) Not p.IsOverAge AndAlso Not p.IsDeceased))
            End Get
        End Property

        Public ReadOnly Property CurrentParticipantsIncludingDeceasedAndOveraged As ClientList(Of cParticipant)
            Get
                Return AllParticipants
            End Get
        End Property

        Public ReadOnly Property CurrentActiveandPendingParticipantsWithNoSIRecord As List(Of cParticipant)
            Get
                Return GetActiveandPendingParticipantsWithNoSIRecord(False)
            End Get
        End Property

        ''' <summary>
        ''' Current active or pending participants whose latest certification has no signature.
        ''' </summary>
        Public Function GetActiveandPendingParticipantsWithNoSIRecord(ByVal flag As Boolean) As ClientList(Of cParticipant)
            Return New ClientList(Of cParticipant)(CurrentParticipants.Where(Function(p) (p.Status = "Active" OrElse p.Status = "Pending") AndAlso
                (p.LatestCertification Is Nothing OrElse p.LatestCertification.SI_ID Is Nothing)))
        End Function

        Public ReadOnly Property AllSignatureImages As ClientList(Of cSignatureImage)
            Get
                Return cSignatureImageList
            End Get
        End Property

        ''' <summary>
        ''' Who may sign for the family: its current participants and the proxy.
        ''' </summary>
        Public Function GetSignees() As Dictionary(Of Guid, String)
            Dim signees As New Dictionary(Of Guid, String)
            For Each p As cParticipant In CurrentParticipants
                signees(p.ID) = p.FullNameFirstNameFirst
            Next
            Return signees
        End Function

        ''' <summary>
        ''' The head-of-household label for a participant, else "Proxy".
        ''' </summary>
        Public Function GetSigneeType(ByVal fmemId As Guid?, ByVal headOfHouseholdLabel As String) As String
            Return If(AllParticipants.Any(Function(p) p.ID = fmemId.GetValueOrDefault()), headOfHouseholdLabel, "Proxy")
        End Function
    End Class

    Public Class RecentlyReadFamily
        Public Property DisplayValue As String
        Public Property BenefitFamilyId As Guid
        Public Property LocalAgencyId As Guid
        Public Property ClinicId As Guid
    End Class

    Public Class cParticipant
        Public Property ID As Guid
        Public Property FullNameFirstNameFirst As String
        Public Property BirthDtDate As Date?
        ''' <summary>
        ''' Pregnant, Breastfeeding, NotBreastfeeding, Infant or Child.
        ''' </summary>
        Public Property Category As String
        ''' <summary>
        ''' Active, Pending, Terminated…; blank when the participant has no status yet.
        ''' </summary>
        Public Property Status As String
        Public Property IsOverAge As Boolean
        Public Property IsDeceased As Boolean
        Public Property IsFoster As Boolean
        Public Property ChildCertificationIn As Boolean?
        Public Property ChildCertificationDt As DateTimeOffset?
        Public Property BirthAnthro As BirthAnthro
        Public Property Certifications As New ClientList(Of cCertification)
        Public Property cFMCheckBookList As New ClientList(Of FMCheckBook)
        Public Property InfantInterviews As New ClientList(Of cInterviewInfant)
        Public Property ChildInterviews As New ClientList(Of cInterviewChild)
        Public Property Anthros As New ClientList(Of cAnthro)
        Public Property BloodWorks As New ClientList(Of cBloodWork)
        Public Property Pregnancies As New ClientList(Of cPregnancy)

        Public ReadOnly Property AgeInMonths As Integer
            Get
                If Not BirthDtDate.HasValue Then Return 0
                Dim months As Integer = (Date.Today.Year - BirthDtDate.Value.Year) * 12 + Date.Today.Month - BirthDtDate.Value.Month
                Return If(Date.Today.Day < BirthDtDate.Value.Day, months - 1, months)
            End Get
        End Property

        Public ReadOnly Property IsPregnant As Boolean
            Get
                Return Category = "Pregnant"
            End Get
        End Property

        Public ReadOnly Property IsBreastfeeding As Boolean
            Get
                Return Category = "Breastfeeding"
            End Get
        End Property

        Public ReadOnly Property IsNotBreastfeeding As Boolean
            Get
                Return Category = "NotBreastfeeding"
            End Get
        End Property

        Public ReadOnly Property IsInfant As Boolean
            Get
                Return Category = "Infant"
            End Get
        End Property

        Public ReadOnly Property IsChild As Boolean
            Get
                Return Category = "Child"
            End Get
        End Property

        Public ReadOnly Property MostRecentParticipantStatus As String
            Get
                Return If(String.IsNullOrEmpty(Status), Nothing, Status)
            End Get
        End Property

        Public ReadOnly Property SortedCertificationList As IEnumerable(Of cCertification)
            Get
                Return Certifications.OrderByDescending(Function(c) c.EffectiveDt)
            End Get
        End Property

        Public ReadOnly Property LatestCertification As cCertification
            Get
                Return SortedCertificationList.FirstOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' The certification in effect today, or Nothing.
        ''' </summary>
        Public ReadOnly Property CurrentCertification As cCertification
            Get
                Return SortedCertificationList.FirstOrDefault(Function(c) c.EffectiveDt.Date <= Date.Today AndAlso (Not c.EndDt.HasValue OrElse c.EndDt.Value.Date >= Date.Today))
            End Get
        End Property

        Public ReadOnly Property CurrentFMCheckBook As FMCheckBook
            Get
                Return cFMCheckBookList.LastOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' The latest interview, infant or child, recorded on or before the date.
        ''' </summary>
        Public Function GetLatestInterviewForInfant(ByVal theDate As Date) As InterviewEvaluation
            Return InfantInterviews.Cast(Of InterviewEvaluation)().Concat(ChildInterviews).Where(Function(i) i.RecordedDt.Date <= theDate.Date).OrderByDescending(Function(i) i.RecordedDt).FirstOrDefault()
        End Function

        Public ReadOnly Property NextLatestChildInterview As InterviewEvaluation
            Get
                Return ChildInterviews.OrderByDescending(Function(i) i.RecordedDt).Skip(1).FirstOrDefault()
            End Get
        End Property

        Public ReadOnly Property NextLatestInfantInterview As InterviewEvaluation
            Get
                Return InfantInterviews.OrderByDescending(Function(i) i.RecordedDt).Skip(1).FirstOrDefault()
            End Get
        End Property

        ''' <summary>
        ''' The latest measurement; with True, the latest one that is not a birth measurement.
        ''' </summary>
        Public Function GetCurrentAnthro(Optional ByVal excludeBirth As Boolean = False) As cAnthro
            Return Anthros.Where(Function(a) Not excludeBirth OrElse Not a.IsBirth).OrderByDescending(Function(a) a.CollectedDt).FirstOrDefault()
        End Function

        ''' <summary>
        ''' The latest blood work taken; with True, the latest one that is not a birth record.
        ''' </summary>
        Public Function GetCurrentBloodworkTaken(Optional ByVal excludeBirth As Boolean = False) As cBloodWork
            Return BloodWorks.Where(Function(b) Not excludeBirth OrElse Not b.IsBirth).OrderByDescending(Function(b) b.CollectionDt).FirstOrDefault()
        End Function

        Public ReadOnly Property LatestPregnancyRecord As cPregnancy
            Get
                Return Pregnancies.OrderByDescending(Function(p) p.EffectiveDtDate).FirstOrDefault()
            End Get
        End Property

        Public ReadOnly Property NextLatestPregnancyRecord As cPregnancy
            Get
                Return Pregnancies.OrderByDescending(Function(p) p.EffectiveDtDate).Skip(1).FirstOrDefault()
            End Get
        End Property
    End Class

    Public Class FMCheckBook
        Public Property FirstCheckNr As Integer?
        Public Property LastCheckNr As Integer?
        Public Property InsertDt As DateTimeOffset
        Public Property RecordedDt As DateTimeOffset
    End Class

    Public Class BirthAnthro
        Public Property BirthMeasureUnknIn As Boolean
        Public Property WeightLBS As Decimal?
    End Class

    Public Class cCertification
        Public Property EffectiveDt As DateTimeOffset
        Public Property EndDt As DateTimeOffset?
        ''' <summary>
        ''' The linked signature image.
        ''' </summary>
        Public Property SI_ID As Guid?
    End Class

    Public Class cSignatureImage
        Public Sub New()
            ID = Guid.NewGuid()
        End Sub

        Public Sub New(ByVal benefitFamilyId As Guid)
            Me.New()
            Me.BenefitFamilyId = benefitFamilyId
        End Sub

        Public Property ID As Guid
        Public Property BenefitFamilyId As Guid
        Public Property SPP_ID As Guid?
        Public Property UserText As String
        Public Property CapturedImage As Byte()
        Public Property CaptureDt As DateTimeOffset
        Public Property InsertDt As DateTime
        Public Property InsertStfpId As Guid
        Public Property NoSignatureReasonCd As String
        Public Property FMem_ID As Guid?
        Public Property ProofofIdentityCd As String
        Public Property PersonType As String
    End Class

    Public MustInherit Class InterviewEvaluation
        Public Property RecordedDt As DateTimeOffset
    End Class

    Public Class cInterviewInfant
        Inherits InterviewEvaluation
        ''' <summary>
        ''' TERM or NEVR mean the infant is no longer breastfed.
        ''' </summary>
        Public Property BFActionCd As String
    End Class

    Public Class cInterviewChild
        Inherits InterviewEvaluation
    End Class

    Public Class cAnthro
        Public Property CollectedDt As DateTimeOffset?
        Public Property IsBirth As Boolean
    End Class

    Public Class cBloodWork
        Public Property CollectionDt As DateTimeOffset?
        Public Property IsBirth As Boolean
    End Class

    Public Class cPregnancy
        Public Property EffectiveDtDate As DateTime
        Public Property ExpectedDeliveryDt As DateTimeOffset?
        Public Property ActualDeliveryDt As DateTimeOffset?
    End Class

End Namespace
