''' <summary>
''' Declares parameterless methods for loading user controls, such as family, address, search, audit
''' trail and transfer controls, into whatever view implements it.
''' </summary>
Public Interface IUserControlLoader

    Sub LoadNewFamilyControl()

    Sub LoadFamilyControl()

    Sub LoadAddressControl()

    Sub LoadSearchControl()

    Sub LoadFindRegistrantControl()

    Sub LoadFindNewAddressControl()

    Sub LoadAuditTrailControl()

    Sub LoadTransferFamilyControl()

    Sub LoadFamilyDemographicViewControl()

End Interface
