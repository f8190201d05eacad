' Defines four string constants, each being ClinicServices, a dot, then the constant's name. The
' Protected constructor blocks outside instantiation.
Namespace Constants
    Public Class UnitsOfWork
        Public Const BenefitsAvailableList As String = "ClinicServices.BenefitsAvailableList"
        Public Const BenefitFamily As String = "ClinicServices.BenefitFamily"
        Public Const NewFamily As String = "ClinicServices.NewFamily"
        Public Const Search As String = "ClinicServices.Search"

        Protected Sub New()
        End Sub
    End Class
End Namespace
