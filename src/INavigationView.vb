''' <summary>
''' Declares what a navigation view must support: building its menu from feature flags and a
''' delivery method string, enabling or disabling nodes, selecting particular nodes, and setting
''' cursor, busy and disconnected state. Implementations decide how each call changes the view.
''' </summary>
Public Interface INavigationView
    Sub BuildMenu(ByVal useVoterRegistration As Boolean, ByVal useFarmersMarket As Boolean, ByVal useEmergencyPreparedness As Boolean, ByVal foodBenefitDeliveryMethod As String)
    Sub EnabledMenu(ByVal enablePregnancyRelatedNodes As Boolean, ByVal enableFeedingNode As Boolean)
    Sub AdjustMenu()
    Sub DisableMenu()
    Sub UnSelectSearchNode()
    Sub SelectSearchNode()
    Sub SelectFamilyNode()
    Property IsDisconnected() As Boolean
    Sub SelectNewFamilyNode()
    Sub SelectAuditTrailNode()
    Sub SelectAddressNode()
    Sub SelectTransferFamilyNode()
    Sub ExpandTreeView()
    Sub SetNavigation()
    Sub SetCursor(ByVal cursor As System.Windows.Forms.Cursor)
    Sub ProcessIsOn(ByVal yes As Boolean)

End Interface
