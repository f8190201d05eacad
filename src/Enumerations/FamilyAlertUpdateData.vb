' Selects which family alert data to update; All is zero, and Family is the extra member beyond
' the food benefits set.
Namespace Enumerations
    Public Enum FamilyAlertUpdateData
        All
        AdministrativeHearing
        Address
        Breastfeeding
        BreastfeedingEquipment
        CategorySpecific
        Comments
        Foods
        Identity
        Income
        Residency
        Violations
        Family
    End Enum
End Namespace
