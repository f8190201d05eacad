''' <summary>
''' The Clinic Services pane as its presenter sees it.
''' </summary>
Public Interface ICSView
    Property Access() As Boolean
    Sub ShowBusinessAreaMessage()
End Interface
