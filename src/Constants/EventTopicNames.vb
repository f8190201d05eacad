' Defines the string values used as event topic names in the clinic services code, extending the
' set the base class already provides. Each Const is implicitly Shared and its value is copied
' into every compiled caller, so changing a value needs a rebuild of every assembly that uses it.
' The first block joins the fixed text nodeClinicServices to the constant's name, while later
' groups use shorter plain strings, some containing spaces. Two constants with equal values could
' not be told apart by code comparing them, so each new value should stay distinct, including from
' inherited ones.
Imports TALMEBEX.Infrastructure.Interface.Constants

Namespace Constants
    ''' <summary>
    ''' Inheriting the base EventTopicNames lets callers reach the base topics and these through one
    ''' class name. A constant added here under a name the base already declares hides the base one
    ''' for callers that go through this class.
    ''' </summary>
    Public Class EventTopicNames
        Inherits TALMEBEX.Infrastructure.Interface.Constants.EventTopicNames

        ''' <summary>
        ''' Each value in this block is nodeClinicServices followed by the constant name, so
        ''' SearchSimple becomes nodeClinicServicesSearchSimple. Keeping that pattern for new
        ''' entries lets the value be predicted from the name.
        ''' </summary>
        Public Const SearchSimple As String = "nodeClinicServicesSearchSimple"
        Public Const SearchAdvanced As String = "nodeClinicServicesSearchAdvanced"
        Public Const SearchBFPCCaseload As String = "nodeClinicServicesSearchBFPCCaseload"
        Public Const SearchBFPCAssignment As String = "nodeClinicServicesSearchBFPCAssignment"
        Public Const SearchInvestigatorFamily As String = "nodeClinicServicesSearchInvestigatorFamily"
        Public Const SearchWaitingList As String = "nodeClinicServicesSearchWaitingList"
        Public Const NewFamily As String = "nodeClinicServicesNewFamily"
        Public Const BenefitsAvailableList As String = "nodeClinicServicesBenefitsAvailableList"
        Public Const FamilyIntakeCertificationGuide As String = "nodeClinicServicesFamilyIntakeCertificationGuide"
        Public Const FamilyIntakeFamily As String = "nodeClinicServicesFamilyIntakeFamily"
        Public Const FamilyIntakeIdentity As String = "nodeClinicServicesFamilyIntakeIdentity"
        Public Const FamilyIntakeContactAddress As String = "nodeClinicServicesFamilyIntakeContactAddress"
        Public Const FamilyIntakeIncomeResidency As String = "nodeClinicServicesFamilyIntakeIncomeResidency"
        Public Const FamilyIntakeVoterRegistration As String = "nodeClinicServicesFamilyIntakeVoterRegistration"
        Public Const FamilyIntakeApplication As String = "nodeClinicServicesFamilyIntakeApplication"
        Public Const FamilyIntakeParticipantCategory As String = "nodeClinicServicesFamilyIntakeParticipantCategory"
        Public Const FamilyIntakeReferralsFamily As String = "nodeClinicServicesFamilyIntakeReferralsFamily"
        Public Const FamilyIntakeReferralsParticipant As String = "nodeClinicServicesFamilyIntakeReferralsParticipant"
        Public Const FamilyIntakeCommentsAlerts As String = "nodeClinicServicesFamilyIntakeCommentsAlerts"
        Public Const ActivityAppointmentHistory As String = "nodeClinicServicesActivityAppointmentHistory"
        Public Const ActivityTransferFamily As String = "nodeClinicServicesActivityTransferFamily"
        Public Const ActivityRetrieveParticipant As String = "nodeClinicServicesActivityRetrieveParticipant"
        Public Const ActivitySurvey As String = "nodeClinicServicesActivitySurvey"
        Public Const ActivityCustomerServiceLog As String = "nodeClinicServicesActivityCustomerServiceLog"
        Public Const ActivityParticipantViolations As String = "nodeClinicServicesActivityParticipantViolations"
        Public Const ActivityAdminHearing As String = "nodeClinicServicesActivityAdminHearing"
        Public Const AssessmentVisitSummary As String = "nodeClinicServicesAssessmentVisitSummary"
        Public Const AssessmentPregnancy As String = "nodeClinicServicesAssessmentPregnancy"
        Public Const AssessmentBFPCDocumentation As String = "nodeClinicServicesAssessmentBFPCDocumentation"
        Public Const AssessmentAnthropometrics As String = "nodeClinicServicesAssessmentAnthropometrics"
        Public Const AssessmentBreastfeeding As String = "nodeClinicServicesAssessmentBreastfeeding"
        Public Const AssessmentBlood As String = "nodeClinicServicesAssessmentBlood"
        Public Const AssessmentNutritionInterview As String = "nodeClinicServicesAssessmentNutritionInterview"
        Public Const AssessmentRisk As String = "nodeClinicServicesAssessmentRisk"
        Public Const CertificationTerminationCertification As String = "nodeClinicServicesCertificationTerminationCertification"
        Public Const EducationAndCareNutritionEducation As String = "nodeClinicServicesEducationAndCareNutritionEducation"
        Public Const EducationAndCareCarePlanParticipant As String = "nodeClinicServicesEducationAndCareCarePlanParticipant"
        Public Const EducationAndCareCarePlanFamily As String = "nodeClinicServicesEducationAndCareCarePlanFamily"
        Public Const EducationAndCareBFEquipment As String = "nodeClinicServicesEducationAndCareBFEquipment"
        ''' <summary>
        ''' The paper and EBT groups share the names FoodPackage, FoodPackageHistory,
        ''' ReturnedFormula, FoodBenefits and FMNP. Their prefixes make each pair's strings
        ''' different, so the two sets remain separate topics.
        ''' </summary>
        Public Const FoodsPaperOnlyFoodPackage As String = "nodeClinicServicesFoodsPaperOnlyFoodPackage"
        Public Const FoodsPaperOnlyFoodPackageHistory As String = "nodeClinicServicesFoodsPaperOnlyFoodPackageHistory"
        Public Const FoodsPaperOnlyReturnedFormula As String = "nodeClinicServicesFoodsPaperOnlyReturnedFormula"
        Public Const FoodsPaperOnlyFoodBenefits As String = "nodeClinicServicesFoodsPaperOnlyFoodBenefits"
        Public Const FoodsPaperOnlyFIHistory As String = "nodeClinicServicesFoodsPaperOnlyFIHistory"
        Public Const FoodsPaperOnlyFMNP As String = "nodeClinicServicesFoodsPaperOnlyFMNP"
        Public Const FoodsPaperOnlyManualFIs As String = "nodeClinicServicesFoodsPaperOnlyManualFIs"
        Public Const FoodsEBTOnlyFoodPackage As String = "nodeClinicServicesFoodsEBTOnlyFoodPackage"
        Public Const FoodsEBTOnlyFoodPackageHistory As String = "nodeClinicServicesFoodsEBTOnlyFoodPackageHistory"
        Public Const FoodsEBTOnlyReturnedFormula As String = "nodeClinicServicesFoodsEBTOnlyReturnedFormula"
        Public Const FoodsEBTOnlyCardOperations As String = "nodeClinicServicesFoodsEBTOnlyCardOperations"
        Public Const FoodsEBTOnlyFoodBenefits As String = "nodeClinicServicesFoodsEBTOnlyFoodBenefits"
        Public Const FoodsEBTOnlyAuditTrail As String = "nodeClinicServicesFoodsEBTOnlyAuditTrail"
        Public Const FoodsEBTOnlyFMNP As String = "nodeClinicServicesFoodsEBTOnlyFMNP"

        ''' <summary>
        ''' From here on values drop the nodeClinicServices prefix and need not equal the name:
        ''' CardContentsXML holds CardContentsXMLPopUp.
        ''' </summary>
        Public Const CardContentsXML As String = "CardContentsXMLPopUp"
        Public Const EUBalanceToIssuePopup As String = "EUBalanceToIssuePopup"
        ''' <summary>
        ''' The value is spelled Reponse, unlike the constant name, so any code that matches this
        ''' topic by string has to use the constant rather than retype the name.
        ''' </summary>
        Public Const EUBalanceToIssueResponse As String = "EUBalanceToIssueReponse"
        Public Const CompareItemsPopUp As String = "CompareItemsPopUp"
        Public Const CompareItemsResponse As String = "CompareItemsResponse"

        Public Const UpdateTreeNodeShowHidden As String = "UpdateTreeNodeShowHidden"

        ''' <summary>
        ''' These groups use words separated by spaces, as in Load Benefit Family Data, so the value
        ''' cannot be rebuilt by joining the words of the constant name.
        ''' </summary>
        Public Const LoadBenefitFamilyData As String = "Load Benefit Family Data"
        Public Const LoadFamilyToAuditTrail As String = "Load Family To AuditTrail"
        Public Const BuildParticipant As String = "Build Participant"
        Public Const NewMember As String = "New Member"

        Public Const SetTransferFamilyFromSearch As String = "Set Transfer Family Search ID"
        ''' <summary>
        ''' GetBenefitFamilySearch holds Get Family Search ID, and GetBenefitFamilyAuditTrail holds
        ''' Get Family Audit Trail. Neither value contains the word Benefit that both names carry.
        ''' </summary>
        Public Const GetBenefitFamilySearch As String = "Get Family Search ID"
        Public Const GetBenefitFamilyAuditTrail As String = "Get Family Audit Trail"

        Public Const ChoosePersonID As String = "Choose Person ID"
        Public Const ChooseFamilyID As String = "Choose Family ID"

        Public Const ReferralOutput As String = "Referral Output"
        ''' <summary>
        ''' Both the name and the value keep the spelling Particpant, as DualParticpantSearch and
        ''' ParticpantCategory below also do, so a text search for Participant will not find these
        ''' three.
        ''' </summary>
        Public Const MakeMemberParticpant As String = "Make Member Particpant"

        Public Const DualParticpantSearch As String = "Dual Particpant Search"
        Public Const AppointmentHistory As String = "Appointment History"

        Public Const ParticpantCategory As String = "Particpant Category"
        Public Const Application As String = "Application"

        ''' <summary>
        ''' From here through ProxyEndorserApprovalHistory, each value is identical to its constant
        ''' name, character for character.
        ''' </summary>
        Public Const InfantPopUp As String = "InfantPopUp"
        Public Const ExistingMemberPopUp As String = "ExistingMemberPopUp"
        ''' <summary>
        ''' The name and the value share the spelling Eligibilty, so a search for Eligibility misses
        ''' this entry.
        ''' </summary>
        Public Const CheckEligibilty As String = "CheckEligibilty"
        Public Const Enrollment As String = "Enrollment"
        Public Const InfantResult As String = "InfantResult"
        Public Const ChangeMemberType As String = "ChangeMemberType"
        Public Const Aliases As String = "Aliases"

        Public Const ChangingCSUIArea As String = "ChangingCSUIArea"

        Public Const WICStatusHistory As String = "WICStatusHistory"
        Public Const FamilyMemberHistory As String = "FamilyMemberHistory"
        Public Const AdjunctEligibilityPopup As String = "AdjunctEligibilityPopup"

        Public Const IncomeCalculatorWeekPopup As String = "IncomeCalculatorWeekPopup"
        Public Const IncomeCalculatorHoursPopup As String = "IncomeCalculatorHoursPopup"

        Public Const CheckIncomeEligibilityPopup As String = "CheckIncomeEligibilityPopup"
        Public Const CheckIncomeEligibilityAlgoPopup As String = "CheckIncomeEligibilityAlgoPopup"

        Public Const CloseYourCSView As String = "CloseYourCSView"
        Public Const CloseAdvancedSearchPopup As String = "CloseAdvancedSearchPopup"

        Public Const PrintViewSummaryPopup As String = "PrintViewSummaryPopup"
        Public Const ProxyEndorserApprovalHistory As String = "ProxyEndorserApprovalHistory"

        ''' <summary>
        ''' In this group the values for ShowOverAgeAndDeceased, ShowSignatureHistory,
        ''' ShowDocumentScan and ShowChangeMICRPrinter keep the Show prefix. The values for
        ''' ShowRRSignatureCapture and ShowDocumentScanImage leave it out.
        ''' </summary>
        Public Const ShowOverAgeAndDeceased As String = "ShowOverAgeAndDeceased"
        Public Const ShowSignatureHistory As String = "ShowSignatureHistory"
        Public Const ShowRRSignatureCapture As String = "RRSignatureCapture"
        Public Const ShowDocumentScan As String = "ShowDocumentScan"
        Public Const ShowChangeMICRPrinter As String = "ShowChangeMICRPrinter"
        Public Const ShowDocumentScanImage As String = "DocumentScanImage"

        ''' <summary>
        ''' Each value here and in the Close group below again equals its constant name exactly.
        ''' </summary>
        Public Const CopyCompletedNtrnEdu As String = "CopyCompletedNtrnEdu"
        Public Const CarePlanPrintPopup As String = "CarePlanPrintPopup"
        Public Const CareFamilyPlanPrintPopup As String = "CareFamilyPlanPrintPopup"
        Public Const CopyFamilyPlanPopup As String = "CopyFamilyPlanPopup"
        Public Const CopyNutritionGoals As String = "CopyNutritionGoals"
        Public Const NutritionEducationPopup As String = "NutritionEducationPopup"
        Public Const StateWideSketchPopUp As String = "StateWideSketchPopUp"
        Public Const FPDocumentationPopup As String = "FPDocumentationPopup"
        Public Const RiskPopup As String = "RiskPopup"

        ''' <summary>
        ''' All five of these names start with Close and end with PopUp, and each value repeats its
        ''' name unchanged.
        ''' </summary>
        Public Const CloseDualSearchPopUp As String = "CloseDualSearchPopUp"
        Public Const CloseCategoryPopUp As String = "CloseCategoryPopUp"
        Public Const CloseApplicationPopUp As String = "CloseApplicationPopUp"
        Public Const CloseMemberPopUp As String = "CloseMemberPopUp"
        Public Const CloseEnrollmentPopUp As String = "CloseEnrollmentPopUp"
    End Class
End Namespace
