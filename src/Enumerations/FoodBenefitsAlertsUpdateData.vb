' Selects which food benefit alert data to update; members take integer values in order, with All
' as zero.
Namespace Enumerations
    Public Enum FoodBenefitsAlertsUpdateData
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
    End Enum
End Namespace
