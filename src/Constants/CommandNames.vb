Namespace Constants

    ''' <summary>
    ''' Extends the shared command-name constants with this module's printout commands, so both the
    ''' inherited names and these can be reached through one class name.
    ''' </summary>
    Public Class CommandNames
        Inherits TALMEBEX.Infrastructure.Interface.Constants.CommandNames

#Region "   Reports Commands    "
        ''' <summary>
        ''' Each value is spelled exactly like its constant's name. Renaming a constant does not
        ''' change its string, so anything that matches commands by text still sees the old value
        ''' until the string is edited too.
        ''' </summary>
        Public Const FMNPReceiptPrintout As String = "FMNPReceiptPrintout"
        Public Const GeneralSignatureDocumentPrintout As String = "GeneralSignatureDocumentPrintout"
        Public Const NoticeOfIneligibilityPrintout As String = "NoticeOfIneligibilityPrintout"
        Public Const NoticeOfTerminationPrintout As String = "NoticeOfTerminationPrintout"
        Public Const NoticeOfWaitingListPrintout As String = "NoticeOfWaitingListPrintout"
        Public Const ReleaseOfInformationPrintout As String = "ReleaseOfInformationPrintout"
        Public Const RightsAndResponsibilitiesPrintout As String = "RightsAndResponsibilitiesPrintout"
        Public Const SignedStatementPrintout As String = "SignedStatementPrintout"
        Public Const VerificationOfCertificationPrintout As String = "VerificationOfCertificationPrintout"
#End Region

    End Class

End Namespace
