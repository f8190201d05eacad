' Groups name strings for clinic services units into one class per area. Most values start with a
' two-letter uppercase tag and a space, as AS Risk does. Every class has a Protected constructor,
' so outside code reaches the constants only through the class name while subclasses stay
' possible. Intake also inherits the base Intake constants. Const values are copied into compiled
' callers, so changing a string needs a rebuild of every assembly that reads it.
Namespace Constants.UnitNames

    ''' <summary>
    ''' The only value in General, WIC Status, lacks the two-letter tag that the other classes'
    ''' values begin with.
    ''' </summary>
    Public Class General

        'Search Headline info
        Public Const WICStatus As String = "WIC Status"

        ''' <summary>
        ''' Protected rather than Private still blocks New General from outside code but allows
        ''' subclassing, as Intake does with its base class.
        ''' </summary>
        Protected Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' Intake inherits the base Intake constants, so a name repeated here hides the inherited value
    ''' for callers that use this class.
    ''' </summary>
    Public Class Intake
        Inherits TALMEBEX.Infrastructure.Interface.Constants.UnitNames.Intake

        'Intake
        Public Const BenefitsAvailableList As String = "SR Benefits Available List"
        ''' <summary>
        ''' The tag does not always follow this class: BenefitsAvailableList above starts with SR,
        ''' and the two referral values below start with ED, the tag the EducationAndCare values
        ''' use.
        ''' </summary>
        Public Const CertificationGuide As String = "IN Certification Guide"
        Public Const Identity As String = "IN Identity"
        Public Const ContactAddress As String = "IN Contact/Address"
        Public Const VoterRegistration As String = "IN Voter Registration"
        Public Const IncomeResidency As String = "IN Income/Residency"
        Public Const Application As String = "IN Application"
        Public Const ParticipantCategory As String = "IN Participant Category"
        Public Const ReferralsFamily As String = "ED Referrals - Family"
        Public Const ReferralsParticipant As String = "ED Referrals - Participant"
        Public Const CommentsAlerts As String = "IN Comments/Alerts"

        'Search
        Public Const BFPCAssignment As String = "SR BF PC Assignment"
        Public Const BFPCCaseloadSearch As String = "SR BF PC Caseload Search"
        Public Const WaitingListSearch As String = "SR Waiting List Search"
        Public Const InvestigatorFamilySearch As String = "SR Investigator Family Search"

        Protected Sub New()
        End Sub
    End Class

    Public Class Activity

        'Activity
        Public Const AppointmentHistory As String = "AC Appointment History"
        Public Const TransferFamily As String = "AC Transfer Family"
        Public Const RetrieveParticipant As String = "AC Retrieve Participant"
        Public Const Survey As String = "AC Survey"
        Public Const CustomerServiceLog As String = "AC Customer Service Log"
        Public Const ParticipantViolations As String = "AC Participant Violations"
        Public Const AdministrativeHearingLog As String = "AC Administrative Hearing Log"

        Protected Sub New()
        End Sub
    End Class

    Public Class Assessment

        'Assessment
        Public Const VisitSummary As String = "AS Visit Summary"
        ''' <summary>
        ''' This value is the VisitSummary text followed by Print, so the two share a prefix but
        ''' stay distinct whole strings.
        ''' </summary>
        Public Const VisitSummaryPrint As String = "AS Visit Summary Print"
        Public Const Pregnancy As String = "AS Pregnancy"
        Public Const BFPCDocumentation As String = "AS BF PC Documentation"
        Public Const NutritionInterview As String = "AS Nutrition Interview"
        Public Const Risk As String = "AS Risk"
        Public Const Anthropometrics As String = "AS Anthropometrics"
        Public Const Breastfeeding As String = "AS Breastfeeding"
        Public Const Blood As String = "AS Blood"

        Protected Sub New()
        End Sub
    End Class

    Public Class CertificationTermination

        'Certification - Termination
        Public Const Certification As String = "CT Certification"

        Protected Sub New()
        End Sub
    End Class

    Public Class EducationAndCare

        'Education and Counseling
        Public Const NutritionEducation As String = "ED Nutrition Education"
        Public Const CarePlanParticipant As String = "ED Care Plan - Participant"
        Public Const CarePlanFamily As String = "ED Care Plan - Family"
        Public Const BFEquipment As String = "ED BF Equipment"

        Protected Sub New()
        End Sub
    End Class

    Public Class Food

        'Paper
        Public Const FoodPackage As String = "FD Food Package"
        ''' <summary>
        ''' This value, FD Issuance Summary, does not echo the constant name, so look it up by
        ''' constant rather than by text.
        ''' </summary>
        Public Const FoodPackageHistory As String = "FD Issuance Summary"
        Public Const ReturnedFormula As String = "FD Returned Formula"
        Public Const FoodBenefits As String = "FD Food Benefits"
        Public Const FoodBenefitsNew As String = "FD Food Benefits New"
        Public Const FIHistory As String = "FD FI History"
        Public Const FarmersMarket As String = "FD Farmers' Market"
        Public Const ManualFI As String = "FD Manual FI"

        'EBT
        Public Const CardOperations As String = "FD Card Operations"
        Public Const AuditTrail As String = "FD Audit Trail"
        ''' <summary>
        ''' The value shortens Information to Info.
        ''' </summary>
        Public Const AuditTrailPriceInformation As String = "FD Audit Trail Price Info"
        Public Const RemoteBenefitsButton As String = "FD Remote Benefits Button"

        'EBT Workflow -These `Unit of Work` has been created to inject only the activities to show on to the parent workflows .
        Public Const ReIssueProration As String = "FD ReIssuance Current Proration Override"
        Public Const GetBenefitBalance As String = "FD Get Balance"
        Public Const ReplaceSetup As String = "FD Replace Setup"
        Public Const DeactivateCard As String = "FD Deactivate Card"
        Public Const IssueBenefits As String = "FD Issue Benefits"
        Public Const InitialSetup As String = "FD Initial Setup"
        ''' <summary>
        ''' Unlike the other values, this one joins its words with hyphens.
        ''' </summary>
        Public Const EuBalanceToIssue As String = "FD EUBalance-to-Issue"

        Protected Sub New()
        End Sub
    End Class

    ''' <summary>
    ''' All Menu values begin with MN but several change words from the name. The values of
    ''' DocumentScanUpdate and RRSignatureCaptureUpdate omit Update, and PrintFoodPackage holds MN
    ''' Print Family Food Benefits.
    ''' </summary>
    Public Class Menu
        Public Const CardBalanceCorrection As String = "MN Card Balance"
        Public Const DocumentScanUpdate As String = "MN Document Scan"
        Public Const ViewAndUploadDeltas As String = "MN View and Upload Deltas"
        Public Const UnlockPIN As String = "MN Unlock PIN"
        Public Const PrintFoodPackage As String = "MN Print Family Food Benefits"
        Public Const BenefitInquiry As String = "MN Benefit Inquiry"
        Public Const ChangePIN As String = "MN Change PIN"
        Public Const RRSignatureCaptureUpdate As String = "MN RR Signature Capture"

        Protected Sub New()
        End Sub
    End Class

End Namespace
