' Re-exposes the inherited base workspace names under this project's Constants namespace.
Imports TALMEBEX.Infrastructure.Interface.Constants

Namespace Constants
    Public Class WorkspaceNames
        Inherits TALMEBEX.Infrastructure.Interface.Constants.WorkspaceNames

    End Class
End Namespace
