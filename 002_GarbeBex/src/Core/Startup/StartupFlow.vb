' Finds the active connection profile at startup by handing the work to the profile startup
' service, with all three of its arguments set to Nothing.
Namespace Core.Startup
Public Class StartupFlow
    Private ReadOnly _profileStartup As GarbeBex.Core.Connections.ConnectionProfileStartupService

    Public Sub New(profileStartup As GarbeBex.Core.Connections.ConnectionProfileStartupService)
        _profileStartup = profileStartup
    End Sub

    Public Function Run() As GarbeBex.Core.Connections.ConnectionProfile
        Return _profileStartup.ResolveActiveProfile(Nothing, Nothing, Nothing)
    End Function
End Class
End Namespace
