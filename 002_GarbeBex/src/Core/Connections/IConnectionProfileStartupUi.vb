Namespace Core.Connections
    ''' <summary>
    ''' The prompts ConnectionProfileStartupService shows. Each returns Nothing, or Cancel, when the
    ''' user cancels.
    ''' </summary>
    Public Interface IConnectionProfileStartupUi
        Function CreateProfile() As ConnectionProfile
        Function SelectProfile(profiles As IReadOnlyList(Of ConnectionProfile), suggestedProfileId As String) As ConnectionProfile
        Function ChooseModeForUnmappedProject(modeHint As String) As ProjectModeStartupChoice
    End Interface
End Namespace
