' Stand-in for the clinic data module: the families of families.xml, the loaded family and its load/save/clear events.
Imports System.Xml.Linq
Imports Microsoft.Practices.CompositeUI.EventBroker
Imports TALMEBEX.Infrastructure.Interface
Imports TALMEBEX.ClinicServicesDataModule.Interface.BusinessEntities
Imports TALMEBEX.ClinicServicesDataModule.Interface.Services

Namespace ShellServices

    Public Class ClinicServicesDataModuleService
        Implements IClinicServicesDataModuleService

        Private ReadOnly _data As DataFolder
        Private ReadOnly _login As LoginService
        Private ReadOnly _families As New Dictionary(Of Guid, XElement)
        Private ReadOnly _saved As New Dictionary(Of Guid, XElement)
        Private ReadOnly _recent As New List(Of RecentlyReadFamily)

        <EventPublication("BenefitFamilyDatasetEntityLoaded", PublicationScope.Global)>
        Public Event Loaded As EventHandler(Of System.EventArgs)
        <EventPublication("BenefitFamilyDatasetEntityRefreshed", PublicationScope.Global)>
        Public Event Refreshed As EventHandler(Of System.EventArgs)
        <EventPublication("BenefitFamilyDatasetEntityCleared", PublicationScope.Global)>
        Public Event Cleared As EventHandler(Of System.EventArgs)

        Public Sub New(ByVal data As DataFolder, ByVal login As LoginService)
            _data = data
            _login = login
            LoadFamilies()
        End Sub

        Public ReadOnly Property BenefitFamily As BenefitFamily Implements IClinicServicesDataModuleService.BenefitFamily
        Public Property CurrentParticipant As cParticipant Implements IClinicServicesDataModuleService.CurrentParticipant
        Public Property ShowingOverAgeAndDeceased As Boolean Implements IClinicServicesDataModuleService.ShowingOverAgeAndDeceased
        Public ReadOnly Property HasAccessOnlyToTransferFamily As Boolean Implements IClinicServicesDataModuleService.HasAccessOnlyToTransferFamily

        ''' <summary>
        ''' The families read in this session, latest first.
        ''' </summary>
        Public ReadOnly Property RecentlyReadFamilies As IEnumerable(Of RecentlyReadFamily) Implements IClinicServicesDataModuleService.RecentlyReadFamilies
            Get
                Return _recent
            End Get
        End Property

        ''' <summary>
        ''' The families as stored: families.xml, then what was saved since.
        ''' </summary>
        Public ReadOnly Property Families As IEnumerable(Of BenefitFamily)
            Get
                Return _families.Values.Select(Function(e) CType(DataFolder.Fill(New BenefitFamily(), e), BenefitFamily))
            End Get
        End Property

        Public Sub LoadFamilies()
            _families.Clear()
            Dim root As XElement = _data.Root("families.xml")
            If root IsNot Nothing Then
                For Each family As XElement In root.Elements("Family")
                    _families(CType(DataFolder.Convert(CStr(family.Attribute("ID")), GetType(Guid)), Guid)) = family
                Next
            End If
            For Each entry In _saved
                _families(entry.Key) = entry.Value
            Next
        End Sub

        Public Sub ClearBenefitFamilyDataset() Implements IClinicServicesDataModuleService.ClearBenefitFamilyDataset
            SetFamily(Nothing, False)
            RaiseEvent Cleared(Me, System.EventArgs.Empty)
        End Sub

        Public Sub GetBenefitFamily(ByVal benefitFamilyId As Guid) Implements IClinicServicesDataModuleService.GetBenefitFamily
            Load(benefitFamilyId, False)
        End Sub

        Public Sub GetBenefitFamilyToTransfer(ByVal benefitFamilyId As Guid) Implements IClinicServicesDataModuleService.GetBenefitFamilyToTransfer
            Load(benefitFamilyId, True)
        End Sub

        ''' <summary>
        ''' Loads the family (Guid.Empty starts a new one with the given forward-facing ID) for the navigation tree.
        ''' </summary>
        <EventSubscription("Get Family Search ID", Thread:=ThreadOption.UserInterface)>
        Public Sub OnGetFamilySearchID(ByVal sender As Object, ByVal e As EventArgs(Of Guid, Integer))
            If e.First <> Guid.Empty Then
                Load(e.First, False)
                Return
            End If
            Dim settings = _login.GetUserApplicationSetting()
            Dim clinic As Clinic = _data.Read(Of Clinic)("clinics.xml", "Clinic").FirstOrDefault(Function(c) c.ID = settings.ClinicID)
            Dim family As New BenefitFamily With {.ID = Guid.NewGuid(), .FFFamilyID = e.Second, .isNew = True,
                .LocalAgencyId = settings.LAID, .ClinicId = settings.ClinicID, .ClinicName = clinic?.Name}
            SetFamily(family, False)
            RaiseEvent Loaded(Me, System.EventArgs.Empty)
        End Sub

        Private Sub Load(ByVal benefitFamilyId As Guid, ByVal forTransfer As Boolean)
            Dim element As XElement = Nothing
            If Not _families.TryGetValue(benefitFamilyId, element) Then
                SetFamily(Nothing, False)
                Return
            End If
            Dim family As BenefitFamily = CType(DataFolder.Fill(New BenefitFamily(), element), BenefitFamily)
            SetFamily(family, forTransfer)
            _recent.RemoveAll(Function(r) r.BenefitFamilyId = family.ID)
            _recent.Insert(0, New RecentlyReadFamily With {.BenefitFamilyId = family.ID, .LocalAgencyId = family.LocalAgencyId, .ClinicId = family.ClinicId,
                .DisplayValue = family.FFFamilyID & " - " & family.EndorserFullNameExcludingMnemonics})
            RaiseEvent Loaded(Me, System.EventArgs.Empty)
        End Sub

        Private Sub SetFamily(ByVal family As BenefitFamily, ByVal forTransfer As Boolean)
            _BenefitFamily = family
            _HasAccessOnlyToTransferFamily = forTransfer
            CurrentParticipant = family?.CurrentParticipants.FirstOrDefault()
        End Sub

        ''' <summary>
        ''' Stores the loaded family as it is now, then tells the screens it was refreshed.
        ''' </summary>
        Public Sub SaveBenefitFamily() Implements IClinicServicesDataModuleService.SaveBenefitFamily
            If BenefitFamily Is Nothing Then Return
            BenefitFamily.isNew = False
            BenefitFamily.CheckIfSaveNeeded = False
            Dim element As XElement = DataFolder.ToElement(BenefitFamily)
            _saved(BenefitFamily.ID) = element
            _families(BenefitFamily.ID) = element
            RaiseEvent Refreshed(Me, System.EventArgs.Empty)
        End Sub

        ''' <summary>
        ''' The current participant's ID, name and birth date for the HIE server; blank when offline.
        ''' </summary>
        Public Function PrepareParticipantDemograhicsForHIE() As String Implements IClinicServicesDataModuleService.PrepareParticipantDemograhicsForHIE
            If _login.GetUserApplicationSetting().IsDisconnectedLogin OrElse CurrentParticipant Is Nothing Then Return String.Empty
            Return String.Join(";", CurrentParticipant.ID, CurrentParticipant.FullNameFirstNameFirst, CurrentParticipant.BirthDtDate?.ToString("yyyy-MM-dd"))
        End Function
    End Class

End Namespace
