' Re-exposes the inherited base extension site names under this project's Constants namespace.
Imports TALMEBEX.Infrastructure.Interface.Constants

Namespace Constants
    Public Class UIExtensionSiteNames
        Inherits TALMEBEX.Infrastructure.Interface.Constants.UIExtensionSiteNames

    End Class
End Namespace
